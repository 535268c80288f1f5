' Fills a change-history window from an XML resource when the window loads, and closes the window
' on Escape. The resource is parsed with Chilkat's XML class. Each Release node adds a heading
' line with its version and date, followed by one line per Issue node's Description. In the
' intermediate list, headings are wrapped in <Bold> markers, and the layout loop turns each marker
' into bold text while placing every line in its own bordered row of gridModifiche, starting at
' row 1.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.ComponentModel
Public Class cronologiaWnd
    Private Sub Window_KeyDown(sender As Object, e As KeyEventArgs)
        ' This checks the keyboard state rather than e.Key, so the window closes whenever Escape
        ' is down as any key-down event reaches it.
        If Keyboard.IsKeyDown(Key.Escape) Then
            Me.Close()
        End If
    End Sub
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ' The Boolean result, which is True only when at least one line was laid out, is ignored
        ' here.
        Call componiStringaAggiornamenti()
    End Sub
    Private Function componiStringaAggiornamenti() As Boolean
        Dim _list As New List(Of String)
        Dim xmlAggiornamenti As New Chilkat.Xml
        Dim releaseNode As Chilkat.Xml
        Dim issueNode As Chilkat.Xml
        Dim versione As String
        Dim data As String
        Dim result As Boolean = False
        Dim _tracker As String = My.Resources.ixdeza_tracker
        ' An empty resource skips parsing and layout; the function then returns False and adds no
        ' rows to the grid.
        If _tracker <> "" Then
            xmlAggiornamenti.LoadXml(_tracker)


            releaseNode = xmlAggiornamenti.FindChild("Release")
            While releaseNode IsNot Nothing
                versione = releaseNode.GetAttrValue("Versione")
                data = releaseNode.GetAttrValue("Data")
                ' Issues are read starting from the first Issue node under the release, then
                ' through each following sibling in order until NextSibling returns Nothing.
                issueNode = releaseNode.FindChild("Issue")


                _list.Add("<Bold>Versione " & versione & " del " & data & "</Bold>")
                While issueNode IsNot Nothing
                    _list.Add(issueNode.GetAttrValue("Description"))
                    issueNode = issueNode.NextSibling()
                End While

                releaseNode = releaseNode.NextSibling()
            End While

            If _list.Count > 0 Then
                'componiamo la stringa
                Dim description As String
                ' This loop runs to Count inclusive, adding Count+1 rows so that row 0 stays free
                ' and the lines fill rows 1 to Count. For example, two releases with 3 and 1
                ' issues give 6 lines, 7 row definitions, and borders in rows 1 to 6.
                For i As Integer = 0 To _list.Count
                    gridModifiche.RowDefinitions.Add(New RowDefinition())
                Next

                For i As Integer = 0 To _list.Count - 1
                    Dim brd As New Border
                    Dim tblk As New TextBlock
                    description = _list(i)

                    brd.Background = New SolidColorBrush(Color.FromRgb(&HF3, &HF3, &HF3))
                    brd.BorderBrush = New SolidColorBrush(Color.FromRgb(&HE0, &HE0, &HE0))
                    brd.BorderThickness = New Thickness(1)


                    brd.SetValue(Grid.ColumnProperty, 0)
                    brd.SetValue(Grid.RowProperty, i + 1)

                    tblk.VerticalAlignment = VerticalAlignment.Center
                    tblk.HorizontalAlignment = Windows.HorizontalAlignment.Left
                    tblk.TextWrapping = TextWrapping.Wrap
                    tblk.Padding = New Thickness(10, 4, 4, 4)

                    ' Any line containing the marker is bolded, including an issue description
                    ' that happens to contain it; both tags are stripped before the text is shown.
                    If description.Contains("<Bold>") Then
                        tblk.FontWeight = FontWeights.Bold
                        description = description.Replace("<Bold>", "")
                        description = description.Replace("</Bold>", "")
                    End If

                    tblk.Text = description

                    brd.Child = tblk

                    gridModifiche.Children.Add(brd)
                Next
                result = True
            End If


        End If

        xmlAggiornamenti = Nothing
        releaseNode = Nothing
        issueNode = Nothing

        Return result
    End Function

End Class
