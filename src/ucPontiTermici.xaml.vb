' Lets the user define a thermal bridge in one of two ways: pick it from the catalogue in
' xmlAbacoPT, or type its linear transmittance directly. It computes the value and stores it in
' the project tree xmlStrutturePRJ. Picking an archetype points xmlArchetipoCorrente at its Dati
' node and fills the type list. Picking a type sets xmlPTCorrente; that node's Layout decides
' which input groups show, and its Eccezione selects the formula in CalcoloPT. Salva runs
' ValidateField, then CalcoloPT, then SalvaPT, which writes the form through Salvaxml into a
' Struttura node keyed by GuidPT; LeggiPTermico reads that layout back, so both must keep the same
' element names and the same type-dependent optional fields. With Option Compare Text, string
' comparisons with = and Select Case ignore case.
Option Compare Text

Imports Chilkat
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media

Public Class ucPontiTermici


    Public TrasmittanzaEffettiva As Single
    ''' <summary>
    ''' Identifies this bridge's Struttura node under Ponti_Termici: LeggiPTermico reads it from the
    ''' guid attribute, and SalvaPT uses it to find the node to overwrite or, when none matches, to
    ''' append a new one.
    ''' </summary>
    Public GuidPT As String
    ''' <summary>
    ''' The Dati node of the selected archetype in the catalogue; its Elemento children fill
    ''' cboDescrizionePT, and cboDescrizionePT_SelectionChanged searches it for the chosen type. Set
    ''' by cboArchetipo_SelectionChanged and reset to Nothing by Inizializza.
    ''' </summary>
    Private xmlArchetipoCorrente As Xml
    ''' <summary>
    ''' The catalogue Elemento of the selected type. Its Codice, Layout, Dettaglio and Immagine
    ''' drive the form, and CalcoloPT reads its Eccezione, formula parameters and Campo_Validita
    ''' limits; while it is Nothing CalcoloPT computes nothing.
    ''' </summary>
    Private xmlPTCorrente As Xml
    Private alreadyFocused As Boolean
    ''' <summary>
    ''' True only after the SPIL layout is applied; ValidateField then requires the txtSPil value to
    ''' be above 0 and at most campomax. The other pilastro layouts and AzzeraDati set it False.
    ''' </summary>
    Private PilVisible As Boolean

    ''' <summary>
    ''' Raised by SalvaPT after writing, carrying the Struttura node that was just filled.
    ''' </summary>
    Public Event AggiornaElementoPT(ByVal xn As Xml)

    ''' <summary>
    ''' Fills cboArchetipo with each archetype's Descrizione in document order when a catalogue is
    ''' loaded, then subscribes to the two code pickers. The CaricaComponenti handlers call
    ''' CaricaXPontitermici with arguments that depend on the type code, and the CaricaDati handlers
    ''' copy the chosen component's values into the fields.
    ''' </summary>
    Private Sub ucPontiTermici_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        If Not mFunctionXml.xmlAbacoPT Is Nothing Then
            ' Archetypes are the Elemento children of Archetipi, walked with NextSibling until it
            ' returns Nothing.
            Dim xn As Xml = mFunctionXml.XMLPointerToPath(xmlAbacoPT, "Archetipi|Elemento")
            Do Until xn Is Nothing
                cboArchetipo.Items.Add(mFunctionXml.XMLValueFromPath(xn, "Descrizione"))
                xn = xn.NextSibling
            Loop
        End If

        AddHandler txtCodParete.CaricaComponenti, AddressOf CaricaComponentiParetePT
        AddHandler txtCodDisc.CaricaComponenti, AddressOf CaricaComponentiDiscPT
        AddHandler txtCodParete.CaricaDati, AddressOf CaricaDatiParetePT
        AddHandler txtCodDisc.CaricaDati, AddressOf CaricaDatiDiscPT

    End Sub

    ''' <summary>
    ''' Index 0 is the catalogue origin: the catalogue tab and detail text show, and txtUl is
    ''' read-only because CalcoloPT fills it. Index 1 is the manual origin, where the user types
    ''' txtUl. Any other index, such as -1, leaves the controls as they were.
    ''' </summary>
    Private Sub cboOrigineDati_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDati.SelectionChanged
        Select Case cboOrigineDati.SelectedIndex
            Case 0
                tabCened.Visibility = Windows.Visibility.Visible
                txtDettaglioPT.Visibility = Visibility.Visible
                txtUl.IsEnabled = False
            Case 1
                tabCened.Visibility = Windows.Visibility.Collapsed
                txtDettaglioPT.Visibility = Visibility.Collapsed
                txtUl.IsEnabled = True
        End Select
    End Sub

    ''' <summary>
    ''' Only refreshes the generic picture, which CaricaImmagineGenerica shows for the manual origin
    ''' alone.
    ''' </summary>
    Private Sub cboCategoria_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles cboCategoria.SelectionChanged
        CaricaImmagineGenerica()
    End Sub

    ''' <summary>
    ''' Empties the detail, the archetype code and both pictures, and collapses row 2 of grdAbaco,
    ''' before anything else, so clearing the selection (-1) leaves a blank catalogue area.
    ''' Otherwise it relabels the two component pickers by archetype code, points
    ''' xmlArchetipoCorrente at the matching Dati node and rebuilds the type list.
    ''' </summary>
    Private Sub cboArchetipo_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles cboArchetipo.SelectionChanged
        txtDescrizioneArchetipo.Text = ""
        txtDettaglioPT.Text = ""
        imgPTAbaco.Source = Nothing
        imgPT.Source = Nothing
        grdAbaco.RowDefinitions(2).Height = New GridLength(0)
        If cboArchetipo.SelectedIndex = -1 Then Exit Sub
        ' The combo holds plain strings, so SelectedValue is the displayed Descrizione; the
        ' archetype is found by matching that text against the id attribute of an Elemento under
        ' Archetipi.
        Dim xno As Xml = mFunctionXml.XMLPointerToPath(xmlAbacoPT, "Archetipi").SearchForAttribute(Nothing, "Elemento", "id", cboArchetipo.SelectedValue.ToString)
        txtDescrizioneArchetipo.Text = mFunctionXml.XMLValueFromPath(xno, "Codice")

        ' Codes not listed here keep the labels left by the previous archetype.
        Select Case txtDescrizioneArchetipo.Text
            Case "PIL"
                lblCodice1.Content = "Codice parete"
                lblCodice2.Content = "Codice pilastro"
            Case "ASP", "ARI"
                lblCodice1.Content = "Codice parete"
                lblCodice2.Content = "Codice pilastro"
            Case "COP", "SOL"
                lblCodice1.Content = "Codice parete"
                lblCodice2.Content = "Codice trave"
            Case "PIN"
                lblCodice1.Content = "Codice parete esterna"
                lblCodice2.Content = "Codice parete interna"
            Case "BAL"
                lblCodice1.Content = "Codice parete"
                lblCodice2.Content = "Codice balcone"
            Case "SER"
                lblCodice1.Content = "Codice parete"
                lblCodice2.Content = "Codice serramento"
            Case "COM", "DIS"
                lblCodice1.Content = "Codice solaio"
                lblCodice2.Content = "Codice "
        End Select

        ' The archetype's Codice names its node under Dati; for example, code PIL points at
        ' Dati|PIL.
        xmlArchetipoCorrente = mFunctionXml.XMLPointerToPath(xmlAbacoPT, "Dati|" & txtDescrizioneArchetipo.Text)

        xno = mFunctionXml.XMLPointerToPath(xmlArchetipoCorrente, "Elemento")
        cbotipopt.Text = ""
        ' Clearing the items drops the current selection, which fires
        ' cboDescrizionePT_SelectionChanged with index -1; that handler does nothing in that case.
        cboDescrizionePT.Items.Clear()
        Do Until xno Is Nothing
            cboDescrizionePT.Items.Add(mFunctionXml.XMLValueFromPath(xno, "Descrizione"))
            xno = xno.NextSibling
        Loop
    End Sub

   
    ''' <summary>
    ''' Loads the chosen type. It sets xmlPTCorrente, copies the type's Codice into cbotipopt, shows
    ''' its detail and picture, then applies its Layout and relabels fields from the code. That code
    ''' later decides which component lists are offered, which optional fields Salvaxml writes, and
    ''' which checks ValidateField applies.
    ''' </summary>
    Private Sub cboDescrizionePT_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles cboDescrizionePT.SelectionChanged
        Dim percorso As String
        If Not cboDescrizionePT.SelectedIndex = -1 Then

            ' Uses the same lookup rule as the archetype: the displayed Descrizione is matched
            ' against the id attribute, here only within xmlArchetipoCorrente.
            xmlPTCorrente = xmlArchetipoCorrente.SearchForAttribute(Nothing, "Elemento", "id", cboDescrizionePT.SelectedValue.ToString)


            cbotipopt.Text = mFunctionXml.XMLValueFromPath(xmlPTCorrente, "Codice")
            ' A type without a Codice is refused with an error message. xmlPTCorrente already
            ' points at it, but the picture, layout and labels keep their previous state.
            If cbotipopt.Text = "" Then
                ucMsg.NuovoMessaggio(0, "Componente non valido!")
                Exit Sub
            End If

            txtDettaglioPT.Text = mFunctionXml.XMLValueFromPath(xmlPTCorrente, "Dettaglio")
            ' The picture path is PercorsoImmagini\PT\ followed by the Immagine file name; the
            ' same picture goes to both image controls.
            percorso = PercorsoImmagini & "\PT\" & mFunctionXml.XMLValueFromPath(xmlPTCorrente, "Immagine")

            imgPT.Source = New System.Windows.Media.Imaging.BitmapImage(New System.Uri(percorso, UriKind.Absolute))
            imgPTAbaco.Source = New System.Windows.Media.Imaging.BitmapImage(New System.Uri(percorso, UriKind.Absolute))

            ' Reveals row 2 of grdAbaco, which the archetype handler collapsed.
            grdAbaco.RowDefinitions(2).Height = GridLength.Auto

            ' Layout decides what shows. A row height of 0 hides a grid row and GridLength.Auto
            ' shows it: grdParete row 4 and txtAngolo only for ANGOLO, grdPilastro row 3 only for
            ' SPIL (with PilVisible), grdPilastro row 2 only for TELAIOCONDOMANDA, grdDimensioni
            ' row 1 for SPIL, NONE and NOSPIL. Layouts that collapse GBOXPilastro also empty its
            ' code, transmittance, checkbox and thickness, because Salvaxml writes those fields
            ' whether or not they are visible. An unlisted Layout leaves every control as it was.
            Select Case mFunctionXml.XMLValueFromPath(xmlPTCorrente, "Layout")
                Case "SPIL"
                    GBoxParete.Visibility = Windows.Visibility.Visible
                    GBOXPilastro.Visibility = Windows.Visibility.Visible
                    grdParete.RowDefinitions(4).Height = New GridLength(0)
                    txtAngolo.Visibility = Windows.Visibility.Hidden
                    grdPilastro.RowDefinitions(3).Height = GridLength.Auto
                    PilVisible = True
                    grdPilastro.RowDefinitions(2).Height = New GridLength(0)
                    grdDimensioni.RowDefinitions(1).Height = GridLength.Auto
                Case "NONE"
                    GBoxParete.Visibility = Windows.Visibility.Collapsed
                    GBOXPilastro.Visibility = Windows.Visibility.Collapsed
                    grdParete.RowDefinitions(4).Height = New GridLength(0)
                    txtAngolo.Visibility = Windows.Visibility.Hidden
                    txtCodDisc.txtBoxCodice.Text = ""
                    txttrasmPilastro.Text = ""
                    chkSpessore.IsChecked = False
                    txtSPil.Text = ""
                    grdDimensioni.RowDefinitions(1).Height = GridLength.Auto
                Case "NOSPIL"
                    GBoxParete.Visibility = Windows.Visibility.Visible
                    grdParete.RowDefinitions(4).Height = New GridLength(0)
                    txtAngolo.Visibility = Windows.Visibility.Hidden
                    GBOXPilastro.Visibility = Windows.Visibility.Visible
                    grdPilastro.RowDefinitions(3).Height = New GridLength(0)
                    PilVisible = False
                    grdPilastro.RowDefinitions(2).Height = New GridLength(0)
                    grdDimensioni.RowDefinitions(1).Height = GridLength.Auto

                Case "NOSECONDO"
                    GBoxParete.Visibility = Windows.Visibility.Visible
                    grdParete.RowDefinitions(4).Height = New GridLength(0)
                    txtAngolo.Visibility = Windows.Visibility.Hidden
                    GBOXPilastro.Visibility = Windows.Visibility.Collapsed
                    txtCodDisc.txtBoxCodice.Text = ""
                    txttrasmPilastro.Text = ""
                    chkSpessore.IsChecked = False
                    txtSPil.Text = ""
                    ' Both branches hide the dimension row; the SER branch also empties the
                    ' discontinuity transmittance and code, which are already blank at this point.
                    If Left(cbotipopt.Text, 3) = "SER" Then
                        grdDimensioni.RowDefinitions(1).Height = New GridLength(0)
                        txttrasmPilastro.Text = ""
                        txtCodDisc.txtBoxCodice.Text = ""
                    Else
                        grdDimensioni.RowDefinitions(1).Height = New GridLength(0)
                    End If

                Case "TELAIO"

                    GBoxParete.Visibility = Windows.Visibility.Visible
                    grdParete.RowDefinitions(4).Height = New GridLength(0)
                    txtAngolo.Visibility = Windows.Visibility.Hidden
                    GBOXPilastro.Visibility = Windows.Visibility.Visible
                    grdPilastro.RowDefinitions(3).Height = New GridLength(0)
                    PilVisible = False
                    grdPilastro.RowDefinitions(2).Height = New GridLength(0)
                    grdDimensioni.RowDefinitions(1).Height = New GridLength(0)
                Case "TELAIOCONDOMANDA"

                    GBoxParete.Visibility = Windows.Visibility.Visible
                    GBOXPilastro.Visibility = Windows.Visibility.Visible
                    grdParete.RowDefinitions(4).Height = New GridLength(0)
                    txtAngolo.Visibility = Windows.Visibility.Hidden
                    grdPilastro.RowDefinitions(3).Height = New GridLength(0)
                    PilVisible = False
                    grdPilastro.RowDefinitions(2).Height = GridLength.Auto
                    grdDimensioni.RowDefinitions(1).Height = New GridLength(0)
                Case "ANGOLO"
                    grdParete.RowDefinitions(4).Height = GridLength.Auto
                    txtAngolo.Visibility = Windows.Visibility.Visible
                    GBoxParete.Visibility = Windows.Visibility.Visible
                    GBOXPilastro.Visibility = Windows.Visibility.Collapsed
                    txtCodDisc.txtBoxCodice.Text = ""
                    txttrasmPilastro.Text = ""
                    chkSpessore.IsChecked = False
                    txtSPil.Text = ""
                    txtAngolo.IsEnabled = True
                    grdDimensioni.RowDefinitions(1).Height = New GridLength(0)
            End Select

            ' Relabels by type code. For PIN and SOL005, txtSPil is read-only because
            ' CaricaDatiDiscPT copies the chosen component's thickness into it. For SER, only the
            ' transmittance label changes, and txtSPil keeps its enabled state and label. Every
            ' other code enables txtSPil for user entry under the Spil label.
            If Left(cbotipopt.Text, 3) = "PIN" Then
                    txtSPil.IsEnabled = False
                    lblTrasmittanza2.Content = "Trasmittanza "
                    lblSpessorePil.Content = "Spessore parete interna, LPin "
                ElseIf cbotipopt.Text = "SOL005" Then
                    txtSPil.IsEnabled = False
                    lblTrasmittanza2.Content = "Trasmittanza "
                    lblSpessorePil.Content = "Spessore solaio, LSol "
                ElseIf Left(cbotipopt.Text, 3) = "SER" Then
                    lblTrasmittanza2.Content = "Trasmittanza telaio[W/(m²·K)]"
                Else
                    txtSPil.IsEnabled = True
                    lblTrasmittanza2.Content = "Trasmittanza "
                    lblSpessorePil.Content = "Larghezza pilastro, Spil "
            End If

        End If

    End Sub

    ''' <summary>
    ''' Selecting the whole text on focus lets a new value replace the old one in a single
    ''' keystroke.
    ''' </summary>
    Private Sub TextBox_GotKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles txttrasmPilastro.GotKeyboardFocus
        DirectCast(sender, TextBox).SelectAll()
    End Sub

    ''' <summary>
    ''' Same behaviour for txtUl, triggered when the mouse captures the box.
    ''' </summary>
    Private Sub TextBox_GotMouseCapture(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles txtUl.GotMouseCapture
        DirectCast(sender, TextBox).SelectAll()
    End Sub
    
    Private Sub txtCodParete_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtCodParete.LostFocus
    End Sub


    Private Sub txtCodDisc_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtCodDisc.LostFocus
    End Sub


    Private Sub txtCodParete_Loaded(sender As Object, e As RoutedEventArgs) Handles txtCodParete.Loaded
    End Sub

#Disable Warning IDE1006 ' Convenzioni di denominazione
    ''' <summary>
    ''' Digits and '-' pass, and every other character is blocked except the separators. A typed
    ''' '.' or ',' is entered as separatoreDecimale at the caret.
    ''' </summary>
    Public Sub NumericText_Validate(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
#Enable Warning IDE1006 ' Convenzioni di denominazione
        ' Only the first character of the composition is tested, and Char.IsNumber also accepts
        ' numeric characters outside 0-9.
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        Else
            If e.Text = "." Or e.Text = "," Then
                Dim textBox As TextBox = DirectCast(sender, TextBox)
                ' Writing through SelectedText replaces any selected characters with the
                ' separator, so both '.' and ',' become separatoreDecimale.
                textBox.SelectedText = separatoreDecimale
                ' Moves the caret past the inserted separator; setting Handled to True then stops
                ' the typed key from being inserted as well.
                textBox.CaretIndex = textBox.SelectionStart + textBox.SelectionLength
                e.Handled = True
            ElseIf e.Text = "-" Then
                e.Handled = False
            Else
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub txtid_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles txtid.LostFocus
        ' The id is upper-cased when the user leaves the box, which is the form Salvaxml writes as
        ' the id attribute.
        txtid.Text = UCase(txtid.Text)
        alreadyFocused = False

    End Sub

    Private Sub txtid_GotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles txtid.GotFocus
        txtid.SelectAll()
        alreadyFocused = True
    End Sub

    
    ''' <summary>
    ''' Copies the reference wall's equivalent conductivity, transmittance and thickness into the
    ''' fields, rounded to 3, 3 and 5 decimals and turned into text with the current culture. This
    ''' happens only when CaricaComponente1 accepts the code; otherwise the fields keep their old
    ''' text, and the check has already posted a message.
    ''' </summary>
    Private Sub CaricaDatiParetePT()
        Dim lambda, trasmittanza, spessore As Single
        If CaricaComponente1(txtCodParete.txtBoxCodice.Text, lambda, trasmittanza, spessore, "") Then
            txtCtaEq.Text = Math.Round(lambda, 3)
            txtUr.Text = Math.Round(trasmittanza, 3)
            txtSpessoreCR.Text = Math.Round(spessore, 5)
        End If
    End Sub


    ''' <summary>
    ''' The result of CaricaComponente2 is not tested. When the code is refused, trasmittanza is
    ''' still its initial 0, so txttrasmPilastro shows 0. For PIN and SOL005 the component's
    ''' thickness also goes into txtSPil, which the type handler made read-only.
    ''' </summary>
    Private Sub CaricaDatiDiscPT()
        Dim lambda, trasmittanza, spessore As Single
        CaricaComponente2(txtCodDisc.txtBoxCodice.Text, cbotipopt.Text, lambda, trasmittanza, spessore, "")
        txttrasmPilastro.Text = Math.Round(trasmittanza, 3)
        If Left(cbotipopt.Text, 3) = "PIN" Or cbotipopt.Text = "SOL005" Then
            txtSPil.Text = Math.Round(spessore, 5)
        End If
    End Sub

    ''' <summary>
    ''' COM and DIS codes call CaricaXPontitermici with an empty third argument and 2 as the last;
    ''' every other code passes Cassonetto and 0. Both calls pass Opaco.
    ''' </summary>
    Private Sub CaricaComponentiParetePT()
        If Left(cbotipopt.Text, 3) = "COM" Or Left(cbotipopt.Text, 3) = "DIS" Then
            txtCodParete.CaricaXPontitermici(1, "Opaco", "", 2)
        Else
            txtCodParete.CaricaXPontitermici(1, "Opaco", "Cassonetto", 0)
        End If

    End Sub

    Private Sub CaricaComponentiDiscPT()
        ' SER types draw from Trasparente components, matching the transparent check in
        ' CaricaComponente2; all other types draw from Opaco.
        If Left(cbotipopt.Text, 3) = "SER" Then
            txtCodDisc.CaricaXPontitermici(1, "Trasparente", "", 0)
        Else
            txtCodDisc.CaricaXPontitermici(1, "Opaco", "", 0)

        End If
    End Sub

    ''' <summary>
    ''' Creates the Ponti_Termici node on the first save, then looks for the Struttura whose guid
    ''' equals GuidPT. An existing node is emptied of children and refilled, so saving again updates
    ''' it in place; with no match, a new Struttura is appended.
    ''' </summary>
    Private Sub SalvaPT()
        Dim xno As Xml
        xno = xmlStrutturePRJ.SearchForTag(Nothing, "Ponti_Termici")
        If xno Is Nothing Then
            xno = xmlStrutturePRJ.NewChild("Ponti_Termici", "")
        End If
        Dim campo As Xml = mFunctionXml.XMLPointerToPath(xmlStrutturePRJ, "Ponti_Termici")
        xno = campo.SearchForAttribute(campo, "Struttura", "guid", GuidPT)
        If Not xno Is Nothing Then
            xno.RemoveAllChildren()
        Else
            xno = campo.NewChild("Struttura", "")
        End If
        Salvaxml(xno)
        ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
        RaiseEvent AggiornaElementoPT(xno)
    End Sub


    ''' <summary>
    ''' Serialises the form into xn: the attributes id, guid and Tipo_Di_Componente, then the
    ''' children Descrizione, Descrizione1, Tipo_Di_Componente and Dati_Componente. The Abaco
    ''' subtree is written only for origin index 0. Dati_Componente|Trasmittanza_Termica is written
    ''' for every origin, and LeggiPTermico reads it back into txtUl.
    ''' </summary>
    Private Sub Salvaxml(ByVal xn As Xml)
#Disable Warning IDE0018 ' Dichiarazione dell'inline
        Dim xno As Xml
#Enable Warning IDE0018 ' Dichiarazione dell'inline

        ' xn may be an existing node reused by SalvaPT, so its old attributes are removed before
        ' the new ones are written.
        xn.RemoveAllAttributes()
        xn.AddAttribute("id", txtid.Text)
        xn.AddAttribute("guid", GuidPT)
        xn.AddAttribute("Tipo_Di_Componente", "Ponte termico")
        xn.NewChild("Descrizione", txtdescr.Text)
        xn.NewChild("Descrizione1", txtprovenienza.Text)

        xno = xn.NewChild("Tipo_Di_Componente", "")
        xno.NewChild("Codice", "3")
        xno.NewChild("Descrizione", "Ponte termico")
        '***********************************************************************************************
        ' Dati_Componente
        '***********************************************************************************************
        xno = xn.NewChild("Dati_Componente", "")
        Dim xnoOrigine As Xml = xno.NewChild("Origine_Dei_Dati", "")
        ' Combo indexes are stored as index + 1, so index 0 becomes code 1 and no selection (-1)
        ' becomes code 0 with an empty Descrizione; LeggiPTermico subtracts 1 again.
        xnoOrigine.NewChild("Codice", cboOrigineDati.SelectedIndex + 1)
        If cboOrigineDati.SelectedIndex = -1 Then
            xnoOrigine.NewChild("Descrizione", "")
        Else
            ' The description comes from gArrayOrigineDatiPT at the combo index, so that array is
            ' read in the combo's order.
            xnoOrigine.NewChild("Descrizione", gArrayOrigineDatiPT(cboOrigineDati.SelectedIndex))
        End If

        xnoOrigine = xno.NewChild("Categoria", "")
        xnoOrigine.NewChild("Codice", cboCategoria.SelectedIndex + 1)
        If cboCategoria.SelectedIndex = -1 Then
            xnoOrigine.NewChild("Descrizione", "")
        Else
            xnoOrigine.NewChild("Descrizione", garrayCategoriaPT(cboCategoria.SelectedIndex))
        End If
        ' Only the catalogue origin stores its inputs; the manual origin stores just the final
        ' transmittance written after this block.
        Select Case cboOrigineDati.SelectedIndex
            Case 0
                Dim xnoMAbaco As Xml = xno.NewChild("Abaco", "")
                xnoOrigine = xnoMAbaco.NewChild("Archetipo", "")
                xnoOrigine.NewChild("Codice", txtDescrizioneArchetipo.Text)
                xnoOrigine.NewChild("Descrizione", cboArchetipo.Text)

                xnoOrigine = xnoMAbaco.NewChild("Tipo_Di_Ponte_Termico", "")
                xnoOrigine.NewChild("Codice", cbotipopt.Text)
                xnoOrigine.NewChild("Descrizione", cboDescrizionePT.Text)
                xnoOrigine.NewChild("Dettaglio", txtDettaglioPT.Text)

                xnoOrigine = xnoMAbaco.NewChild("Componente_Riferimento", "")
                xnoOrigine.NewChild("Codice", txtCodParete.txtBoxCodice.Text)

                xnoOrigine.NewChild("Spessore", ReplaceComma(txtSpessoreCR.Text))
                xnoOrigine.NewChild("Conduttivita_equivalente", ReplaceComma(txtCtaEq.Text))
                xnoOrigine.NewChild("Trasmittanza_Termica", ReplaceComma(txtUr.Text))
                ' Optional children depend on the type code and mirror the same tests in
                ' LeggiPTermico: Angolo for COM and DIS, Larghezza_Pilastro for PIL, PIN and
                ' SOL005, Isolante_Maggiore for SER.
                If Left(cbotipopt.Text, 3) = "COM" Or Left(cbotipopt.Text, 3) = "DIS" Then
                    xnoOrigine.NewChild("Angolo", ReplaceComma(txtAngolo.Text))
                End If

                xnoOrigine = xnoMAbaco.NewChild("Componente_Discontinuità", "")
                xnoOrigine.NewChild("Codice", txtCodDisc.txtBoxCodice.Text)
                xnoOrigine.NewChild("Trasmittanza_Termica", ReplaceComma(txttrasmPilastro.Text))
                If Left(cbotipopt.Text, 3) = "PIL" Or Left(cbotipopt.Text, 3) = "PIN" Or cbotipopt.Text = "SOL005" Then
                    xnoOrigine.NewChild("Larghezza_Pilastro", ReplaceComma(txtSPil.Text))
                End If
                If Left(cbotipopt.Text, 3) = "SER" Then
                    ' The checkbox is stored as the text True or False, and LeggiPTermico compares
                    ' against "True".
                    xnoOrigine.NewChild("Isolante_Maggiore", IIf(chkSpessore.IsChecked, "True", "False"))

                End If

                xnoOrigine = xnoMAbaco.NewChild("Dimensioni_Ponte_Termico", "")

                ' Stored as index + 1, like the other codes.
                xnoOrigine.NewChild("Codice", cboDimensioni.SelectedIndex + 1)
                xnoOrigine.NewChild("Descrizione", cboDimensioni.Text)

                xnoMAbaco.NewChild("Trasmittanza_Adimensionale", ReplaceComma(txtUaD.Text))
                xnoMAbaco.NewChild("Valore", ReplaceComma(txtUl.Text))
            Case Else

        End Select
        xno.NewChild("Trasmittanza_Termica", ReplaceComma(txtUl.Text))
    End Sub

    ''' <summary>
    ''' Loads a saved Struttura node into the form, the inverse of Salvaxml. Inizializza runs first,
    ''' so the categories are repopulated and the previous bridge's values are cleared before this
    ''' node's values are applied.
    ''' </summary>
    Public Sub LeggiPTermico(ByVal xno As Xml)
        Inizializza()

        GuidPT = xno.GetAttrValue("guid")

        txtid.Text = xno.GetAttrValue("id")
        txtdescr.Text = mFunctionXml.XMLValueFromPath(xno, "Descrizione")
        txtprovenienza.Text = mFunctionXml.XMLValueFromPath(xno, "Descrizione1")
        ' Stored codes are index + 1, so subtracting 1 restores the index. Setting the index fires
        ' cboOrigineDati_SelectionChanged, which shows or hides the catalogue controls.
        cboOrigineDati.SelectedIndex = LoadNum(mFunctionXml.XMLValueFromPath(xno, "Dati_Componente|Origine_Dei_Dati|Codice")) - 1
        cboCategoria.SelectedIndex = LoadNum(mFunctionXml.XMLValueFromPath(xno, "Dati_Componente|Categoria|Codice")) - 1
        ' When regularPROVersion is False, the manual origin is forced whatever was saved, so the
        ' Select below takes the Case Else branch.
        If regularPROVersion = False Then
            cboOrigineDati.SelectedIndex = 1
        End If
        Select Case cboOrigineDati.SelectedIndex
            Case 0
                tabCened.Visibility = Windows.Visibility.Visible
                Dim campo As Xml = mFunctionXml.XMLPointerToPath(xno, "Dati_Componente|Abaco")
                ' Order matters here. Choosing the archetype fires its handler, which fills
                ' cboDescrizionePT; only then can the saved type be selected, and that type's
                ' handler sets xmlPTCorrente, the layout and the labels. Both selections are
                ' matched by Descrizione text.
                cboArchetipo.SelectedValue = mFunctionXml.XMLValueFromPath(campo, "Archetipo|Descrizione")
                cboDescrizionePT.SelectedValue = mFunctionXml.XMLValueFromPath(campo, "Tipo_Di_Ponte_Termico|Descrizione")
                ' The stored code overrides the one the type handler just copied from the
                ' catalogue.
                cbotipopt.Text = mFunctionXml.XMLValueFromPath(campo, "Tipo_Di_Ponte_Termico|Codice")

                txtCodParete.ScriviCodice(mFunctionXml.XMLValueFromPath(campo, "Componente_Riferimento|Codice"))

                txtSpessoreCR.Text = LoadNum(mFunctionXml.XMLValueFromPath(campo, "Componente_Riferimento|Spessore"))
                txtCtaEq.Text = LoadNum(mFunctionXml.XMLValueFromPath(campo, "Componente_Riferimento|Conduttivita_equivalente"))
                txtUr.Text = LoadNum(mFunctionXml.XMLValueFromPath(campo, "Componente_Riferimento|Trasmittanza_Termica"))
                ' Re-applies the angle row from the stored type code, after the layout handler has
                ' already set it.
                grdParete.RowDefinitions(4).Height = New GridLength(0)
                If Left(cbotipopt.Text, 3) = "COM" Or Left(cbotipopt.Text, 3) = "DIS" Then
                    txtAngolo.Text = LoadNum(mFunctionXml.XMLValueFromPath(campo, "Componente_Riferimento|Angolo"))
                    grdParete.RowDefinitions(4).Height = GridLength.Auto
                End If

                txtCodDisc.ScriviCodice(mFunctionXml.XMLValueFromPath(campo, "Componente_Discontinuità|Codice"))

                txttrasmPilastro.Text = LoadNum(mFunctionXml.XMLValueFromPath(campo, "Componente_Discontinuità|Trasmittanza_Termica"))
                If Left(cbotipopt.Text, 3) = "SER" Then
                    chkSpessore.IsChecked = IIf(mFunctionXml.XMLValueFromPath(campo, "Componente_Discontinuità|Isolante_Maggiore") = "True", True, False)
                End If

                cboDescrizionePT.Text = mFunctionXml.XMLValueFromPath(campo, "Tipo_Di_Ponte_Termico|Descrizione")

                If Left(cbotipopt.Text, 3) = "PIL" Or Left(cbotipopt.Text, 3) = "PIN" Or cbotipopt.Text = "SOL005" Then
                    txtSPil.Text = LoadNum(mFunctionXml.XMLValueFromPath(campo, "Componente_Discontinuità|Larghezza_Pilastro"))
                End If
                ' Turns the dimension code back into an index; CalcoloPT passes that index on to
                ' pick internal (0) or external (1) parameters.
                cboDimensioni.SelectedIndex = LoadNum(mFunctionXml.XMLValueFromPath(campo, "Dimensioni_Ponte_Termico|Codice")) - 1

                ' Shown with three decimals, like the other restored results.
                txtUaD.Text = Format(LoadNum(mFunctionXml.XMLValueFromPath(campo, "Trasmittanza_Adimensionale")), "0.000")
                txtUp.Text = Format(LoadNum(mFunctionXml.XMLValueFromPath(xno, "Dati_Componente|Trasmittanza_Termica")), "0.000")
            Case Else
                tabCened.Visibility = Visibility.Collapsed
                ' Shows the category picture only when a category was restored.
                If cboCategoria.SelectedIndex >= 0 Then CaricaImmagineGenerica()

        End Select

        ' Runs for both origins, so the saved final transmittance always returns to txtUl.
        txtUl.Text = Format(LoadNum(mFunctionXml.XMLValueFromPath(xno, "Dati_Componente|Trasmittanza_Termica")), "0.000")

    End Sub

    ''' <summary>
    ''' Rebuilds the category list and resets the archetype selection and the form values;
    ''' LeggiPTermico calls it before loading.
    ''' </summary>
    Public Sub Inizializza()
        Dim campo As ComboBox = cboCategoria
        campo.Items.Clear()
        ' The loop stops at UBound - 1, so the array's last element is not added to the combo.
        For i As Integer = 0 To UBound(garrayCategoriaPT) - 1
            campo.Items.Add(garrayCategoriaPT(i))
        Next
        campo = Nothing
        ' Setting -1 fires the archetype handler, which empties the detail and pictures and
        ' collapses row 2 of grdAbaco.
        cboArchetipo.SelectedIndex = -1
        xmlArchetipoCorrente = Nothing
        AzzeraDati()
    End Sub
    ''' <summary>
    ''' Blanks the inputs and shows a fixed category picture. It also collapses the angle and
    ''' pilastro rows and clears PilVisible, so ValidateField no longer asks for a thickness.
    ''' </summary>
    Private Sub AzzeraDati()
        Dim percorso As String
        txtid.Text = ""
        txtDescrizioneArchetipo.Text = Nothing
        cboDescrizionePT.SelectedIndex = -1
        cbotipopt.Text = ""

        ' Uses entry 8 of garrayCategoriaPTimg as the default picture.
        percorso = PercorsoImmagini & "\PT\Categorie\" & garrayCategoriaPTimg(8)
        imgPT.Source = New System.Windows.Media.Imaging.BitmapImage(New System.Uri(percorso, UriKind.Absolute))

        txtDettaglioPT.Text = Nothing
        txtCodParete.txtBoxCodice.Text = Nothing
        txtSpessoreCR.Text = Nothing
        txtCtaEq.Text = Nothing
        txtUr.Text = Nothing
        txtAngolo.Text = Nothing
        grdParete.RowDefinitions(4).Height = New GridLength(0)
        txtCodDisc.txtBoxCodice.Text = Nothing
        txttrasmPilastro.Text = Nothing
        chkSpessore.IsChecked = False
        grdPilastro.RowDefinitions(2).Height = New GridLength(0)
        txtSPil.Text = Nothing
        grdPilastro.RowDefinitions(3).Height = New GridLength(0)
        PilVisible = False
        cboDimensioni.SelectedIndex = -1
        txtUaD.Text = Nothing

    End Sub

    ''' <summary>
    ''' For the catalogue origin, computes the linear transmittance from the fields and
    ''' xmlPTCorrente, writes it to txtUl and txtUp, and writes the ratio to txtUaD. It then checks
    ''' the inputs against the type's Campo_Validita and returns that check's result.
    ''' </summary>
    Public Function CalcoloPT() As Boolean
        Dim risultato As Boolean
        risultato = True

#Disable Warning IDE0018 ' Dichiarazione dell'inline
        Dim eccezione As String
#Enable Warning IDE0018 ' Dichiarazione dell'inline

#Disable Warning IDE0018 ' Dichiarazione dell'inline
        Dim Ul As Single
#Enable Warning IDE0018 ' Dichiarazione dell'inline

        Dim Uad As Single

        ' Without a selected type, or with manual origin, nothing is computed and the fields keep
        ' their previous contents; the range check below still runs.
        If Not xmlPTCorrente Is Nothing AndAlso cboOrigineDati.SelectedIndex = 0 Then

            ' Eccezione selects the formula. Compluvi and Displuvi use the angle, the four Da
            ' values use the transmittance in txttrasmPilastro, and any other value, including an
            ' empty one, goes to CalcolaAltroPt.
            eccezione = mFunctionXml.XMLValueFromPath(xmlPTCorrente, "Eccezione")
            Select Case eccezione
                Case "Compluvi", "Displuvi"
                    Ul = CalcoloCompluviDispluvi(eccezione, LoadNum(txtUr.Text), LoadNum(txtAngolo.Text), LoadNum(txtSpessoreCR.Text), cboDimensioni.SelectedIndex)

                Case "DaTelaio", "DaParete", "DaTelaioConDomanda", "DaTelaioConParametro"
                    Ul = CalcoloPTSerramenti(xmlPTCorrente, LoadNum(txtUr.Text), LoadNum(txtCtaEq.Text), LoadNum(txttrasmPilastro.Text), IIf(chkSpessore.IsChecked, True, False))

                Case "sommaparam2int"
                    ' For sommaparam2int, the txtSPil value is passed a second time as SommaParam,
                    ' which CalcolaAltroPt adds to the internal Param_2.
                    Ul = CalcolaAltroPt(xmlPTCorrente, LoadNum(txtUr.Text), LoadNum(txttrasmPilastro.Text), LoadNum(txtSPil.Text), LoadNum(txtCtaEq.Text), cboDimensioni.SelectedIndex, LoadNum(txtSpessoreCR.Text), Uad, LoadNum(txtSPil.Text))

                Case Else
                    Ul = CalcolaAltroPt(xmlPTCorrente, LoadNum(txtUr.Text), LoadNum(txttrasmPilastro.Text), LoadNum(txtSPil.Text), LoadNum(txtCtaEq.Text), cboDimensioni.SelectedIndex, LoadNum(txtSpessoreCR.Text), Uad)
            End Select

            ' Uad is set only by CalcolaAltroPt; after the other two branches it is still 0, so
            ' txtUaD shows 0.
            txtUaD.Text = Math.Round(Uad, 3)


            txtUl.Text = Math.Round(Ul, 3)

            ' txtUp receives the same rounded value as txtUl.
            txtUp.Text = Math.Round(Ul, 3)

        End If

        'CALCOLO DEL CAMPO DI VALIDITA
        If CampoDiValidita(xmlPTCorrente, LoadNum(txtUaD.Text), LoadNum(txtSPil.Text), LoadNum(txtCtaEq.Text), LoadNum(txtUr.Text), LoadNum(txtSpessoreCR.Text), LoadNum(txttrasmPilastro.Text), LoadNum(txtAngolo.Text), "") Then
            risultato = True
        Else
            risultato = False
        End If

        Return risultato
    End Function

    ''' <summary>
    ''' The result is USol × Lsol × tan(alfa), with its sign chosen by eccezione and dimensioni,
    ''' rounded to 3 decimals. Example: USol 0.3, alfa 30°, Lsol 0.4 give tan 0.5774, Tanalfa 0.2309
    ''' and a magnitude of 0.069, negative for Compluvi with dimensioni 0. A dimensioni other than 0
    ''' or 1, or any other eccezione, returns 0.
    ''' </summary>
    Public Function CalcoloCompluviDispluvi(ByVal eccezione As String, ByVal USol As Single, ByVal alfa As Single, ByVal Lsol As Single, ByVal dimensioni As Integer) As Single
        Dim AlfaRad As Single
        Dim ris, Tanalfa As Double
        ' Converts degrees to radians for Math.Tan.
        AlfaRad = alfa * 3.14159265358979 / 180
        Tanalfa = Lsol * Math.Tan(AlfaRad)

        Select Case eccezione
            Case "Compluvi"
                ' Compluvi is negative for index 0 and positive for index 1; Displuvi is the
                ' reverse.
                If dimensioni = 0 Then
                    ris = (-USol) * Tanalfa
                ElseIf dimensioni = 1 Then
                    ris = USol * Tanalfa
                End If
            Case "Displuvi"
                If dimensioni = 1 Then
                    ris = (-USol) * Tanalfa
                ElseIf dimensioni = 0 Then
                    ris = USol * Tanalfa

                End If
        End Select

        Dim trasm As Single

        trasm = Math.Round(ris, 3)

        Return trasm
    End Function

    ''' <summary>
    ''' Computes the bridge from the catalogue element xmlA, the wall transmittance Upar, the
    ''' equivalent conductivity lambda and Utel (the transmittance from txttrasmPilastro, which is
    ''' Kf for SER components). It returns 0 when xmlA is Nothing or when its Eccezione matches none
    ''' of the four cases.
    ''' </summary>
    Public Function CalcoloPTSerramenti(ByVal xmlA As Xml, ByVal Upar As Single, ByVal lambda As Single, ByVal Utel As Single, ByVal spessoreMAg As Boolean) As Single


        Dim DimEst1, DimEst2, DimEst3, DimInt1, DimInt2, DimInt3 As Single
        Dim bDimEst, bDiminint, Uris As Single

        If Not xmlA Is Nothing Then
            Select Case mFunctionXml.XMLValueFromPath(xmlA, "Eccezione")
                Case "DaTelaio"
                    If Not xmlA Is Nothing Then
                        DimEst1 = LoadNum(mFunctionXml.XMLValueFromPath(xmlA, "Dimensioni_Esterne|Param_1"))
                        DimEst2 = LoadNum(mFunctionXml.XMLValueFromPath(xmlA, "Dimensioni_Esterne|Param_2"))
                        DimEst3 = LoadNum(mFunctionXml.XMLValueFromPath(xmlA, "Dimensioni_Esterne|Param_3"))

                    End If

                    ' Each end value is linear in Upar and lambda: Param_1 + Param_2 × Upar +
                    ' Param_3 × lambda.
                    bDimEst = DimEst1 + DimEst2 * Upar + DimEst3 * lambda

                    If Not xmlA Is Nothing Then
                        DimInt1 = LoadNum(mFunctionXml.XMLValueFromPath(xmlA, "Dimensioni_Interne|Param_1"))
                        DimInt2 = LoadNum(mFunctionXml.XMLValueFromPath(xmlA, "Dimensioni_Interne|Param_2"))
                        DimInt3 = LoadNum(mFunctionXml.XMLValueFromPath(xmlA, "Dimensioni_Interne|Param_3"))

                    End If

                    bDiminint = DimInt1 + DimInt2 * Upar + DimInt3 * lambda

                    ' Interpolates linearly in Utel, from the external value at Utel 1.9 to the
                    ' internal value at Utel 5.5. Example: external 0.1, internal 0.3 and Utel 3.7
                    ' give (1.8 / 3.6) × 0.2 + 0.1 = 0.2.
                    Uris = (Utel - 1.9) / 3.6 * (bDiminint - bDimEst) + bDimEst

                Case "DaParete"
                    If Not xmlA Is Nothing Then
                        DimEst1 = LoadNum(mFunctionXml.XMLValueFromPath(xmlA, "Formula|Param_1"))
                        DimEst2 = LoadNum(mFunctionXml.XMLValueFromPath(xmlA, "Formula|Param_2"))
                        DimEst3 = LoadNum(mFunctionXml.XMLValueFromPath(xmlA, "Formula|Param_3"))

                    End If

                    ' A single linear formula from the Formula parameters, with no dependence on
                    ' Utel.
                    Uris = DimEst1 + DimEst2 * Upar + DimEst3 * lambda

                Case "DaTelaioConDomanda"

                    If Not xmlA Is Nothing Then
                        DimEst1 = LoadNum(mFunctionXml.XMLValueFromPath(xmlA, "Dimensioni_Esterne|Param_1"))
                        DimEst2 = LoadNum(mFunctionXml.XMLValueFromPath(xmlA, "Dimensioni_Esterne|Param_2"))
                        DimEst3 = LoadNum(mFunctionXml.XMLValueFromPath(xmlA, "Dimensioni_Esterne|Param_3"))

                    End If

                    bDimEst = DimEst1 + DimEst2 * Upar + DimEst3 * lambda

                    If Not xmlA Is Nothing Then
                        DimInt1 = LoadNum(mFunctionXml.XMLValueFromPath(xmlA, "Dimensioni_Interne|Param_1"))
                        DimInt2 = LoadNum(mFunctionXml.XMLValueFromPath(xmlA, "Dimensioni_Interne|Param_2"))
                        DimInt3 = LoadNum(mFunctionXml.XMLValueFromPath(xmlA, "Dimensioni_Interne|Param_3"))

                    End If
                    ' Here the internal end uses its parameters differently: only Param_1 when
                    ' spessoreMAg is True (the chkSpessore box), otherwise Param_2 × lambda +
                    ' Param_3; Upar does not enter it.
                    If spessoreMAg = True Then
                        bDiminint = DimInt1
                    Else
                        bDiminint = DimInt2 * lambda + DimInt3
                    End If


                    Uris = (Utel - 1.9) / 3.6 * (bDiminint - bDimEst) + bDimEst

                Case "DaTelaioConParametro"
                     ' A fixed scale with no catalogue parameters: 0.03 at Utel 1.9 and 0.06 at
                     ' 5.5; Utel 3.7 gives 0.03 × 1.5 = 0.045.
                     Uris = 0.03 * ((Utel - 1.9) / 3.6 + 1)
            End Select
        End If

        Dim trasm As Single

        ' Rounded to 3 decimals, like the other formulas.
        trasm = Math.Round(Uris, 3)

        Return trasm
    End Function
    ''' <summary>
    ''' General catalogue formula. Each of its two terms combines a catalogue coefficient with an
    ''' input chosen by name under Parametri, using the coefficient's Op attribute ('per'
    ''' multiplies, 'div' divides). The result is Param_1 plus both terms, or, for Formula1, the
    ''' product of the two terms. dimensioni 0 reads Dimensioni_Interne, 1 reads Dimensioni_Esterne,
    ''' and any other value returns 0. Uad is also returned by reference.
    ''' </summary>
    Public Function CalcolaAltroPt(ByVal xmlA As Xml, ByVal Upar As Single, ByVal Upil As Single, ByVal SPIl As Single, ByVal lambda As Single, ByVal dimensioni As Integer, ByVal spessore As Single, ByRef Uad As Single, Optional ByVal SommaParam As Single = 0) As Single
        Dim DimInt1, DimInt2, DimInt3, DimEst1, DimEst2, DimEst3, FormulaDefinitiva, Primo, Secondo, variabile1, variabile2 As Single
        Dim op2, op3 As String

        ' Uad defaults to 1 and becomes Upil / Upar only when Upar is positive, so a zero wall
        ' transmittance never divides; with xmlA Nothing it stays 1.
        Uad = 1
#Disable Warning IDE0018 ' Dichiarazione dell'inline
        Dim eccezione As String
#Enable Warning IDE0018 ' Dichiarazione dell'inline

        Dim op2Definitiva As String

        If Not xmlA Is Nothing Then


            eccezione = mFunctionXml.XMLValueFromPath(xmlA, "Eccezione")
            If Upar > 0 Then Uad = Upil / Upar

            Dim parametro1, parametro2 As String
            parametro1 = mFunctionXml.XMLValueFromPath(xmlA, "Parametri|Primo")
            parametro2 = mFunctionXml.XMLValueFromPath(xmlA, "Parametri|Secondo")

            ' Names are matched ignoring case; an unknown or empty name leaves Primo at 0, so a
            ' 'per' term built on it becomes 0.
            Select Case LCase(parametro1)
                Case "uad"
                    If Upar > 0 Then Uad = Upil / Upar
                    Primo = Uad

                Case "lambdaeq"
                    Primo = lambda

                Case "spil", "lpin"
                    Primo = SPIl
                Case "lpar"
                    Primo = spessore
                Case "upar"
                    Primo = Upar
            End Select

            Select Case LCase(parametro2)
                Case "uad"
                    If Upar > 0 Then Uad = Upil / Upar
                    Secondo = Uad

                Case "lambdaeq"
                    Secondo = lambda

                Case "lpar"
                    Secondo = spessore
                Case "spil", "lpin"
                    Secondo = SPIl
                Case "upar"
                    Secondo = Upar
            End Select

        End If

        If dimensioni = 0 Then

            If Not xmlA Is Nothing Then

                DimInt1 = LoadNum(mFunctionXml.XMLValueFromPath(xmlA, "Dimensioni_Interne|Param_1"))
                DimInt2 = LoadNum(mFunctionXml.XMLValueFromPath(xmlA, "Dimensioni_Interne|Param_2"))
                DimInt3 = LoadNum(mFunctionXml.XMLValueFromPath(xmlA, "Dimensioni_Interne|Param_3"))


                op2Definitiva = mFunctionXml.XMLPointerToPath(xmlA, "Dimensioni_Interne|Param_2").GetAttrValue("Op")
                op3 = mFunctionXml.XMLPointerToPath(xmlA, "Dimensioni_Interne|Param_3").GetAttrValue("Op")

                ' sommaparam2int adds SommaParam (the txtSPil value from CalcoloPT) to the
                ' coefficient before its operation is applied.
                If eccezione = "sommaparam2int" Then DimInt2 = DimInt2 + SommaParam

                ' A missing or unknown Op leaves the term at 0. A 'div' by a zero input does not
                ' throw: Single division gives infinity or NaN, and Math.Round passes that
                ' through.
                Select Case op2Definitiva
                    Case "per"
                        variabile1 = DimInt2 * Primo
                    Case "div"
                        variabile1 = DimInt2 / Primo
                End Select

                Select Case op3
                    Case "per"
                        variabile2 = DimInt3 * Secondo
                    Case "div"
                        variabile2 = DimInt3 / Secondo
                End Select

                ' Example: Param_1 0.1; Param_2 0.2 'per' Uad 3 (Upil 1.5 / Upar 0.5); Param_3
                ' 0.05 'div' lpar 0.25. These give 0.1 + 0.6 + 0.2 = 0.9; with Formula1 the result
                ' would be 0.6 × 0.2 = 0.12.
                If eccezione = "Formula1" Then
                    FormulaDefinitiva = variabile1 * variabile2
                Else
                    FormulaDefinitiva = DimInt1 + variabile1 + variabile2
                End If

            End If

        ElseIf dimensioni = 1 Then

            If Not xmlA Is Nothing Then

                ' The external branch has no sommaparam2int or Formula1 handling; it always sums
                ' Param_1 and the two terms.
                DimEst1 = LoadNum(mFunctionXml.XMLValueFromPath(xmlA, "Dimensioni_Esterne|Param_1"))
                DimEst2 = LoadNum(mFunctionXml.XMLValueFromPath(xmlA, "Dimensioni_Esterne|Param_2"))
                DimEst3 = LoadNum(mFunctionXml.XMLValueFromPath(xmlA, "Dimensioni_Esterne|Param_3"))

                op2 = mFunctionXml.XMLPointerToPath(xmlA, "Dimensioni_Esterne|Param_2").GetAttrValue("Op")
                op3 = mFunctionXml.XMLPointerToPath(xmlA, "Dimensioni_Esterne|Param_3").GetAttrValue("Op")

                Select Case op2
                    Case "per"
                        variabile1 = DimEst2 * Primo
                    Case "div"
                        variabile1 = DimEst2 / Primo
                End Select

                Select Case op3
                    Case "per"
                        variabile2 = DimEst3 * Secondo
                    Case "div"
                        variabile2 = DimEst3 / Secondo
                End Select
                FormulaDefinitiva = DimEst1 + variabile1 + variabile2
            End If
        End If

        Dim trasm As Single

        trasm = Math.Round(FormulaDefinitiva, 3)

        Return trasm

    End Function

    ''' <summary>
    ''' Compares each input with the Min and Max of the matching node under the type's
    ''' Campo_Validita; a node that is absent is skipped. Bounds are inclusive, so only a value
    ''' above Max or below Min posts a level-1 message naming xmlptcorr's id. The return value is
    ''' set to False at the start, and no branch changes it.
    ''' </summary>
    Public Function CampoDiValidita(ByVal xmlptcorr As Xml, ByVal Uad As Single, ByVal SPIl As Single, ByVal LambdaEq As Single, ByVal trasmParete As Single, ByVal spessore As Single, ByVal trasmPilastro As Single, ByVal angolo As Single, ByVal codPT As String) As Boolean

        CampoDiValidita = False
        'CAMPO DI VALIDITA
#Disable Warning IDE0018 ' Dichiarazione dell'inline
        Dim xno As Xml
#Enable Warning IDE0018 ' Dichiarazione dell'inline

#Disable Warning IDE0018 ' Dichiarazione dell'inline
        Dim Min As Single
#Enable Warning IDE0018 ' Dichiarazione dell'inline

#Disable Warning IDE0018 ' Dichiarazione dell'inline
        Dim Max As Single
#Enable Warning IDE0018 ' Dichiarazione dell'inline

#Disable Warning IDE0018 ' Dichiarazione dell'inline
        Dim campocorr As Single
#Enable Warning IDE0018 ' Dichiarazione dell'inline

#Disable Warning IDE0018 ' Dichiarazione dell'inline
        Dim xnovalidita As Xml
#Enable Warning IDE0018 ' Dichiarazione dell'inline

        xnovalidita = mFunctionXml.XMLPointerToPath(xmlptcorr, "Campo_Validita")
        ' The U limits apply to Uad, the ratio of discontinuity to wall transmittance.
        xno = mFunctionXml.XMLPointerToPath(xnovalidita, "U")
        If Not xno Is Nothing Then
            Min = LoadNum(mFunctionXml.XMLValueFromPath(xno, "Min"))
            Max = LoadNum(mFunctionXml.XMLValueFromPath(xno, "Max"))
            campocorr = Uad
            If campocorr > Max Or campocorr < Min Then
                ucMsg.NuovoMessaggio(1, "La trasmittanza adimensionale non rispetta il campo di validità (" & Min & " - " & Max & ") per il ponte termico " & codPT & " di tipo " & xmlptcorr.GetAttrValue("id") & "" & "")
            End If
        End If

        xno = mFunctionXml.XMLPointerToPath(xnovalidita, "SPil")
        If Not xno Is Nothing Then
            Min = LoadNum(mFunctionXml.XMLValueFromPath(xno, "Min"))
            Max = LoadNum(mFunctionXml.XMLValueFromPath(xno, "Max"))
            campocorr = SPIl
            If campocorr > Max Or campocorr < Min Then
                ucMsg.NuovoMessaggio(1, "La larghezza del pilastro non rispetta il campo di validità (" & Min & " - " & Max & ") per il ponte termico  " & codPT & " di tipo " & xmlptcorr.GetAttrValue("id") & "!")
            End If
        End If

        xno = mFunctionXml.XMLPointerToPath(xnovalidita, "Lambda")
        If Not xno Is Nothing Then
            Min = LoadNum(mFunctionXml.XMLValueFromPath(xno, "Min"))
            Max = LoadNum(mFunctionXml.XMLValueFromPath(xno, "Max"))
            campocorr = LambdaEq
            If campocorr > Max Or campocorr < Min Then
                ucMsg.NuovoMessaggio(1, "La conduttività equivalente non rispetta il campo di validità (" & Min & " - " & Max & ") per il ponte termico  " & codPT & " di tipo " & xmlptcorr.GetAttrValue("id") & "!")
            End If
        End If

        xno = mFunctionXml.XMLPointerToPath(xnovalidita, "UPar")
        If Not xno Is Nothing Then
            Min = LoadNum(mFunctionXml.XMLValueFromPath(xno, "Min"))
            Max = LoadNum(mFunctionXml.XMLValueFromPath(xno, "Max"))
            campocorr = trasmParete
            If campocorr > Max Or campocorr < Min Then
                ucMsg.NuovoMessaggio(1, "La trasmittanza della parete non rispetta il campo di validità (" & Min & " - " & Max & ") per il ponte termico  " & codPT & " di tipo " & xmlptcorr.GetAttrValue("id") & "!")
            End If
        End If

        xno = mFunctionXml.XMLPointerToPath(xnovalidita, "LPar")
        If Not xno Is Nothing Then
            Min = LoadNum(mFunctionXml.XMLValueFromPath(xno, "Min"))
            Max = LoadNum(mFunctionXml.XMLValueFromPath(xno, "Max"))
            campocorr = spessore
            If campocorr > Max Or campocorr < Min Then
                ucMsg.NuovoMessaggio(1, "Lo spessore della parete non rispetta il campo di validità (" & Min & " - " & Max & ") per il ponte termico  " & codPT & " di tipo " & xmlptcorr.GetAttrValue("id") & "!")
            End If
        End If

        xno = mFunctionXml.XMLPointerToPath(xnovalidita, "UTel")
        If Not xno Is Nothing Then
            Min = LoadNum(mFunctionXml.XMLValueFromPath(xno, "Min"))
            Max = LoadNum(mFunctionXml.XMLValueFromPath(xno, "Max"))
            ' UTel is checked against trasmPilastro. A zero value is reported at level 0 as an
            ' unusable component rather than as a range message.
            campocorr = trasmPilastro
            If campocorr = 0 Then
                ucMsg.NuovoMessaggio(0, "Il componente serramento utilizzato nel ponte termico  " & codPT & " non è valido per questo tipo di calcolo!")
            Else
                If campocorr > Max Or campocorr < Min Then
                    ucMsg.NuovoMessaggio(1, "La trasmittanza del telaio non rispetta il campo di validità (" & Min & " - " & Max & ") per il ponte termico " & codPT & "  di tipo " & xmlptcorr.GetAttrValue("id") & "!")
                End If

            End If
        End If

        xno = mFunctionXml.XMLPointerToPath(xnovalidita, "Alfa")
        If Not xno Is Nothing Then
            Min = LoadNum(mFunctionXml.XMLValueFromPath(xno, "Min"))
            Max = LoadNum(mFunctionXml.XMLValueFromPath(xno, "Max"))
            campocorr = angolo
            If campocorr > Max Or campocorr < Min Then
                ucMsg.NuovoMessaggio(1, "L'angolo di inclinazione non rispetta il campo di validità (" & Min & " - " & Max & ") per il ponte termico " & codPT & "  di tipo " & xmlptcorr.GetAttrValue("id") & "!")
            End If
        End If


    End Function

    ''' <summary>
    ''' Checks the required inputs and returns True when something is wrong, False when all is
    ''' valid. Messages are cleared and highlight colours reset first, so each call shows only the
    ''' current problems. For the catalogue origin it also reloads component values from the
    ''' project, refreshing the fields CalcoloPT reads.
    ''' </summary>
    Public Function ValidateField() As Boolean
        Dim Errore As Boolean

        Errore = False
        ucMsg.CancellaMessaggi()

        cboArchetipo.BorderBrush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(172, 172, 172))
        cboArchetipo.BorderThickness = New Thickness(1)
        cboDimensioni.BorderBrush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(172, 172, 172))
        cboDimensioni.BorderThickness = New Thickness(1)
        cboDescrizionePT.BorderBrush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(172, 172, 172))
        cboDescrizionePT.BorderThickness = New Thickness(1)

        txtCodParete.txtBoxCodice.Background = Brushes.White
        txtAngolo.Background = Brushes.White
        txtCodDisc.txtBoxCodice.Background = Brushes.White
        txtSPil.Background = Brushes.White
        txtUl.Background = Brushes.White
        txtUl.Background = Brushes.White

        Dim trasmittanza, lambda, angolo, spessore, val As Single
        ' The upper bound for numeric entries, used in both origin branches.
        Const campomax As Long = 9999999

        Select Case cboOrigineDati.SelectedIndex
            Case 0

                If cboArchetipo.SelectedIndex = -1 Then
                    ucMsg.NuovoMessaggio(0, "Inserire l'archetipo!")
                    cboArchetipo.BorderBrush = Brushes.Salmon
                    cboArchetipo.BorderThickness = New Thickness(4)
                    Errore = True
                End If

                If cboDimensioni.SelectedIndex = -1 Then
                    ucMsg.NuovoMessaggio(0, "Indicare il tipo di dimensioni!")
                    cboDimensioni.BorderBrush = Brushes.Salmon
                    cboDimensioni.BorderThickness = New Thickness(4)
                    Errore = True
                End If
                If cboDescrizionePT.SelectedIndex = -1 Then
                    ucMsg.NuovoMessaggio(0, "Inserire una tipologia per il componente!")
                    cboDescrizionePT.BorderBrush = Brushes.Salmon
                    cboDescrizionePT.BorderThickness = New Thickness(4)
                    Errore = True
                End If

                ' Wall checks apply only when the layout shows that group.
                If GBoxParete.Visibility = Windows.Visibility.Visible Then
                    If txtCodParete.txtBoxCodice.Text = "" Then
                        If GBoxParete.Visibility = Windows.Visibility.Visible Then
                            ucMsg.NuovoMessaggio(0, "Inserire un codice per la parete!")
                            txtCodParete.txtBoxCodice.Background = Brushes.Salmon
                            Errore = True
                        Else
                        End If

                    Else
                        ' Reloads the wall values, so the calculation uses the component's current
                        ' data. A component with zero conductivity or zero thickness is rejected,
                        ' because the formulas take both as inputs.
                        If CaricaComponente1(txtCodParete.txtBoxCodice.Text, lambda, trasmittanza, spessore, "") Then
                            txtCtaEq.Text = Math.Round(lambda, 3)
                            txtUr.Text = Math.Round(trasmittanza, 3)
                            txtSpessoreCR.Text = Math.Round(spessore, 5)
                            If lambda = 0 Or spessore = 0 Then
                                ucMsg.NuovoMessaggio(0, "Il componente " & txtCodParete.txtBoxCodice.Text & " non è correttamente definito!")
                                Errore = True
                            End If
                        Else
                            ' No message is posted here, because ControlloComponenteOpaco has
                            ' already posted one.
                            Errore = True
                        End If

                    End If

                    If txtAngolo.Visibility = Visibility.Visible Then
                        angolo = LoadNum(txtAngolo.Text)
                        ' The angle must lie between 0 and 30 inclusive.
                        If angolo < 0 Or angolo > 30 Then
                            ucMsg.NuovoMessaggio(0, "Inserire un valore per l'angolo compreso tra 0° e 30°!")
                            txtAngolo.Background = Brushes.Salmon
                            Errore = True
                        End If
                    End If
                End If

                If GBOXPilastro.Visibility = Windows.Visibility.Visible Then
                    If txtCodDisc.txtBoxCodice.Text = "" Then
                        If GBOXPilastro.Visibility = Windows.Visibility.Visible Then

                            ucMsg.NuovoMessaggio(0, "Inserire un codice per il componente di discontinuità!")
                            txtCodDisc.txtBoxCodice.Background = Brushes.Salmon
                            Errore = True
                        Else
                        End If

                    Else
                        ' Reuses the same ByRef locals for the discontinuity component; only
                        ' trasmittanza and, for PIN, the thickness are copied back into fields.
                        If CaricaComponente2(txtCodDisc.txtBoxCodice.Text, cbotipopt.Text, lambda, trasmittanza, spessore, "") Then
                            txttrasmPilastro.Text = Math.Round(trasmittanza, 3)
                            If Left(cbotipopt.Text, 3) = "PIN" Then
                                txtSPil.Text = Math.Round(spessore, 5)
                            End If
                        Else
                            ucMsg.NuovoMessaggio(0, "Il componente " & txtCodDisc.txtBoxCodice.Text & " non è correttamente definito!")
                            txtCodDisc.txtBoxCodice.Background = Brushes.Salmon
                            Errore = True
                        End If
                    End If

                    ' The thickness check reads txtSPil and applies only to the SPIL layout
                    ' (PilVisible): the value must be above 0 and at most campomax.
                    spessore = LoadNum(txtSPil.Text)
                    If PilVisible = True AndAlso (spessore <= 0 Or spessore > campomax) Then
                        ucMsg.NuovoMessaggio(0, "Inserire un valore valido per lo spessore del componente di discontinuità!")
                        txtSPil.Background = Brushes.Salmon
                        Errore = True
                    End If
                End If

            Case Else
                ' For the manual origin, only an upper bound is checked, and only while txtUl is
                ' editable; negative values pass.
                val = LoadNum(txtUl.Text)
                If txtUl.IsEnabled = True AndAlso val > campomax Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la trasmittanza termica lineica!")
                    txtUl.Background = Brushes.Salmon
                    Errore = True
                End If

        End Select
        ' True means at least one check failed.
        Return Errore

    End Function


    ''' <summary>
    ''' Accepts the code only when it names an opaque Struttura under Opachi, and then fills the
    ''' three ByRef values. On refusal it leaves them untouched and returns False.
    ''' </summary>
    Public Function CaricaComponente1(ByVal codice As String, ByRef lambda As Single, ByRef trasmittanza As Single, ByRef spessore As Single, ByVal codPT As String) As Boolean
        Dim ris As Boolean = True
        If Not ControlloComponenteOpaco(codice, codPT) Then
            ris = False
        Else
            CalcolaValoriPerParete(codice, lambda, trasmittanza, spessore, codPT)
        End If
        Return ris
    End Function

    ''' <summary>
    ''' For SER types, the code must exist under Trasparenti, and only trasmittanza is filled, with
    ''' the component's Kf; lambda and spessore keep whatever the caller passed. Every other type
    ''' goes through the opaque check and CalcolaValoriPerParete, as in CaricaComponente1.
    ''' </summary>
    Public Function CaricaComponente2(ByVal codice As String, ByVal tipopt As String, ByRef lambda As Single, ByRef trasmittanza As Single, ByRef spessore As Single, ByVal codPT As String) As Boolean
        Dim ris As Boolean = True
        If Left(tipopt, 3) = "SER" Then
            If Not ControlloComponenteTrasparente(codice, codPT) Then
                ris = False
            Else
                CalcolaValoriPerSerramento(codice, trasmittanza)
            End If
        Else
            If Not ControlloComponenteOpaco(codice, codPT) Then
                ris = False
            Else
                CalcolaValoriPerParete(codice, lambda, trasmittanza, spessore, codPT)
            End If

        End If
        Return ris
    End Function

    ''' <summary>
    ''' Finds the first Struttura with this id anywhere in xmlStrutturePRJ and sums resistance and
    ''' thickness over its layers. It returns the equivalent conductivity of the counted layers,
    ''' together with the component's stored overall thickness and transmittance from Output.
    ''' </summary>
    Public Sub CalcolaValoriPerParete(ByVal CodiceStru As String, ByRef lambda As Single, ByRef trasmittanza As Single, ByRef spessore As Single, ByVal codPT As String)
        Dim xno As Xml = xmlStrutturePRJ.SearchForAttribute(Nothing, "Struttura", "id", CodiceStru)
        Dim xnoLayer As Xml = mFunctionXml.XMLPointerToPath(xno, "Dati_Componente|Layers|Layer")
        Dim sommaSpessori As Single = 0
#Disable Warning IDE0018 ' Dichiarazione dell'inline
        Dim spessoreLayer As Single
#Enable Warning IDE0018 ' Dichiarazione dell'inline
        Dim lambdaLayer As Single = 0
#Disable Warning IDE0018 ' Dichiarazione dell'inline
        Dim lambdaEQ As Single
#Enable Warning IDE0018 ' Dichiarazione dell'inline
        lambdaEQ = 0
        Dim valore As Single

        ' Only layers with conductivity above 0.06 count. valore sums their resistances d/λ, and
        ' sommaSpessori sums their thicknesses. Example: 0.25 m at 0.5 and 0.10 m at
        ' 1.0 give valore 0.6 and sommaSpessori 0.35.
        Do Until xnoLayer Is Nothing
            lambdaLayer = LoadNum(mFunctionXml.XMLValueFromPath(xnoLayer, "ConduttivitaCalcolo"))
            spessoreLayer = LoadNum(mFunctionXml.XMLValueFromPath(xnoLayer, "Spessore"))
            ' When no calculation conductivity is stored, multiplying the conductance by the
            ' thickness gives it, since conductance is conductivity per unit thickness.
            If lambdaLayer = 0 Then
                lambdaLayer = LoadNum(mFunctionXml.XMLValueFromPath(xnoLayer, "Conduttanza")) * spessoreLayer
            End If
            If lambdaLayer > 0.06 Then 'aria immobile
                valore = valore + (spessoreLayer / lambdaLayer)
                sommaSpessori = sommaSpessori + spessoreLayer
            End If
            xnoLayer = xnoLayer.NextSibling
        Loop
        ' spessore and trasmittanza come from the component's Output, not from the layer sums, so
        ' they still include layers the conductivity filter skipped.
        spessore = LoadNum(mFunctionXml.XMLValueFromPath(xno, "Dati_Componente|Output|Spessore"))
        trasmittanza = LoadNum(mFunctionXml.XMLValueFromPath(xno, "Dati_Componente|Output|Trasmittanza_Termica"))

        If valore > 0 Then
            lambdaEQ = 1 / valore
        End If
        ' lambdaEQ times sommaSpessori is total thickness over total resistance, which is the equivalent
        ' conductivity of the counted layers: 0.35 / 0.6 = 0.583 W/(m·K) in the example above.
        ' With no counted layer valore stays 0 and lambda is 0.
        lambda = lambdaEQ * sommaSpessori
        spessoreLayer = sommaSpessori


    End Sub

    ''' <summary>
    ''' True only when the code exists under Opachi and its Tipo_Di_Componente|Descrizione is Opaco,
    ''' compared ignoring case. Each failure posts a level-0 message that includes codPT.
    ''' </summary>
    Private Function ControlloComponenteOpaco(ByVal codice As String, ByVal codPT As String) As Boolean
        ControlloComponenteOpaco = True
        Dim xno As Xml = mFunctionXml.XMLPointerToPath(xmlStrutturePRJ, "Opachi").SearchForAttribute(Nothing, "Struttura", "id", codice)
        If xno Is Nothing Then
            ControlloComponenteOpaco = False
            ucMsg.NuovoMessaggio(0, "Il componente " & codice & " definito nel ponte termico " & codPT & " non è valido!")
            Exit Function
        End If
        If Not mFunctionXml.XMLValueFromPath(xno, "Tipo_Di_Componente|Descrizione") = "Opaco" Then
            ControlloComponenteOpaco = False
            ucMsg.NuovoMessaggio(0, "Il componente " & codice & " definito nel ponte termico " & codPT & " non è un opaco!")
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Checks only that the code exists under Trasparenti; the component's type description is not
    ''' tested.
    ''' </summary>
    Private Function ControlloComponenteTrasparente(ByVal codice As String, ByVal codPT As String) As Boolean
        ControlloComponenteTrasparente = True
        Dim xno As Xml = mFunctionXml.XMLPointerToPath(xmlStrutturePRJ, "Trasparenti").SearchForAttribute(Nothing, "Struttura", "id", codice)
        If xno Is Nothing Then
            ControlloComponenteTrasparente = False
            ucMsg.NuovoMessaggio(0, "Il componente " & codice & " definito nel ponte termico " & codPT & " non è valido!")
            Exit Function
        End If

    End Function
    ''' <summary>
    ''' Reads Kf from the component's Serramento output; CaricaComponente2 uses it as the
    ''' discontinuity transmittance for SER types.
    ''' </summary>
    Public Sub CalcolaValoriPerSerramento(ByVal CodiceStru As String, ByRef trasmittanza As Single)
        Dim xno As Xml = xmlStrutturePRJ.SearchForAttribute(Nothing, "Struttura", "id", CodiceStru)
        trasmittanza = LoadNum(mFunctionXml.XMLValueFromPath(xno, "Dati_Componente|Output|Serramento|Kf"))
    End Sub

    Private Sub CaricaImmagineGenerica()
        Dim immagine As String

        ' The picture shows only for the manual origin, with a category chosen and a non-Nothing
        ' entry; garrayCategoriaPTimg is indexed the same way as the category combo. Otherwise the
        ' current picture stays.
        If Not cboCategoria.SelectedIndex = -1 AndAlso Not garrayCategoriaPTimg(cboCategoria.SelectedIndex) Is Nothing AndAlso cboOrigineDati.SelectedIndex = 1 Then
            immagine = PercorsoImmagini & "\PT\Categorie\" & garrayCategoriaPTimg(cboCategoria.SelectedIndex)
            imgPT.Source = New System.Windows.Media.Imaging.BitmapImage(New System.Uri(immagine, UriKind.Absolute))
        End If

    End Sub

    ''' <summary>
    ''' Public entry point for blanking the form without repopulating the category list.
    ''' </summary>
    Public Sub Azzera()
        AzzeraDati()
    End Sub
    ''' <summary>
    ''' Returns True only when ValidateField finds no error and CalcoloPT returns False.
    ''' CampoDiValidita's result stays False, so CalcoloPT returns False, and any form that passes
    ''' ValidateField yields True; range messages are posted but do not block the save.
    ''' </summary>
    Public Function Applica() As Boolean
        If ValidateField() Then
            Return False
        Else
            If CalcoloPT() Then
                Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Saves only when Applica succeeds, so validation and calculation always run, and refresh the
    ''' fields, before SalvaPT writes them.
    ''' </summary>
    Public Sub Salva()
        If Applica() Then
            SalvaPT()
        End If
    End Sub

End Class
