Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

End Class
