' A WPF dialog that lets the user pick one opaque or one transparent structure from either the
' shared tables archive or the user's own archive, and hands the choice back to the caller. On
' load, and whenever the tab or an archive combo changes, the chosen XML file is loaded into
' xmlCmp. Its "Struttura" nodes are then split by Tipo_Di_Componente into cOpaco or cTrasparente
' rows for the two FlexGrids. Grid selection events keep opacoSel and trasparenteSel current, and
' the OK buttons fill the public result fields before closing with DialogResult True. Option
' Compare Text makes every string "=" in this file case-insensitive, including the attribute
' checks.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Chilkat
Imports System.Windows.Data
Imports C1.WPF

Partial Public Class wndStrutture

    ' dichiarazione delle variabili
    Public tipoStrutImport As Integer = 0
    ''' <summary>
    ''' Copy of the chosen "Struttura" node, set by selezionaStrut only when OK is pressed and
    ''' Nothing otherwise. The tipoStrutImport field above is 0 when nothing was chosen, 1 for an
    ''' opaque and 2 for a transparent.
    ''' </summary>
    Public xmlStrutSel As Chilkat.Xml

    ''' <summary>
    ''' Code and description of the chosen opaque joined by "|". For example, code "12" and
    ''' description "Muro" give "12|Muro". It stays empty unless OK was pressed on the opaque tab.
    ''' </summary>
    Public codOpaco As String

    ''' <summary>
    ''' Same "code|description" form for the chosen transparent, empty otherwise.
    ''' </summary>
    Public codTrasparente As String
    ''' <summary>
    ''' Whole archive currently shown, shared by both tabs, so switching tab reloads it from file.
    ''' selezionaStrut searches this document, so it must still match the visible grid when OK is
    ''' pressed.
    ''' </summary>
    Private xmlCmp As Chilkat.Xml

    ''' <summary>
    ''' Rebuilt on every load, and the search filters build views over whichever list is current.
    ''' </summary>
    Private listOpachi As New ObservableCollection(Of cOpaco)

    Private listTrasparenti As New ObservableCollection(Of cTrasparente)

    ''' <summary>
    ''' Row currently selected in each grid, or Nothing. The OK buttons do nothing while it is
    ''' Nothing.
    ''' </summary>
    Private opacoSel As New cOpaco
    Private trasparenteSel As New cTrasparente

    Private nomeXml As String

    ''' <summary>
    ''' Stays True until Loaded finishes, so selection events raised while the window is being built
    ''' do not start a second load.
    ''' </summary>
    Private bPrimo As Boolean = True

    Private Sub wndStrutture_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        ' Escape cancels, and setting DialogResult closes the modal window.
        If (e.Key = System.Windows.Input.Key.Escape) Then
            Me.DialogResult = False
        End If
    End Sub

    Private Sub wndStrutture_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Resets every output so that closing without OK leaves empty results. Only the opaque
        ' list is loaded here, and the transparent list is built when its tab is selected.
        xmlCmp = New Chilkat.Xml
        xmlStrutSel = Nothing
        opacoSel = Nothing
        trasparenteSel = Nothing

        tipoStrutImport = 0
        codOpaco = ""
        codTrasparente = ""

        ' carico gli opachi
        impostaOpachi()

        bPrimo = False
    End Sub

    Private Sub tabCtrl_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles tabCtrl.SelectionChanged
        ' SelectionChanged is a routed event that also bubbles up from the combos and grids inside
        ' the tabs, so only events raised by the TabControl itself are handled.
        If Not bPrimo AndAlso TypeOf e.Source Is TabControl Then

            ' A tab switch discards any earlier choice before the other archive is loaded.
            tipoStrutImport = 0
            codOpaco = ""
            codTrasparente = ""
            xmlStrutSel = Nothing

            If tabOpachi.IsSelected Then
                ' carico gli opachi
                impostaOpachi()

                ' deseleziono il grid dei trasparenti
                grdTrasparenti.SelectedItem = Nothing
                ' Clearing the hidden tab's selection keeps its OK button from acting on a stale
                ' row.
                trasparenteSel = Nothing

            ElseIf tabTrasparenti.IsSelected Then
                ' carico i trasparenti
                impostaTrasparenti()

                ' deseleziono il grid degli opachi
                grdOpachi.SelectedItem = Nothing
                opacoSel = Nothing

            End If
        End If
    End Sub

    Private Sub butOpOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles butOpOk.Click
        If opacoSel IsNot Nothing Then
            ' Results are stored before DialogResult is set, because setting it closes the window.
            tipoStrutImport = 1
            codOpaco = opacoSel.Codice & "|" & opacoSel.Descrizione
            ' The lookup uses xmlCmp, which still holds the archive whose rows are on screen.
            selezionaStrut(opacoSel.Codice, "Opaco")
            Me.DialogResult = True
        End If

    End Sub

    Private Sub butTrOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles butTrOk.Click
        If trasparenteSel IsNot Nothing Then
            tipoStrutImport = 2
            codTrasparente = trasparenteSel.Codice & "|" & trasparenteSel.Descrizione
            selezionaStrut(trasparenteSel.Codice, "Trasparente")
            Me.DialogResult = True
        End If
    End Sub

    Private Sub butOpChiudi_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles butOpChiudi.Click
        Me.DialogResult = False
    End Sub

    Private Sub butTrChiudi_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles butTrChiudi.Click
        Me.DialogResult = False
    End Sub

    Private Sub cboOpArchivio_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboOpArchivio.SelectionChanged
        If Not bPrimo Then
            ' Starts from an empty document before loading the archive now selected in the combo.
            xmlCmp = New Chilkat.Xml
            opacoSel = Nothing

            tipoStrutImport = 0
            codOpaco = ""
            codTrasparente = ""

            impostaOpachi()

        End If
    End Sub

    Private Sub txtOpSearch_TextChanged(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtOpSearch.TextChanged
        ' The text is lowered here, and the filters lower each field as well, so matching ignores
        ' case.
        Dim strCerca As String = Me.txtOpSearch.Text.ToLower
        CercaOpaco(strCerca, True)
    End Sub

    Private Sub cboTrArchivio_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboTrArchivio.SelectionChanged
        If Not bPrimo Then
            xmlCmp = New Chilkat.Xml
            trasparenteSel = Nothing

            tipoStrutImport = 0
            codOpaco = ""

            codTrasparente = ""
            impostaTrasparenti()

        End If
    End Sub

    Private Sub txtTrSearch_TextChanged(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtTrSearch.TextChanged
        Dim strCerca As String = Me.txtTrSearch.Text.ToLower
        CercaTrasparente(strCerca, True)
    End Sub

    Private Sub grdOpachi_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles grdOpachi.Loaded
        ' Makes the header row 40 units tall once the grid exists.
        Me.grdOpachi.ColumnHeaders.Rows(0).Height = 40
    End Sub

    Private Sub grdOpachi_SelectionChanged(sender As System.Object, e As C1.WPF.FlexGrid.CellRangeEventArgs) Handles grdOpachi.SelectionChanged
        ' When no row is selected, the field holds Nothing.
        opacoSel = Nothing
        If Me.grdOpachi.SelectedItem IsNot Nothing Then
            ' TryCast gives Nothing when the selected item is not a cOpaco, which OK then treats
            ' as no choice.
            opacoSel = TryCast(Me.grdOpachi.SelectedItem, cOpaco)
        End If
    End Sub

    Private Sub grdTrasparenti_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles grdTrasparenti.Loaded
        Me.grdTrasparenti.ColumnHeaders.Rows(0).Height = 40
    End Sub

    Private Sub grdTrasparenti_SelectionChanged(sender As System.Object, e As C1.WPF.FlexGrid.CellRangeEventArgs) Handles grdTrasparenti.SelectionChanged
        trasparenteSel = Nothing
        If Me.grdTrasparenti.SelectedItem IsNot Nothing Then
            trasparenteSel = TryCast(Me.grdTrasparenti.SelectedItem, cTrasparente)
        End If
    End Sub

#Region "Opachi"
    ''' <summary>
    ''' Index 0 picks the shared tables file, and any other index picks the user's file. Both
    ''' archives hold opaques and transparents together, told apart by Tipo_Di_Componente. If
    ''' loading fails, an empty document replaces xmlCmp, so the grid ends up empty instead of
    ''' showing the previous archive.
    ''' </summary>
    Private Sub impostaOpachi()
        ' scelgo l'archivio degli opachi
        If cboOpArchivio.SelectedIndex = 0 Then
            ' carico gli opachi storici
            nomeXml = common.tablesPath & "Abaco11552.xml"
        Else
            ' carico gli opachi inseriti dall'utente
            nomeXml = common.datiUtentiPath & "StruttureUtenteNet.xml"
        End If

        ' carico Xml degli opachi
        If Not xmlCmp.LoadXmlFile(nomeXml) Then
            xmlCmp = New Chilkat.Xml
        End If

        ' carico gli opachi salvati precedentemente
        If xmlCmp IsNot Nothing Then
            caricaOpachi()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds listOpachi from xmlCmp and rebinds the grid. The previous selection and xmlStrutSel
    ''' are cleared first.
    ''' </summary>
    Private Sub caricaOpachi()
        xmlStrutSel = Nothing
        grdOpachi.SelectedItem = Nothing
        ' A tree flagged as CDATA is decompressed with UnzipTree before its nodes are read.
        If xmlCmp.Cdata Then
            xmlCmp.UnzipTree()
        End If

        listOpachi = New ObservableCollection(Of cOpaco)

        grdOpachi.ItemsSource = Nothing

        ' carico tutti i componenti salvati
        Dim xComp As Chilkat.Xml = mFunctionXml.XMLPointerToPath(xmlCmp, "Struttura")
        ' Walks the siblings from the first "Struttura" node until NextSibling returns Nothing,
        ' and skips every node whose type is not Opaco.
        Do While xComp IsNot Nothing

            Dim cod As String = xComp.GetAttrValue("id")
            ' controllo che sia un opaco
            If xComp.GetAttrValue("Tipo_Di_Componente") = "Opaco" Then
                'carico il componente
                Dim giac() As String
                Dim xDatiComp As New Chilkat.Xml
                Dim xOut As New Chilkat.Xml
                Dim itemComp As New cOpaco

                ' A node without a guid attribute gets an empty string.
                If xComp.HasAttribute("guid") Then
                    itemComp.Guid = xComp.GetAttrValue("guid")
                Else
                    itemComp.Guid = ""
                End If

                itemComp.Codice = cod
                itemComp.Descrizione = mFunctionXml.XMLValueFromPath(xComp, "Descrizione")
                xDatiComp = xComp.GetChildWithTag("Dati_Componente")

                ' verifico se sono stati salvati i dati del componente
                If xDatiComp IsNot Nothing Then
                    ' Only the text before the first "=" is kept. For example, "A=B" gives "A",
                    ' and text without "=" is kept whole.
                    giac = mFunctionXml.XMLValueFromPath(xDatiComp, "Giacitura|Descrizione").Split("="c)
                    itemComp.Giacitura = giac(0)

                    xOut = xDatiComp.GetChildWithTag("Output")
                    If xOut IsNot Nothing Then
                        ' Rows with no Dati_Componente or Output child keep cOpaco's default
                        ' thickness and transmittance.
                        itemComp.Spessore = LoadNum(mFunctionXml.XMLValueFromPath(xOut, "Spessore"))
                        itemComp.trasmitTerm = LoadNum(mFunctionXml.XMLValueFromPath(xOut, "Trasmittanza_Termica"))
                    End If

                End If

                listOpachi.Add(itemComp)

                xOut = Nothing
                xDatiComp = Nothing
            End If

            xComp = xComp.NextSibling
        Loop
        ' Binding the full list drops any search filter until the search text changes again.
        grdOpachi.ItemsSource = listOpachi

    End Sub
#End Region


#Region "Trasparenti"
    ''' <summary>
    ''' Mirrors impostaOpachi, using the transparent combo and the same two files.
    ''' </summary>
    Private Sub impostaTrasparenti()
        ' scelgo l'archivio dei trasparenti
        If cboTrArchivio.SelectedIndex = 0 Then
            ' carico i trasparenti storici
            nomeXml = common.tablesPath & "Abaco11552.xml"
        Else
            ' carico i trasparenti inseriti dall'utente
            nomeXml = common.datiUtentiPath & "StruttureUtenteNet.xml"
        End If

        ' carico Xml dei trasparenti
        If Not xmlCmp.LoadXmlFile(nomeXml) Then
            xmlCmp = New Chilkat.Xml
        End If

        ' carico i trasparenti salvati precedentemente
        If xmlCmp IsNot Nothing Then
            caricaTrasparenti()
        End If
    End Sub

    ''' <summary>
    ''' Same walk as caricaOpachi, but it keeps only Trasparente nodes and reads only
    ''' Trasmittanza_Termica.
    ''' </summary>
    Private Sub caricaTrasparenti()
        xmlStrutSel = Nothing
        grdTrasparenti.SelectedItem = Nothing
        If xmlCmp.Cdata Then
            xmlCmp.UnzipTree()
        End If

        listTrasparenti = New ObservableCollection(Of cTrasparente)

        grdTrasparenti.ItemsSource = Nothing

        Dim xComp As Chilkat.Xml = mFunctionXml.XMLPointerToPath(xmlCmp, "Struttura")
        Do While xComp IsNot Nothing

            Dim cod As String = xComp.GetAttrValue("id")
            ' controllo che sia un trasparente
            If xComp.GetAttrValue("Tipo_Di_Componente") = "Trasparente" Then

                'carico il componente
                Dim xDatiComp As New Chilkat.Xml
                Dim xOut As New Chilkat.Xml

                Dim itemComp As New cTrasparente
                If xComp.HasAttribute("guid") Then
                    itemComp.Guid = xComp.GetAttrValue("guid")
                Else
                    itemComp.Guid = ""
                End If

                itemComp.Codice = cod
                itemComp.Descrizione = mFunctionXml.XMLValueFromPath(xComp, "Descrizione")
                xDatiComp = xComp.GetChildWithTag("Dati_Componente")

                ' verifico se sono stati salvati i dati del componente
                If xDatiComp IsNot Nothing Then
                    xOut = xDatiComp.GetChildWithTag("Output")
                    If xOut IsNot Nothing Then
                        itemComp.trasmitTerm = LoadNum(mFunctionXml.XMLValueFromPath(xOut, "Trasmittanza_Termica"))
                    End If

                End If

                listTrasparenti.Add(itemComp)

                xOut = Nothing
                xDatiComp = Nothing

            End If

            xComp = xComp.NextSibling
        Loop
        grdTrasparenti.ItemsSource = listTrasparenti

    End Sub
#End Region

    ''' <summary>
    ''' Finds the first "Struttura" sibling whose id and type both match, and stores a copy made by
    ''' reloading its serialized XML, so later reloads of xmlCmp do not change the result. If
    ''' nothing matches, xmlStrutSel stays Nothing while the caller still closes with True.
    ''' </summary>
    Private Sub selezionaStrut(ByVal codice As String, ByVal tipo As String)
        xmlStrutSel = Nothing

        Dim xCmp As Chilkat.Xml
        If xmlCmp IsNot Nothing Then
            xCmp = mFunctionXml.XMLPointerToPath(xmlCmp, "Struttura")
            Do While xCmp IsNot Nothing
                ' Both comparisons ignore case because of Option Compare Text.
                If xCmp.GetAttrValue("id") = codice And tipo = xCmp.GetAttrValue("Tipo_Di_Componente") Then
                    xmlStrutSel = New Chilkat.Xml
                    xmlStrutSel.LoadXml(xCmp.GetXml)

                    Exit Do
                End If
                xCmp = xCmp.NextSibling
            Loop
        End If
        xCmp = Nothing

    End Sub

    ''' <summary>
    ''' Each call wraps the current listOpachi in a new view, with a filter on code, giacitura or
    ''' description, depending on the radio button. An empty string matches every row, and a Nothing
    ''' string leaves the grid unchanged. strenabled sets whether the search box stays enabled.
    ''' </summary>
    Public Sub CercaOpaco(ByVal strcerca As String, ByVal strenabled As Boolean)
        Dim CVS As System.Windows.Data.CollectionViewSource = New System.Windows.Data.CollectionViewSource()
        If strcerca IsNot Nothing Then
            'Seleziono la collection di partenza, quella degli opachi
            CVS.Source = listOpachi
            ' la trasformo in ICollectionView
            Dim ICV As System.ComponentModel.ICollectionView = CVS.View
            'Faccio la ricerca sul campo scelto con la stringa che mi viene passata tramite la TextBox
            If rdOpCod.IsChecked = True Then
                ICV.Filter = Function(item) (CType(item, cOpaco).Codice.ToLower.Contains(strcerca))
            ElseIf rdOpGiac.IsChecked = True Then
                ICV.Filter = Function(item) (CType(item, cOpaco).Giacitura.ToLower.Contains(strcerca))
            Else
                ICV.Filter = Function(item) (CType(item, cOpaco).Descrizione.ToLower.Contains(strcerca))
            End If
            grdOpachi.ItemsSource = ICV

            'Deseleziono riga dal grid
            grdOpachi.SelectedIndex = -1
            txtOpSearch.IsEnabled = strenabled
        End If

    End Sub

    ''' <summary>
    ''' Same as CercaOpaco for transparents, but only code or description can be searched.
    ''' </summary>
    Public Sub CercaTrasparente(ByVal strcerca As String, ByVal strenabled As Boolean)
        Dim CVS As System.Windows.Data.CollectionViewSource = New System.Windows.Data.CollectionViewSource()
        If strcerca IsNot Nothing Then
            'Seleziono la collection di partenza, quella dei trasparenti
            CVS.Source = listTrasparenti
            ' la trasformo in ICollectionView
            Dim ICV As System.ComponentModel.ICollectionView = CVS.View
            'Faccio la ricerca sul campo scelto con la stringa che mi viene passata tramite la TextBox
            If rdTrCod.IsChecked = True Then
                ICV.Filter = Function(item) (CType(item, cTrasparente).Codice.ToLower.Contains(strcerca))
            Else
                ICV.Filter = Function(item) (CType(item, cTrasparente).Descrizione.ToLower.Contains(strcerca))
            End If
            grdTrasparenti.ItemsSource = ICV

            'Deseleziono riga dal grid
            grdTrasparenti.SelectedIndex = -1
            txtTrSearch.IsEnabled = strenabled
        End If
    End Sub

End Class
