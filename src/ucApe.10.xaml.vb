Imports System.Windows.Controls
Partial Public Class ucAPE
    Inherits UserControl

    ''' <summary>
    ''' Result labels carry a letter suffix instead of a number. They follow the numbered input
    ''' groups they sit after and display results only.
    ''' </summary>

End Class
