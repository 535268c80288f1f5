' Edits the storage ("Accumulo") data of a cooling ("Raffrescamento") plant section, held as a
' Chilkat Xml tree. On load, the control moves xmlElemento to the Raffrescamento node, fills the
' combos, clears the fields and then reads any existing Accumulo node into them. Each combo's
' selection handler shows or hides grid rows, and ValidateForm checks only the fields whose rows
' are visible. Salva runs the validation through Applica and, only when it passes, rebuilds the
' Accumulo node's children from the fields. With Option Compare Text, every string comparison here
' ignores case, including tag names and the description check.
Option Compare Text

Imports Chilkat
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class ucRaffAccumulo
    ''' <summary>
    ''' Node handed in by the caller. Loaded, and if needed SalvaXMLAccumulo, move it down to the
    ''' Raffrescamento node, under which Accumulo is read and written.
    ''' </summary>
    Public xmlElemento As Xml = New Xml
    ''' <summary>
    ''' Accumulo node being edited; Nothing until it is found on load or created on save.
    ''' </summary>
    Dim xmlAccumulo As Xml
    ''' <summary>
    ''' Description as read from the XML, so that the uniqueness check only runs when the user
    ''' changes it.
    ''' </summary>
    Dim oldDesc As String

#Region "Load & Unload"
    ''' <summary>
    ''' After this handler, a non-null xmlElemento always points at a Raffrescamento node: an
    ''' existing child is entered, a node already tagged Raffrescamento is kept, and otherwise a new
    ''' child is created. The order of the three calls matters: the combos need their items before
    ''' resettaDati and LeggiDati can set SelectedIndex, and the reset defaults stay in place
    ''' wherever the XML has no value.
    ''' </summary>
    Private Sub ucRaffAccumulo_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not xmlElemento Is Nothing Then
            If xmlElemento.HasChildWithTag("Raffrescamento") Then
                xmlElemento = xmlElemento.GetChildWithTag("Raffrescamento")
                If Not xmlElemento Is Nothing Then
                    xmlAccumulo = xmlElemento.GetChildWithTag("Accumulo")
                End If
            ElseIf xmlElemento.Tag <> "Raffrescamento" Then
                xmlElemento = xmlElemento.NewChild("Raffrescamento", "")
            End If
        End If

        popolaCombo()
        resettaDati()
        LeggiDati()
    End Sub

#End Region

    ''' <summary>
    ''' Index 0 (formula) shows rows 2–4 (dispersion, water and room temperatures) and hides row 5
    ''' (hourly losses); index 1 (manual entry) does the reverse. ValidateForm reads these row
    ''' heights to decide which fields to check. SelectedIndex -1 leaves the heights unchanged.
    ''' </summary>
    Private Sub cboOrigineDati_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDati.SelectionChanged
        Select Case cboOrigineDati.SelectedIndex
            Case 0
                grdDati.RowDefinitions(2).Height = GridLength.Auto
                grdDati.RowDefinitions(3).Height = GridLength.Auto
                grdDati.RowDefinitions(4).Height = GridLength.Auto
                grdDati.RowDefinitions(5).Height = New GridLength(0)
            Case 1
                grdDati.RowDefinitions(2).Height = New GridLength(0)
                grdDati.RowDefinitions(3).Height = New GridLength(0)
                grdDati.RowDefinitions(4).Height = New GridLength(0)
                grdDati.RowDefinitions(5).Height = GridLength.Auto
        End Select
    End Sub

    ''' <summary>
    ''' Index 0 shows the surface, thickness and conductivity rows (1–3); index 1 collapses them.
    ''' Row 4, which ValidateForm uses for the coefficient, is changed by neither selection handler.
    ''' </summary>
    Private Sub cboOrigineDatiDispersione_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDatiDispersione.SelectionChanged
        Select Case cboOrigineDatiDispersione.SelectedIndex
            Case 0
                grdDispersioni.RowDefinitions(1).Height = GridLength.Auto
                grdDispersioni.RowDefinitions(2).Height = GridLength.Auto
                grdDispersioni.RowDefinitions(3).Height = GridLength.Auto
            Case 1
                grdDispersioni.RowDefinitions(1).Height = New GridLength(0)
                grdDispersioni.RowDefinitions(2).Height = New GridLength(0)
                grdDispersioni.RowDefinitions(3).Height = New GridLength(0)
        End Select
    End Sub

    ''' <summary>
    ''' A digit is let through. A typed "." or "," is entered as separatoreDecimale at the caret.
    ''' </summary>
    Private Sub NumericText_Validate(ByVal sender As Object, ByVal e As System.Windows.Input.TextCompositionEventArgs)
        ' Only the first character of the composed text is tested. Any other character, including
        ' a minus sign, is swallowed by the final Else.
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            Dim tb As TextBox = DirectCast(sender, TextBox)
            ' Assigning SelectedText replaces any selection with the separator. The caret is then
            ' moved past the inserted text, and Handled stops the original "." or "," from being
            ' typed as well.
            tb.SelectedText = separatoreDecimale
            tb.CaretIndex = tb.SelectionStart + tb.SelectionLength
            e.Handled = True
        Else
            e.Handled = True
        End If
    End Sub

#Region "Funzioni Maschera"
    ''' <summary>
    ''' Item order is significant: index + 1 is saved as Codice, and LeggiDati maps it back as
    ''' Codice − 1. Clearing first keeps the lists from doubling if the control loads again.
    ''' </summary>
    Private Sub popolaCombo()
        With cboOrigineDati
            .Items.Clear()
            .Items.Add("UNI/TS 11300-2:2014  6.9.3 formula 31")
            .Items.Add("Inserimento manuale")
        End With

        With cboOrigineDatiDispersione
            .Items.Clear()
            .Items.Add(gArrayOrigineDatiAccumulo(0))
            .Items.Add(gArrayOrigineDatiAccumulo(1))
        End With
    End Sub

    ''' <summary>
    ''' Setting SelectedIndex here fires the selection handlers, so the rows are laid out for the
    ''' formula and no-geometry defaults. With oldDesc empty, any non-blank description counts as
    ''' changed and is checked for uniqueness.
    ''' </summary>
    Private Sub resettaDati()
        oldDesc = ""
        txtDescrizione.Text = ""
        cboOrigineDati.SelectedIndex = 0
        cboOrigineDatiDispersione.SelectedIndex = 1
        txtSuperficie.Text = ""
        txtSpessore.Text = ""
        txtConduttivita.Text = ""
        txtCoeffPerdita.Text = ""
        txtTempAcqua.Text = ""
        txtTempLocale.Text = ""
        txtQls.Text = ""
    End Sub

    ''' <summary>
    ''' Codice is turned into an index as Val(Codice) − 1: "1" gives 0 (formula), "2" gives 1
    ''' (manual), and an empty value gives Val = 0, so -1 (no selection).
    ''' </summary>
    Private Sub LeggiDati()
        If xmlAccumulo Is Nothing = False Then
            oldDesc = xmlAccumulo.GetChildContent("Descrizione")
            txtDescrizione.Text = oldDesc
            cboOrigineDati.SelectedIndex = CInt(Val(XMLValueFromPath(xmlAccumulo, "Origine_Dei_Dati|Codice")) - 1)

            Dim xmlCalcolo As Xml
            If cboOrigineDati.SelectedIndex = 1 Then
                ' In manual mode, only the hourly losses are read; the temperature and dispersion
                ' fields keep their reset values.
                txtQls.Text = LoadNum(xmlAccumulo.GetChildContent("Perdite_Orarie_Accumulo")).ToString("F2")
            Else
                ' "N02" can add group separators, whereas "F2"/"F3" do not, so the same number can
                ' appear in different formats across fields.
                txtTempAcqua.Text = LoadNum(xmlAccumulo.GetChildContent("TMedia_Accumulo")).ToString("N02")

                txtTempLocale.Text = LoadNum(xmlAccumulo.GetChildContent("T_Ambiente")).ToString("N02")

                ' SearchForTag with Nothing as the start looks through the whole Accumulo subtree,
                ' not just its direct children.
                xmlCalcolo = xmlAccumulo.SearchForTag(Nothing, "Calcolo_KBoll")
                If Not xmlCalcolo Is Nothing Then
                    cboOrigineDatiDispersione.SelectedIndex = CInt(Val(XMLValueFromPath(xmlCalcolo, "Origine_Dei_Dati|Codice")) - 1)
                    If cboOrigineDatiDispersione.SelectedIndex = 0 Then
                        txtSuperficie.Text = LoadNum(xmlCalcolo.GetChildContent("Superficie_Esterna")).ToString("F3")

                        txtSpessore.Text = LoadNum(xmlCalcolo.GetChildContent("Spessore_Isolante_Acc")).ToString("N03")

                        txtConduttivita.Text = LoadNum(xmlCalcolo.GetChildContent("Conduttivita_Isolante")).ToString("N03")

                    End If

                    ' KBoll is loaded whatever the dispersion origin, while the three geometry
                    ' values are loaded only for origin 0.
                    txtCoeffPerdita.Text = LoadNum(xmlCalcolo.GetChildContent("KBoll")).ToString("F3")
                End If

            End If
            xmlCalcolo = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns True when at least one error was found, which is the opposite of Applica. Every
    ''' check runs, so all invalid fields are highlighted at once instead of stopping at the first.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Dim ret As Boolean = False
        Dim val As Single
        ucMsg.CancellaMessaggi()

        ' Highlights from an earlier run are cleared first, so only fields that are still invalid
        ' stay salmon.
        txtDescrizione.Background = Brushes.White
        txtQls.Background = Brushes.White
        txtSuperficie.Background = Brushes.White
        txtSpessore.Background = Brushes.White
        txtConduttivita.Background = Brushes.White
        txtCoeffPerdita.Background = Brushes.White
        txtTempAcqua.Background = Brushes.White
        txtTempLocale.Background = Brushes.White

        cboOrigineDati.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboOrigineDati.BorderThickness = New Thickness(1)
        cboOrigineDatiDispersione.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboOrigineDatiDispersione.BorderThickness = New Thickness(1)

        If Trim(txtDescrizione.Text) = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire la Descrizione del sottosistema!")
            txtDescrizione.Background = Brushes.Salmon
            ret = True
        End If

        ' Because Option Compare Text is in force, a change of case alone does not count as a
        ' change and skips the uniqueness check. A False result from the checker is reported as a
        ' duplicate description.
        If oldDesc <> txtDescrizione.Text Then
            If xml_check_descrizioneAccumulo(txtDescrizione.Text) = False Then
                ucMsg.NuovoMessaggio(0, "Inserire una Descrizione univoca!")
                txtDescrizione.Background = Brushes.Salmon
                ret = True
            End If
        End If

        If cboOrigineDati.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare l' Origine dei dati!")
            cboOrigineDati.BorderBrush = Brushes.Salmon
            cboOrigineDati.BorderThickness = New Thickness(4)
            ret = True
        End If

        ' A row height of Auto on row 2 means formula mode is selected. Each group of field checks
        ' is gated on the visibility of its row in the same way.
        If grdDati.RowDefinitions(2).Height = GridLength.Auto Then
            If cboOrigineDatiDispersione.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(0, "Indicare l' Origine dei dati dispersione termica dell'apparecchio!")
                cboOrigineDatiDispersione.BorderBrush = Brushes.Salmon
                cboOrigineDatiDispersione.BorderThickness = New Thickness(4)
                ret = True
            End If
        End If

        If grdDati.RowDefinitions(5).Height = GridLength.Auto Then
            val = LoadNum(txtQls.Text)
            ' Only exactly 0 and values above the limit are rejected. For example, 0 or 10000000
            ' fails here, while 5 passes.
            If val = 0 Then
                ucMsg.NuovoMessaggio(0, "Inserire le Perdite di accumulo orarie!")
                txtQls.Background = Brushes.Salmon
                ret = True
            ElseIf val > 9999999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per le Perdite di accumulo orarie!")
                txtQls.Background = Brushes.Salmon
                ret = True
            End If
        End If

        If grdDati.RowDefinitions(2).Height = GridLength.Auto AndAlso grdDispersioni.RowDefinitions(1).Height = GridLength.Auto Then
            val = LoadNum(txtSuperficie.Text)
            If val = 0 Then
                ucMsg.NuovoMessaggio(0, "Inserire la Superficie esterna del serbatoio!")
                txtSuperficie.Background = Brushes.Salmon
                ret = True
            ElseIf val > 9999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Superficie esterna del serbatoio!")
                txtSuperficie.Background = Brushes.Salmon
                ret = True
            End If
        End If

        If grdDati.RowDefinitions(2).Height = GridLength.Auto AndAlso grdDispersioni.RowDefinitions(2).Height = GridLength.Auto Then
            val = LoadNum(txtSpessore.Text)
            If val = 0 Then
                ucMsg.NuovoMessaggio(0, "Inserire lo Spessore dello strato isolante!")
                txtSpessore.Background = Brushes.Salmon
                ret = True
            ElseIf val > 999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per lo Spessore dello strato isolante!")
                txtSpessore.Background = Brushes.Salmon
                ret = True
            End If
        End If

        If grdDati.RowDefinitions(2).Height = GridLength.Auto AndAlso grdDispersioni.RowDefinitions(3).Height = GridLength.Auto Then
            val = LoadNum(txtConduttivita.Text)
            If val = 0 Then
                ucMsg.NuovoMessaggio(0, "Inserire la Conduttività dello strato isolante!")
                txtConduttivita.Background = Brushes.Salmon
                ret = True
            ElseIf val > 999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Conduttività dello strato isolante!")
                txtConduttivita.Background = Brushes.Salmon
                ret = True
            End If
        End If

        If grdDati.RowDefinitions(2).Height = GridLength.Auto AndAlso grdDispersioni.RowDefinitions(4).Height = GridLength.Auto Then
            val = LoadNum(txtCoeffPerdita.Text)
            If val = 0 Then
                ucMsg.NuovoMessaggio(0, "Inserire il Coefficiente di perdita termica!")
                txtCoeffPerdita.Background = Brushes.Salmon
                ret = True
            ElseIf val > 9999999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Coefficiente di perdita termica!")
                txtCoeffPerdita.Background = Brushes.Salmon
                ret = True
            End If
        End If

        If grdDati.RowDefinitions(3).Height = GridLength.Auto Then
            val = LoadNum(txtTempAcqua.Text)
            ' The water temperature must lie between -10 and 100 inclusive; for the room
            ' temperature below, the range is -10 to 50.
            If val < -10 Then
                ucMsg.NuovoMessaggio(0, "Inserire la Temperatura media dell'acqua nel serbatoio!")
                txtTempAcqua.Background = Brushes.Salmon
                ret = True
            ElseIf val > 100 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Temperatura media dell'acqua nel serbatoio!")
                txtTempAcqua.Background = Brushes.Salmon
                ret = True
            End If
        End If

        If grdDati.RowDefinitions(4).Height = GridLength.Auto Then
            val = LoadNum(txtTempLocale.Text)
            If val < -10 Then
                ucMsg.NuovoMessaggio(0, "Inserire la Temperatura ambiente del locale di installazione!")
                txtTempLocale.Background = Brushes.Salmon
                ret = True
            ElseIf val > 50 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Temperatura ambiente del locale di installazione!")
                txtTempLocale.Background = Brushes.Salmon
                ret = True
            End If
        End If

        Return ret
    End Function
#End Region

#Region "Salva xml"
    ''' <summary>
    ''' With no Accumulo node yet, one is located or created under xmlElemento. An existing node is
    ''' emptied instead, so that each save rewrites every child and never leaves duplicates.
    ''' </summary>
    Private Sub SalvaXMLAccumulo()
        Dim newChild As Xml, newChildOrig As Xml

        If xmlAccumulo Is Nothing Then
            If Not xmlElemento Is Nothing Then
                ' After Loaded, xmlElemento already points at a Raffrescamento node, so this step
                ' only has an effect when saving happens before the control has loaded.
                If xmlElemento.Tag = "Impianto" Then
                    'se sono in modalità nuovo impianto
                    If xmlElemento.HasChildWithTag("Raffrescamento") = False Then
                        xmlElemento = xmlElemento.NewChild("Raffrescamento", "") ' aggiungo il tag
                    Else
                        xmlElemento = xmlElemento.GetChildWithTag("Raffrescamento")
                    End If
                End If

                If xmlElemento.HasChildWithTag("Accumulo") Then
                    xmlAccumulo = xmlElemento.GetChildWithTag("Accumulo")
                Else
                    xmlAccumulo = xmlElemento.NewChild("Accumulo", "")
                End If
            End If
        Else
            If xmlAccumulo.NumChildren > 0 Then
                xmlAccumulo.RemoveAllChildren()
            End If
        End If

        If xmlAccumulo Is Nothing = False Then
            With xmlAccumulo
                .NewChild("Descrizione", txtDescrizione.Text)

                newChildOrig = .NewChild("Origine_Dei_Dati", Nothing)
                ' Stored as index + 1, the reverse of the −1 mapping in LeggiDati; the combo text
                ' is saved next to it as a readable label.
                newChildOrig.NewChild("Codice", cboOrigineDati.SelectedIndex + 1)
                newChildOrig.NewChild("Descrizione", cboOrigineDati.Text)

                ' The branches write the same children that LeggiDati reads back: manual mode
                ' writes only the hourly losses, while formula mode writes the temperatures and a
                ' Calcolo_KBoll block with its own origin code.
                If cboOrigineDati.SelectedIndex = 1 Then
                    .NewChild("Perdite_Orarie_Accumulo", ReplaceComma(txtQls.Text))
                Else
                    .NewChild("TMedia_Accumulo", ReplaceComma(txtTempAcqua.Text))
                    .NewChild("T_Ambiente", ReplaceComma(txtTempLocale.Text))

                    newChild = .NewChild("Calcolo_KBoll", Nothing)
                    newChildOrig = newChild.NewChild("Origine_Dei_Dati", Nothing)
                    newChildOrig.NewChild("Codice", cboOrigineDatiDispersione.SelectedIndex + 1)
                    newChildOrig.NewChild("Descrizione", cboOrigineDatiDispersione.Text)
                    If cboOrigineDatiDispersione.SelectedIndex = 0 Then
                        newChild.NewChild("Superficie_Esterna", ReplaceComma(txtSuperficie.Text))
                        newChild.NewChild("Spessore_Isolante_Acc", ReplaceComma(txtSpessore.Text))
                        newChild.NewChild("Conduttivita_Isolante", ReplaceComma(txtConduttivita.Text))
                    End If
                    ' KBoll is written for both dispersion origins, matching LeggiDati, which
                    ' always reads it back.
                    newChild.NewChild("KBoll", ReplaceComma(txtCoeffPerdita.Text))
                End If
            End With
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Nothing is written unless validation passes; any errors stay shown through ucMsg.
    ''' </summary>
    Public Sub Salva()
        If Applica() Then
            SalvaXMLAccumulo()
            ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the form is valid, by inverting ValidateForm, whose True means errors. It
    ''' only validates and writes nothing.
    ''' </summary>
    Public Function Applica() As Boolean
        Dim ret As Boolean = False

        If ValidateForm() = False Then
            ret = True
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Clears the fields and the stored description but leaves the XML tree as it is, until the
    ''' next Salva.
    ''' </summary>
    Public Sub Azzera()
        resettaDati()
    End Sub
End Class
