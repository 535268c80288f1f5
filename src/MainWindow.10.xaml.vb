Imports Chilkat
Imports Fluent
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs

Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

End Class
