' Attached property that lets a TextBlock show a string with one part in subscript, marked by
' <sub> and </sub>. Setting FormattedText, through SetFormattedText or a binding, runs
' FormattedTextChanged. That method rebuilds the TextBlock's inlines from the new string.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

Public Class FormattedTextBehavior
    ''' <summary>
    ''' The private constructor means the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The property is registered with an empty default and FormattedTextChanged as its change
    ''' callback, so each new value rebuilds the text.
    ''' </summary>
    Public Shared ReadOnly FormattedTextProperty As DependencyProperty = DependencyProperty.RegisterAttached("FormattedText", GetType(String), GetType(FormattedTextBehavior), New UIPropertyMetadata("", AddressOf FormattedTextChanged))
    Public Shared Function GetFormattedText(ByVal obj As DependencyObject) As String
        Return DirectCast(obj.GetValue(FormattedTextProperty), String)
    End Function
    Public Shared Sub SetFormattedText(ByVal obj As DependencyObject, ByVal value As String)
        obj.SetValue(FormattedTextProperty, value)
    End Sub
    Private Shared Sub FormattedTextChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        Dim textBlock As TextBlock = TryCast(sender, TextBlock)
        Dim rawString As String = TryCast(e.NewValue, String)
        Dim endTag As String = "</sub>"
        Dim startTag As String = "<sub>"
        Dim subScriptString As String = String.Empty
        Dim afterString As String = String.Empty

        ' Clearing Text also drops the inlines left by the previous value, so repeated changes
        ' don't pile up. An empty or null string leaves the block blank.
        textBlock.Text = ""
        If rawString Is Nothing OrElse rawString = "" Then
            Return
        End If


        If rawString.Contains(startTag) AndAlso rawString.Contains(endTag) Then
            ' For "U<sub>w</sub> x", IndexOf gives 1, so startIndex is 6. The first </sub> is at
            ' 7, which gives length 1, and afterString starts at 13. Both tags must be present, or
            ' the subscript and the tail stay empty.
            Dim startIndex As Integer = rawString.IndexOf(startTag) + startTag.Length
            subScriptString = rawString.Substring(startIndex, rawString.IndexOf(endTag) - startIndex)
            afterString = rawString.Substring(rawString.IndexOf(endTag) + endTag.Length)
        End If

        ' The text before the first <sub>, the subscript and the text after the first </sub> are
        ' shown: "U<sub>w</sub> x" shows "U", a subscript "w" and " x".
        Dim formattedParts As String() = rawString.Split(New String() {startTag}, StringSplitOptions.None)

        textBlock.Inlines.Add(formattedParts(0))

        ' The run is added even when no tags were found, and then it holds an empty string after
        ' the whole text.
        Dim subScriptRun = New Run(subScriptString) With { _
            .BaselineAlignment = BaselineAlignment.Subscript, _
            .FontSize = 9 _
        }

        textBlock.Inlines.Add(subScriptRun)
        If afterString <> "" Then textBlock.Inlines.Add(afterString)
    End Sub
End Class
