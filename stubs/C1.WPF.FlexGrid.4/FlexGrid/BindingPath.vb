' Stand-in for the ComponentOne FlexGrid for WPF: reads and writes a bound cell through the column's
' binding path (dotted property names) on the row's data item.
Imports System.ComponentModel

Namespace C1.WPF.FlexGrid

    Friend NotInheritable Class BindingPath
        Private Sub New()
        End Sub

        Public Shared Function GetValue(item As Object, path As String) As Object
            If item Is Nothing Then Return Nothing
            If String.IsNullOrEmpty(path) OrElse path = "." Then Return item
            Dim cur = item
            For Each part In path.Split("."c)
                If cur Is Nothing Then Return Nothing
                ' Each dotted part is looked up as a plain property name, so a path with an
                ' indexer such as Items[0] finds no property and gives Nothing in this stub,
                ' unlike a WPF binding path, which resolves indexers.
                Dim pd = TypeDescriptor.GetProperties(cur).Find(part, False)
                If pd Is Nothing Then Return Nothing
                cur = pd.GetValue(cur)
            Next
            If TypeOf cur Is DBNull Then Return Nothing
            Return cur
        End Function

        Public Shared Sub SetValue(item As Object, path As String, value As Object)
            If item Is Nothing OrElse String.IsNullOrEmpty(path) Then Return
            Dim parts = path.Split("."c)
            Dim cur = item
            For i = 0 To parts.Length - 2
                Dim p = TypeDescriptor.GetProperties(cur).Find(parts(i), False)
                If p Is Nothing Then Return
                cur = p.GetValue(cur)
                If cur Is Nothing Then Return
            Next
            Dim pd = TypeDescriptor.GetProperties(cur).Find(parts(parts.Length - 1), False)
            If pd Is Nothing OrElse pd.IsReadOnly Then Return
            pd.SetValue(cur, ChangeType(value, pd.PropertyType))
        End Sub

        Public Shared Function GetPropertyType(item As Object, path As String) As Type
            If item Is Nothing OrElse String.IsNullOrEmpty(path) Then Return Nothing
            Dim cur = item
            Dim t As Type = Nothing
            For Each part In path.Split("."c)
                If cur Is Nothing Then Return t
                Dim pd = TypeDescriptor.GetProperties(cur).Find(part, False)
                If pd Is Nothing Then Return Nothing
                t = pd.PropertyType
                cur = pd.GetValue(cur)
            Next
            Return t
        End Function

        ''' <summary>Converts to the target type: empty text to Nothing for nullable/reference types, else Convert.ChangeType.</summary>
        Public Shared Function ChangeType(value As Object, target As Type) As Object
            If target Is Nothing OrElse target Is GetType(Object) Then Return value
            Dim u = Nullable.GetUnderlyingType(target)
            If value Is Nothing OrElse TypeOf value Is DBNull OrElse (TypeOf value Is String AndAlso u IsNot Nothing AndAlso CStr(value) = "") Then
                If target.IsValueType AndAlso u Is Nothing Then Return Activator.CreateInstance(target)
                Return Nothing
            End If
            Dim t = If(u, target)
            If t.IsInstanceOfType(value) Then Return value
            If t.IsEnum Then
                If TypeOf value Is String Then Return [Enum].Parse(t, CStr(value))
                Return [Enum].ToObject(t, value)
            End If
            If t Is GetType(String) Then Return value.ToString()
            Return Convert.ChangeType(value, t, Globalization.CultureInfo.CurrentCulture)
        End Function
    End Class

End Namespace
