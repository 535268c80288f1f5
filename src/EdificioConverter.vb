' Column value converters for C1 FlexGrid columns that show text from fixed lists in place of
' stored values. Each class builds its list once, in its constructor, and hands it to SetSource.
' The GetEmissivita list is passed straight through. The gas and plant lists are first keyed by
' position, so a cell holding 0 shows the first string.
Imports C1.WPF.FlexGrid

Public Class EmisConverter
    Inherits ColumnValueConverter
    Public Sub New()
        ' The cVetro.GetEmissivita list goes in as it is, with False as the second argument, and
        ' is not keyed by index.
        SetSource(cVetro.GetEmissivita, False)
    End Sub
End Class

Public Class GasConverter
    Inherits ColumnValueConverter
    Public Sub New()

        Dim dic As New Dictionary(Of Integer, String)
        Dim oDict() As String = cVetro.GetGas
        For Each str As String In oDict
            ' dic.Count grows by one on each pass, so keys run 0, 1, 2 in array order: {"A","B"}
            ' becomes 0 for A and 1 for B. Duplicate strings still get distinct keys, and an empty
            ' array gives an empty source.
            dic(dic.Count) = str
        Next
        ' The cast selects the IDictionary overload, so the integer keys and their strings form
        ' the value-to-text map.
        SetSource(CType(dic, IDictionary))
    End Sub
End Class

Public Class ServizioHConverter
    Inherits ColumnValueConverter
    Public Sub New()

        Dim dic As New Dictionary(Of Integer, String)
        Dim oDict() As String = cImpiantoConv.GetServizioH
        For Each str As String In oDict
            ' Same positional keying: a position in the cServizioH array becomes the stored value.
            dic(dic.Count) = str
        Next
        SetSource(CType(dic, IDictionary))
    End Sub
End Class

Public Class ServizioCConverter
    Inherits ColumnValueConverter
    Public Sub New()

        Dim dic As New Dictionary(Of Integer, String)
        Dim oDict() As String = cImpiantoConv.GetServizioC
        For Each str As String In oDict
            dic(dic.Count) = str
        Next
        SetSource(CType(dic, IDictionary))
    End Sub
End Class

Public Class ServizioWConverter
    Inherits ColumnValueConverter
    Public Sub New()

        Dim dic As New Dictionary(Of Integer, String)
        Dim oDict() As String = cImpiantoConv.GetServizioW
        For Each str As String In oDict
            dic(dic.Count) = str
        Next
        SetSource(CType(dic, IDictionary))
    End Sub
End Class

Public Class ImpiantoConverter
    Inherits ColumnValueConverter
    Public Sub New()

        Dim dic As New Dictionary(Of Integer, String)
        Dim oDict() As String = cImpiantoConv.GetImpianto
        For Each str As String In oDict
            dic(dic.Count) = str
        Next
        SetSource(CType(dic, IDictionary))
    End Sub
End Class

Public Class VettoreConverter
    Inherits ColumnValueConverter
    Public Sub New()

        Dim dic As New Dictionary(Of Integer, String)
        Dim oDict() As String = cImpiantoConv.GetVettore
        For Each str As String In oDict
            dic(dic.Count) = str
        Next
        SetSource(CType(dic, IDictionary))
    End Sub
End Class
