' Stand-in for the Chilkat library: Chilkat.Xml, the program's XML document model.
' An Xml object is a handle on one node of a tree: several handles may point into the same tree and
' a change made through one is seen through the others. Tags and attribute names are kept literally
' (no namespace processing, "xsl:variable" is a tag like any other). Text is read by a small lenient parser
' (names XML forbids but the library accepts, like "06", load) and written by Write; the tree itself is a
' plain node list so that nodes move freely between trees.
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Chilkat

    ''' <summary>One element: tag, attributes in order, text content, children in order.</summary>
    Friend NotInheritable Class Nodo
        Friend Tag As String
        Friend Text As String = ""
        Friend IsCdata As Boolean
        Friend ANames As New List(Of String)
        Friend AValues As New List(Of String)
        Friend Kids As New List(Of Nodo)
        Friend Parent As Nodo
        Friend Pos As Integer
        Friend Enc As String = "utf-8"

        Friend Sub New(tag As String)
            Me.Tag = tag
        End Sub

        ''' <summary>Position among the parent's children (-1 for a root); Pos is a hint checked before use.</summary>
        Friend Function Index() As Integer
            If Parent Is Nothing Then Return -1
            Dim k = Parent.Kids
            If Pos >= 0 AndAlso Pos < k.Count AndAlso k(Pos) Is Me Then Return Pos
            Pos = k.IndexOf(Me)
            Return Pos
        End Function

        Friend Sub Detach()
            If Parent Is Nothing Then Return
            Parent.Kids.RemoveAt(Index())
            Parent = Nothing
        End Sub

        ''' <summary>Moves c (with its subtree) to position i among the children (clamped). Refuses a cycle.</summary>
        Friend Function Insert(i As Integer, c As Nodo) As Boolean
            Dim a As Nodo = Me
            Do While a IsNot Nothing
                If a Is c Then Return False
                a = a.Parent
            Loop
            c.Detach()
            If i < 0 Then i = 0
            If i > Kids.Count Then i = Kids.Count
            Kids.Insert(i, c)
            c.Parent = Me
            c.Pos = i
            Return True
        End Function

        Friend Function Add(c As Nodo) As Boolean
            Return Insert(Kids.Count, c)
        End Function

        Friend Function ChildByTag(tag As String) As Nodo
            For Each k In Kids
                If k.Tag = tag Then Return k
            Next
            Return Nothing
        End Function

        ''' <summary>Follows a "a|b|c" path of tags, each step taking the first child with that tag.</summary>
        Friend Function Path(p As String) As Nodo
            If p Is Nothing Then Return Nothing
            Dim cur As Nodo = Me
            For Each t In p.Split("|"c)
                cur = cur.ChildByTag(t)
                If cur Is Nothing Then Return Nothing
            Next
            Return cur
        End Function

        ''' <summary>Like Path, but creates the missing steps.</summary>
        Friend Function MakePath(p As String) As Nodo
            Dim cur As Nodo = Me
            For Each t In p.Split("|"c)
                Dim nx = cur.ChildByTag(t)
                If nx Is Nothing Then
                    nx = New Nodo(t)
                    cur.Add(nx)
                End If
                cur = nx
            Next
            Return cur
        End Function

        Friend Function AttrIndex(name As String) As Integer
            Return ANames.IndexOf(name)
        End Function

        Friend Sub SetAttr(name As String, value As String)
            Dim i = AttrIndex(name)
            If i >= 0 Then
                AValues(i) = If(value, "")
            Else
                ANames.Add(name)
                AValues.Add(If(value, ""))
            End If
        End Sub

        ''' <summary>Next node in depth-first (document) order inside the subtree of root, or Nothing.</summary>
        Friend Shared Function NextInTree(cur As Nodo, root As Nodo) As Nodo
            If cur.Kids.Count > 0 Then Return cur.Kids(0)
            Do While cur IsNot root
                Dim p = cur.Parent
                If p Is Nothing Then Return Nothing
                Dim i = cur.Index()
                If i + 1 < p.Kids.Count Then Return p.Kids(i + 1)
                cur = p
            Loop
            Return Nothing
        End Function

        Friend Function IsBelow(root As Nodo) As Boolean
            Dim a = Parent
            Do While a IsNot Nothing
                If a Is root Then Return True
                a = a.Parent
            Loop
            Return False
        End Function

        ' ---- text form ----

        ''' <summary>Lenient parser: a tag or attribute name is any run of characters up to whitespace, "/", ">" (and "=" for
        ''' attributes), so names like "06" load; comments, PIs and DOCTYPE are skipped. Nothing on bad input.</summary>
        Friend Shared Function Parse(s As String) As Nodo
            Dim root As Nodo = Nothing
            Dim cur As Nodo = Nothing
            Dim enc As String = Nothing
            Dim i = If(s.Length > 0 AndAlso s(0) = ChrW(&HFEFF), 1, 0), j As Integer
            Do While i < s.Length
                If s(i) <> "<"c Then
                    j = s.IndexOf("<"c, i)
                    If j < 0 Then j = s.Length
                    Dim raw = s.Substring(i, j - i)
                    i = j
                    If raw.Trim(Ws) = "" Then
                        ' whitespace before the first child is kept, after it it's layout
                        If cur IsNot Nothing AndAlso cur.Kids.Count = 0 Then cur.Text &= raw
                    Else
                        If cur Is Nothing Then Return Nothing
                        Dim t = Decode(raw, False)
                        If t Is Nothing Then Return Nothing
                        cur.Text &= t
                    End If
                ElseIf String.CompareOrdinal(s, i, "<!--", 0, 4) = 0 Then
                    j = s.IndexOf("-->", i + 4, StringComparison.Ordinal)
                    If j < 0 Then Return Nothing
                    i = j + 3
                ElseIf String.CompareOrdinal(s, i, "<![CDATA[", 0, 9) = 0 Then
                    j = s.IndexOf("]]>", i + 9, StringComparison.Ordinal)
                    If j < 0 OrElse cur Is Nothing Then Return Nothing
                    cur.Text &= s.Substring(i + 9, j - i - 9)
                    cur.IsCdata = True
                    i = j + 3
                ElseIf String.CompareOrdinal(s, i, "<?", 0, 2) = 0 Then
                    j = s.IndexOf("?>", i + 2, StringComparison.Ordinal)
                    If j < 0 Then Return Nothing
                    Dim m = Regex.Match(s.Substring(i, j - i), "^<\?xml\s.*?\bencoding\s*=\s*[""']([^""']*)[""']", RegexOptions.Singleline)
                    If m.Success AndAlso root Is Nothing Then enc = m.Groups(1).Value
                    i = j + 2
                ElseIf String.CompareOrdinal(s, i, "<!", 0, 2) = 0 Then
                    ' <!DOCTYPE ...> with an optional [internal subset]
                    Dim depth = 0
                    j = i + 2
                    Do While j < s.Length AndAlso Not (s(j) = ">"c AndAlso depth = 0)
                        If s(j) = "["c Then depth += 1
                        If s(j) = "]"c Then depth -= 1
                        j += 1
                    Loop
                    If j >= s.Length Then Return Nothing
                    i = j + 1
                ElseIf String.CompareOrdinal(s, i, "</", 0, 2) = 0 Then
                    j = s.IndexOf(">"c, i)
                    If j < 0 OrElse cur Is Nothing OrElse s.Substring(i + 2, j - i - 2).TrimEnd(Ws) <> cur.Tag Then Return Nothing
                    cur = cur.Parent
                    i = j + 1
                Else
                    Dim e As New Nodo(ReadName(s, i + 1, j))
                    If e.Tag = "" Then Return Nothing
                    Do
                        j = SkipWs(s, j)
                        If j >= s.Length Then Return Nothing
                        If s(j) = ">"c OrElse String.CompareOrdinal(s, j, "/>", 0, 2) = 0 Then Exit Do
                        Dim an = ReadName(s, j, j)
                        j = SkipWs(s, j)
                        If an = "" OrElse j >= s.Length OrElse s(j) <> "="c Then Return Nothing
                        j += 1
                        j = SkipWs(s, j)
                        If j >= s.Length OrElse (s(j) <> """"c AndAlso s(j) <> "'"c) Then Return Nothing
                        Dim q = s.IndexOf(s(j), j + 1)
                        If q < 0 OrElse e.AttrIndex(an) >= 0 Then Return Nothing
                        Dim av = s.Substring(j + 1, q - j - 1)
                        If av.Contains("<") Then Return Nothing
                        av = Decode(av, True)
                        If av Is Nothing Then Return Nothing
                        e.ANames.Add(an)
                        e.AValues.Add(av)
                        j = q + 1
                    Loop
                    Dim empty = s(j) = "/"c
                    i = j + If(empty, 2, 1)
                    If cur Is Nothing Then
                        If root IsNot Nothing Then Return Nothing
                        root = e
                    Else
                        ' whitespace before the first child is layout, not content
                        If cur.Kids.Count = 0 AndAlso cur.Text.Trim() = "" Then cur.Text = ""
                        cur.Kids.Add(e)
                        e.Parent = cur
                        e.Pos = cur.Kids.Count - 1
                    End If
                    If Not empty Then cur = e
                End If
            Loop
            If root Is Nothing OrElse cur IsNot Nothing Then Return Nothing
            If Not String.IsNullOrEmpty(enc) Then root.Enc = enc
            Return root
        End Function
        Private Shared ReadOnly Ws As Char() = {" "c, ChrW(9), ChrW(13), ChrW(10)}

        Private Shared Function SkipWs(s As String, j As Integer) As Integer
            Do While j < s.Length AndAlso Array.IndexOf(Ws, s(j)) >= 0
                j += 1
            Loop
            Return j
        End Function

        ''' <summary>Name from i up to whitespace, "/", ">" or "="; j is set to the position after it.</summary>
        Private Shared Function ReadName(s As String, i As Integer, ByRef j As Integer) As String
            j = i
            Do While j < s.Length AndAlso Array.IndexOf(Ws, s(j)) < 0 AndAlso "/>=".IndexOf(s(j)) < 0
                j += 1
            Loop
            Return s.Substring(i, j - i)
        End Function

        ''' <summary>Decodes the 5 standard entities and &amp;#..; / &amp;#x..;. An unknown entity is dropped from text
        ''' and kept as written in an attribute; Nothing when a reference is broken.</summary>
        Private Shared Function Decode(s As String, attr As Boolean) As String
            If s.IndexOf("&"c) < 0 Then Return s
            Dim sb As New StringBuilder(s.Length)
            Dim i = 0
            Do While i < s.Length
                Dim a = s.IndexOf("&"c, i)
                If a < 0 Then Return sb.Append(s, i, s.Length - i).ToString()
                Dim b = s.IndexOf(";"c, a)
                If b < 0 Then Return Nothing
                sb.Append(s, i, a - i)
                Dim nm = s.Substring(a + 1, b - a - 1)
                Select Case nm
                    Case "lt" : sb.Append("<"c)
                    Case "gt" : sb.Append(">"c)
                    Case "amp" : sb.Append("&"c)
                    Case "quot" : sb.Append(""""c)
                    Case "apos" : sb.Append("'"c)
                    Case Else
                        Dim v As Integer
                        If nm.StartsWith("#x") Then
                            If Not Integer.TryParse(nm.Substring(2), Globalization.NumberStyles.AllowHexSpecifier, Nothing, v) Then Return Nothing
                            sb.Append(Char.ConvertFromUtf32(v))
                        ElseIf nm.StartsWith("#") Then
                            If Not Integer.TryParse(nm.Substring(1), Globalization.NumberStyles.None, Nothing, v) Then Return Nothing
                            sb.Append(Char.ConvertFromUtf32(v))
                        ElseIf nm = "" OrElse nm.IndexOfAny(Ws) >= 0 OrElse nm.Contains("&") Then
                            Return Nothing
                        ElseIf attr Then
                            sb.Append("&"c).Append(nm).Append(";"c)
                        End If
                End Select
                i = b + 1
            Loop
            Return sb.ToString()
        End Function

        Private Shared Function Esc(s As String, attr As Boolean) As String
            If s Is Nothing Then Return ""
            If s.IndexOfAny(If(attr, AttrSpecials, TextSpecials)) < 0 Then Return s
            Dim sb As New StringBuilder(s.Length + 16)
            For Each ch In s
                Select Case ch
                    Case "&"c : sb.Append("&amp;")
                    Case "<"c : sb.Append("&lt;")
                    Case ">"c : sb.Append("&gt;")
                    Case """"c : If attr Then sb.Append("&quot;") Else sb.Append(ch)
                    Case ChrW(13) : sb.Append("&#xD;")
                    Case ChrW(10) : If attr Then sb.Append("&#xA;") Else sb.Append(ch)
                    Case ChrW(9) : If attr Then sb.Append("&#x9;") Else sb.Append(ch)
                    Case Else : sb.Append(ch)
                End Select
            Next
            Return sb.ToString()
        End Function
        Private Shared ReadOnly TextSpecials As Char() = {"&"c, "<"c, ">"c, ChrW(13)}
        Private Shared ReadOnly AttrSpecials As Char() = {"&"c, "<"c, ">"c, """"c, ChrW(13), ChrW(10), ChrW(9)}

        Private Sub WriteContent(sb As StringBuilder)
            If IsCdata Then
                sb.Append("<![CDATA[").Append(Text.Replace("]]>", "]]]]><![CDATA[>")).Append("]]>")
            Else
                sb.Append(Esc(Text, False))
            End If
        End Sub

        ''' <summary>Indented form (4 spaces a level, CRLF); a node with both content and children is written on one line.</summary>
        Friend Sub Write(sb As StringBuilder, level As Integer, compact As Boolean)
            If Not compact Then sb.Append(" "c, level * 4)
            sb.Append("<"c).Append(Tag)
            For i = 0 To ANames.Count - 1
                sb.Append(" "c).Append(ANames(i)).Append("=""").Append(Esc(AValues(i), True)).Append(""""c)
            Next
            If Kids.Count = 0 Then
                If Text = "" AndAlso Not IsCdata Then
                    sb.Append(" />")
                Else
                    sb.Append(">"c)
                    WriteContent(sb)
                    sb.Append("</").Append(Tag).Append(">"c)
                End If
            ElseIf compact OrElse Text <> "" Then
                sb.Append(">"c)
                WriteContent(sb)
                For Each k In Kids
                    k.Write(sb, 0, True)
                Next
                sb.Append("</").Append(Tag).Append(">"c)
            Else
                sb.Append(">"c).Append(vbCrLf)
                For Each k In Kids
                    k.Write(sb, level + 1, False)
                Next
                sb.Append(" "c, level * 4).Append("</").Append(Tag).Append(">"c)
            End If
            If Not compact Then sb.Append(vbCrLf)
        End Sub
    End Class

    ''' <summary>Handle on a node of an XML tree.</summary>
    Public Class Xml
        Private n As Nodo

        Public Sub New()
            n = New Nodo("unnamed")
        End Sub

        Private Sub New(node As Nodo)
            n = node
        End Sub

        Private Shared Function Wrap(node As Nodo) As Xml
            If node Is Nothing Then Return Nothing
            Return New Xml(node)
        End Function

        Private Shared Function NodeOf(x As Xml) As Nodo
            If x Is Nothing Then Return Nothing
            Return x.n
        End Function

        ' ---- the node itself ----

        Public Property Tag As String
            Get
                Return n.Tag
            End Get
            Set(value As String)
                n.Tag = value
            End Set
        End Property

        ''' <summary>The node's own text ("" when it has none), entities decoded.</summary>
        Public Property Content As String
            Get
                Return n.Text
            End Get
            Set(value As String)
                n.Text = If(value, "")
            End Set
        End Property

        ''' <summary>Leading integer of the content, 0 when there is none.</summary>
        Public ReadOnly Property ContentInt As Integer
            Get
                Return ToInt(n.Text)
            End Get
        End Property

        ''' <summary>True when the content is (or is to be written as) a CDATA section.</summary>
        Public Property Cdata As Boolean
            Get
                Return n.IsCdata
            End Get
            Set(value As Boolean)
                n.IsCdata = value
            End Set
        End Property

        ''' <summary>Encoding named in the declaration written by GetXml/SaveXml; "utf-8" unless set or loaded.</summary>
        Public Property Encoding As String
            Get
                Return n.Enc
            End Get
            Set(value As String)
                n.Enc = If(String.IsNullOrEmpty(value), "utf-8", value)
            End Set
        End Property

        Public ReadOnly Property NumChildren As Integer
            Get
                Return n.Kids.Count
            End Get
        End Property

        Public ReadOnly Property NumAttributes As Integer
            Get
                Return n.ANames.Count
            End Get
        End Property

        Private Shared Function ToInt(s As String) As Integer
            If String.IsNullOrEmpty(s) Then Return 0
            Dim m = Regex.Match(s, "^\s*[-+]?\d+")
            If Not m.Success Then Return 0
            Dim v As Integer
            Integer.TryParse(m.Value.Trim(), v)
            Return v
        End Function

        ' ---- attributes ----

        ''' <summary>Adds the attribute, or sets its value when the node already has it (no duplicates).</summary>
        Public Function AddAttribute(name As String, value As String) As Boolean
            n.SetAttr(name, value)
            Return True
        End Function

        Public Function UpdateAttribute(name As String, value As String) As Boolean
            n.SetAttr(name, value)
            Return True
        End Function

        Public Function AddOrUpdateAttribute(name As String, value As String) As Boolean
            n.SetAttr(name, value)
            Return True
        End Function

        ''' <summary>Value of the attribute, Nothing when the node has no such attribute.</summary>
        Public Function GetAttrValue(name As String) As String
            Dim i = n.AttrIndex(name)
            If i < 0 Then Return Nothing
            Return n.AValues(i)
        End Function

        ''' <summary>Value of the index-th attribute (0-based, in document order), Nothing out of range.</summary>
        Public Function GetAttributeValue(index As Integer) As String
            If index < 0 OrElse index >= n.AValues.Count Then Return Nothing
            Return n.AValues(index)
        End Function

        Public Function GetAttributeName(index As Integer) As String
            If index < 0 OrElse index >= n.ANames.Count Then Return Nothing
            Return n.ANames(index)
        End Function

        Public Function HasAttribute(name As String) As Boolean
            Return n.AttrIndex(name) >= 0
        End Function

        Public Function RemoveAllAttributes() As Boolean
            n.ANames.Clear()
            n.AValues.Clear()
            Return True
        End Function

        ' ---- children ----

        ''' <summary>Appends a new child at the end and returns it.</summary>
        Public Function NewChild(tag As String, Optional content As String = "") As Xml
            Dim c As New Nodo(tag)
            c.Text = If(content, "")
            n.Add(c)
            Return New Xml(c)
        End Function

        ''' <summary>Inserts a new child at position index (0-based) and returns it.</summary>
        Public Function NewChildBefore(index As Integer, tag As String, content As String) As Xml
            Dim c As New Nodo(tag)
            c.Text = If(content, "")
            n.Insert(index, c)
            Return New Xml(c)
        End Function

        ''' <summary>Inserts a new child right after the child at index and returns it.</summary>
        Public Function NewChildAfter(index As Integer, tag As String, content As String) As Xml
            Dim c As New Nodo(tag)
            c.Text = If(content, "")
            n.Insert(index + 1, c)
            Return New Xml(c)
        End Function

        ''' <summary>First node along a "a|b|c" tag path, Nothing when any step is missing.</summary>
        Public Function FindChild(tagPath As String) As Xml
            Return Wrap(n.Path(tagPath))
        End Function

        Public Function GetChildWithTag(tagPath As String) As Xml
            Return Wrap(n.Path(tagPath))
        End Function

        Public Function HasChildWithTag(tagPath As String) As Boolean
            Return n.Path(tagPath) IsNot Nothing
        End Function

        ''' <summary>Content of the child found along the path, Nothing when it is missing.</summary>
        Public Function GetChildContent(tagPath As String) As String
            Dim c = n.Path(tagPath)
            If c Is Nothing Then Return Nothing
            Return c.Text
        End Function

        Public Function GetChildIntValue(tagPath As String) As Integer
            Dim c = n.Path(tagPath)
            If c Is Nothing Then Return 0
            Return ToInt(c.Text)
        End Function

        ''' <summary>Sets the content of the child found along the path, creating it (at the end) when missing.</summary>
        Public Sub UpdateChildContent(tagPath As String, value As String)
            n.MakePath(tagPath).Text = If(value, "")
        End Sub

        ''' <summary>"a|b|*" gives the content of a|b; Nothing when the path is missing.</summary>
        Public Function ChilkatPath(cmd As String) As String
            Return n.Path(cmd.Substring(0, cmd.LastIndexOf("|"c)))?.Text
        End Function

        Public Function GetChildWithAttr(tag As String, attrName As String, attrValue As String) As Xml
            For Each k In n.Kids
                If k.Tag = tag Then
                    Dim i = k.AttrIndex(attrName)
                    If i >= 0 AndAlso k.AValues(i) = If(attrValue, "") Then Return New Xml(k)
                End If
            Next
            Return Nothing
        End Function

        Public Function GetChildWithContent(content As String) As Xml
            For Each k In n.Kids
                If k.Text = If(content, "") Then Return New Xml(k)
            Next
            Return Nothing
        End Function

        Public Function NumChildrenHavingTag(tag As String) As Integer
            Dim c = 0
            For Each k In n.Kids
                If k.Tag = tag Then c += 1
            Next
            Return c
        End Function

        ''' <summary>Index of the first child with that tag, -1 when none.</summary>
        Public Function TagIndex(tag As String) As Integer
            For i = 0 To n.Kids.Count - 1
                If n.Kids(i).Tag = tag Then Return i
            Next
            Return -1
        End Function

        ''' <summary>The index-th child (0-based), Nothing out of range.</summary>
        Public Function GetChild(index As Integer) As Xml
            If index < 0 OrElse index >= n.Kids.Count Then Return Nothing
            Return New Xml(n.Kids(index))
        End Function

        Public Function FirstChild() As Xml
            If n.Kids.Count = 0 Then Return Nothing
            Return New Xml(n.Kids(0))
        End Function

        Public Function LastChild() As Xml
            If n.Kids.Count = 0 Then Return Nothing
            Return New Xml(n.Kids(n.Kids.Count - 1))
        End Function

        ''' <summary>Next sibling whatever its tag, Nothing after the last one.</summary>
        Public Function NextSibling() As Xml
            Return Wrap(SiblingNode(1))
        End Function

        Public Function PreviousSibling() As Xml
            Return Wrap(SiblingNode(-1))
        End Function

        Private Function SiblingNode(d As Integer) As Nodo
            If n.Parent Is Nothing Then Return Nothing
            Dim i = n.Index() + d
            If i < 0 OrElse i >= n.Parent.Kids.Count Then Return Nothing
            Return n.Parent.Kids(i)
        End Function

        Public Function GetParent() As Xml
            Return Wrap(n.Parent)
        End Function

        Public Function GetRoot() As Xml
            Dim r = n
            Do While r.Parent IsNot Nothing
                r = r.Parent
            Loop
            Return New Xml(r)
        End Function

        ''' <summary>A new handle on the same node.</summary>
        Public Function GetSelf() As Xml
            Return New Xml(n)
        End Function

        ' ---- the "2" forms move this handle and tell whether they could ----

        Private Function MoveTo(node As Nodo) As Boolean
            If node Is Nothing Then Return False
            n = node
            Return True
        End Function

        Public Function FirstChild2() As Boolean
            Return MoveTo(If(n.Kids.Count = 0, Nothing, n.Kids(0)))
        End Function

        Public Function LastChild2() As Boolean
            Return MoveTo(If(n.Kids.Count = 0, Nothing, n.Kids(n.Kids.Count - 1)))
        End Function

        Public Function NextSibling2() As Boolean
            Return MoveTo(SiblingNode(1))
        End Function

        Public Function PreviousSibling2() As Boolean
            Return MoveTo(SiblingNode(-1))
        End Function

        Public Function GetParent2() As Boolean
            Return MoveTo(n.Parent)
        End Function

        Public Function FindChild2(tagPath As String) As Boolean
            Return MoveTo(n.Path(tagPath))
        End Function

        Public Function SearchForAttribute2(afterPtr As Xml, tag As String, attr As String, valuePattern As String) As Boolean
            Return MoveTo(NodeOf(SearchForAttribute(afterPtr, tag, attr, valuePattern)))
        End Function

        ' ---- searches: the subtree below this node, depth-first, starting after afterPtr ----

        Private Function Search(afterPtr As Xml, test As Func(Of Nodo, Boolean)) As Xml
            Dim a = NodeOf(afterPtr)
            Dim cur As Nodo
            If a Is Nothing OrElse a Is n OrElse Not a.IsBelow(n) Then
                cur = If(n.Kids.Count = 0, Nothing, n.Kids(0))
            Else
                cur = Nodo.NextInTree(a, n)
            End If
            Do While cur IsNot Nothing
                If test(cur) Then Return New Xml(cur)
                cur = Nodo.NextInTree(cur, n)
            Loop
            Return Nothing
        End Function

        ''' <summary>Matcher for a pattern where "*" stands for any text (also none); otherwise exact, case-sensitive.</summary>
        Private Shared Function Matcher(pattern As String) As Func(Of String, Boolean)
            Dim p = If(pattern, "")
            If p = "*" Then Return Function(s) True
            If p.IndexOf("*"c) < 0 Then Return Function(s) String.Equals(If(s, ""), p, StringComparison.Ordinal)
            Dim re As New Regex("^" & Regex.Escape(p).Replace("\*", ".*") & "$", RegexOptions.Singleline)
            Return Function(s) re.IsMatch(If(s, ""))
        End Function

        Public Function SearchForTag(afterPtr As Xml, tag As String) As Xml
            Dim mt = Matcher(tag)
            Return Search(afterPtr, Function(x) mt(x.Tag))
        End Function

        Public Function SearchForAttribute(afterPtr As Xml, tag As String, attr As String, valuePattern As String) As Xml
            Dim mt = Matcher(tag)
            Dim mv = Matcher(valuePattern)
            Return Search(afterPtr, Function(x)
                                        If Not mt(x.Tag) Then Return False
                                        Dim i = x.AttrIndex(attr)
                                        Return i >= 0 AndAlso mv(x.AValues(i))
                                    End Function)
        End Function

        Public Function SearchForContent(afterPtr As Xml, tag As String, contentPattern As String) As Xml
            Dim mt = Matcher(tag)
            Dim mc = Matcher(contentPattern)
            Return Search(afterPtr, Function(x) mt(x.Tag) AndAlso mc(x.Text))
        End Function

        Public Function SearchAllForContent(afterPtr As Xml, contentPattern As String) As Xml
            Dim mc = Matcher(contentPattern)
            Return Search(afterPtr, Function(x) mc(x.Text))
        End Function

        ' ---- moving and removing subtrees ----

        ''' <summary>Moves tree (with its subtree) to the end of this node's children; the tree handle
        ''' keeps pointing at it, now inside this tree.</summary>
        Public Function AddChildTree(tree As Xml) As Boolean
            If tree Is Nothing Then Return False
            Return n.Add(tree.n)
        End Function

        ''' <summary>Moves tree to position index among the children.</summary>
        Public Sub InsertChildTreeBefore(index As Integer, tree As Xml)
            If tree IsNot Nothing Then n.Insert(index, tree.n)
        End Sub

        ''' <summary>Moves tree right after the child at index.</summary>
        Public Sub InsertChildTreeAfter(index As Integer, tree As Xml)
            If tree IsNot Nothing Then n.Insert(index + 1, tree.n)
        End Sub

        ''' <summary>Detaches this node (with its subtree): it becomes the root of its own tree.</summary>
        Public Sub RemoveFromTree()
            n.Detach()
        End Sub

        Public Sub RemoveAllChildren()
            For Each k In n.Kids
                k.Parent = Nothing
            Next
            n.Kids.Clear()
        End Sub

        Public Sub RemoveChildByIndex(index As Integer)
            If index >= 0 AndAlso index < n.Kids.Count Then n.Kids(index).Detach()
        End Sub

        ''' <summary>Removes the first child found along the path.</summary>
        Public Sub RemoveChild(tagPath As String)
            Dim c = n.Path(tagPath)
            If c IsNot Nothing Then c.Detach()
        End Sub

        ''' <summary>Swaps the places of this node and tree (each keeps its subtree; handles follow their nodes).</summary>
        Public Function SwapTree(tree As Xml) As Boolean
            If tree Is Nothing OrElse tree.n Is n Then Return False
            Dim a = n, b = tree.n
            If a.IsBelow(b) OrElse b.IsBelow(a) Then Return False
            Dim pa = a.Parent, ia = a.Index(), pb = b.Parent, ib = b.Index()
            If pa Is Nothing OrElse pb Is Nothing Then Return False
            pa.Kids(ia) = b : pb.Kids(ib) = a
            a.Parent = pb : a.Pos = ib
            b.Parent = pa : b.Pos = ia
            Return True
        End Function

        ''' <summary>Stable ascending sort of the children by the content of their child sortTag (ordinal text order).</summary>
        Public Sub SortRecordsByContent(sortTag As String, ascending As Boolean)
            Dim key = Function(k As Nodo) If(k.Path(sortTag)?.Text, "")
            Dim sorted = n.Kids.OrderBy(key, StringComparer.Ordinal).ToList()
            n.Kids.Clear()
            n.Kids.AddRange(sorted)
            For i = 0 To n.Kids.Count - 1
                n.Kids(i).Pos = i
            Next
        End Sub

        ' ---- whole documents ----

        ''' <summary>Points this handle at a new empty root; the tree it pointed into is left as it was.</summary>
        Public Sub Clear()
            n = New Nodo("unnamed")
        End Sub

        ''' <summary>Parses the text; on success this handle points at the root of the new tree
        ''' (the tree it pointed into before is left as it was). False, and no change, on bad XML.</summary>
        Public Function LoadXml(xmlText As String) As Boolean
            If String.IsNullOrEmpty(xmlText) Then Return False
            Try
                Return MoveTo(Nodo.Parse(xmlText))
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>As LoadXml, from a file (encoding from its declaration/BOM). False on a missing or bad file.</summary>
        Public Function LoadXmlFile(path As String) As Boolean
            Try
                If Not File.Exists(path) Then Return False
                ' the declared encoding (utf-8 when none or not a single-byte one); a BOM, stripped, wins
                Dim b = File.ReadAllBytes(path)
                Dim m = Regex.Match(System.Text.Encoding.GetEncoding(28591).GetString(b, 0, Math.Min(b.Length, 200)), "^[^<]*<\?xml\s[^>]*?\bencoding\s*=\s*[""']([^""']+)")
                Dim enc As System.Text.Encoding = New UTF8Encoding(False)
                Try
                    If m.Success AndAlso System.Text.Encoding.GetEncoding(m.Groups(1).Value).IsSingleByte Then enc = System.Text.Encoding.GetEncoding(m.Groups(1).Value)
                Catch ex As ArgumentException
                End Try
                Using rd As New StreamReader(New MemoryStream(b), enc, True)
                    Return MoveTo(Nodo.Parse(rd.ReadToEnd()))
                End Using
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>Text of the subtree, indented, CRLF; a root gets the xml declaration first.</summary>
        Public Function GetXml() As String
            Dim sb As New StringBuilder()
            If n.Parent Is Nothing Then sb.Append(Declaration()).Append(vbCrLf)
            n.Write(sb, 0, False)
            Return sb.ToString()
        End Function

        Private Function Declaration() As String
            Return "<?xml version=""1.0"" encoding=""" & n.Enc & """?>"
        End Function

        ''' <summary>Writes the declaration and the subtree, in the encoding named by Encoding (no BOM).</summary>
        Public Function SaveXml(path As String) As Boolean
            Try
                Dim sb As New StringBuilder()
                sb.Append(Declaration()).Append(vbCrLf)
                n.Write(sb, 0, False)
                Dim enc As System.Text.Encoding
                Try
                    enc = System.Text.Encoding.GetEncoding(n.Enc)
                Catch ex As ArgumentException
                    enc = New UTF8Encoding(False)
                End Try
                If TypeOf enc Is UTF8Encoding Then enc = New UTF8Encoding(False)
                File.WriteAllText(path, sb.ToString(), enc)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ' ---- compressed and binary content ----

        ''' <summary>Replaces the children by their XML text, deflated and base64-encoded, as CDATA content.</summary>
        Public Function ZipTree() As Boolean
            Dim sb As New StringBuilder()
            For Each k In n.Kids
                k.Write(sb, 0, False)
            Next
            Dim ms As New MemoryStream()
            Using z As New DeflateStream(ms, CompressionMode.Compress, True)
                Dim b = System.Text.Encoding.UTF8.GetBytes(sb.ToString())
                z.Write(b, 0, b.Length)
            End Using
            RemoveAllChildren()
            n.Text = Convert.ToBase64String(ms.ToArray())
            n.IsCdata = True
            Return True
        End Function

        ''' <summary>Undoes ZipTree. A node that has children or no compressed content is left as it is (False).</summary>
        Public Function UnzipTree() As Boolean
            If n.Kids.Count > 0 OrElse n.Text.Trim() = "" Then Return False
            Dim wrapper As Nodo
            Try
                Dim data = Convert.FromBase64String(n.Text.Trim())
                Dim s As String
                Using z As New DeflateStream(New MemoryStream(data), CompressionMode.Decompress), rd As New StreamReader(z, System.Text.Encoding.UTF8)
                    s = rd.ReadToEnd()
                End Using
                wrapper = Nodo.Parse("<z>" & s & "</z>")
                If wrapper Is Nothing Then Return False
            Catch ex As Exception
                Return False
            End Try
            n.Text = ""
            n.IsCdata = False
            For Each k In wrapper.Kids.ToList()
                n.Add(k)
            Next
            Return True
        End Function

        ''' <summary>Decodes the base64 content into the file. False when the content is not base64 or the write fails.</summary>
        Public Function SaveBinaryContent(filename As String, unzipFlag As Boolean, decryptFlag As Boolean, password As String) As Boolean
            Try
                File.WriteAllBytes(filename, Convert.FromBase64String(n.Text.Trim()))
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>Sets the content to the base64 of the file's bytes. False when the file can't be read.</summary>
        Public Function SetBinaryContentFromFile(filename As String, zipFlag As Boolean, encryptFlag As Boolean, password As String) As Boolean
            Try
                n.Text = Convert.ToBase64String(File.ReadAllBytes(filename))
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

    End Class

End Namespace
