Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Runtime.Serialization.Formatters.Binary
Imports Fluent
Imports IXDEZA.MC11301I18N.Resources
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Windows.Forms
Imports System.Windows
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs

Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "Ribbon Tab Edificio"

#End Region

#Region "Ribbon Tab Impianto"

#End Region

End Class
