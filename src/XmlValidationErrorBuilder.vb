' Gathers XML schema validation warnings and errors through its handler, then turns them into
' simple records holding a severity code, a shortened message and a line number. Attach the
' handler before validating and call GetErrors afterwards; the collected events stay across calls.
Imports System.Xml.Schema

Public Class XmlValidationErrorBuilder

    Private _errors As New List(Of ValidationEventArgs)

    Public Sub ValidationEventHandler(ByVal sender As Object, ByVal args As ValidationEventArgs)

        If args.Severity = XmlSeverityType.Error Or args.Severity = XmlSeverityType.Warning Then

            _errors.Add(args)

        End If

    End Sub


    ''' <summary>
    ''' Returns Nothing, not an empty list, when no events were recorded.
    ''' </summary>
    Public Function GetErrors() As List(Of clsErroreValidate)
        Dim errList As List(Of clsErroreValidate)
        errList = New List(Of clsErroreValidate)
        If _errors.Count > 0 Then
            For Each err As ValidationEventArgs In _errors

                Dim myErr As clsErroreValidate

                myErr = New clsErroreValidate

                ' Warnings map to 0, errors to 1.
                If err.Severity = XmlSeverityType.Warning Then
                    myErr.tipo = 0
                Else
                    myErr.tipo = 1
                End If

                Dim strM As String
                strM = err.Message
                ' Keeps only the text before the first " -", e.g. "Bad value - detail" becomes
                ' "Bad value".
                If strM.Contains(" -") Then
                    strM = strM.Substring(0, strM.IndexOf(" -"))
                End If
                myErr.messaggio = strM
                Dim i As Integer = err.Exception.LineNumber
                myErr.linea = i

                errList.Add(myErr)

            Next

            Return errList

        Else
            Return Nothing
        End If
    End Function

End Class
Public Class clsErroreValidate
    Public Property messaggio() As String = ""
    Public Property tipo() As Integer
    Public Property linea() As Integer
End Class
