Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow


    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '                      FIELDS/PROPERTIES                                   '
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''


#Region "FIELDS/PROPERTIES"

#End Region


End Class
