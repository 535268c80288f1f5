' Option Compare Text makes every string comparison in this part of ucAppendiceA case-insensitive,
' including the checks against "Inserimento manuale" and against empty combo values. The code
' validates one insulation layer at a time, writes the control's appendix data into a Chilkat XML
' tree, and decides whether the pipe transmittance is computed or shown as "CALC". The form's text
' boxes, combo boxes and the appA object are the shared state. SalvaXML reads its layer list from
' appA.calcTrasm.strato, so that list must be filled before saving. SalvaXML also writes "0" back
' into some empty boxes as it saves.
Option Compare Text

Imports System.Windows
Imports System.Windows.Media

Partial Public Class ucAppendiceA
    Inherits System.Windows.Controls.UserControl

#Region "Controllo"
    ''' <summary>
    ''' Validates the layer whose zero-based index is riga (0 to 4) and returns True when at least
    ''' one of its fields is wrong. There is no As clause, so the Boolean comes back as Object. Any
    ''' other riga skips every Case and returns False without touching the UI. Each check runs even
    ''' after an earlier one fails, so one call can queue several messages through
    ''' ucMsg.NuovoMessaggio and highlight several fields together.
    ''' </summary>
    Private Function ControllaStratiTrasmittanza(ByVal riga As Integer)

        Dim errore As Boolean = False

        ' Each Case uses its own layer's three controls: thickness box, conductivity box and
        ' origin combo.
        Select Case riga

            Case 0
                ' Colours are reset first, so a field corrected since the last check goes back to
                ' white. Only the fields that still fail are painted Salmon again below.
                txtSpesStrato1.Background = Brushes.White
                txtCondutStrato1.Background = Brushes.White
                ' Restores the combo's grey border. ClearValue drops the local BorderThickness so
                ' the default applies again, undoing the thickness of 4 set on a failure.
                cboOrigineStrato1.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
                cboOrigineStrato1.ClearValue(Control.BorderThicknessProperty)
                ' The accepted thickness range is 1 to 999999. For example, 0 gives the "Inserire
                ' lo Spessore" message, 0.5 or -3 fall into the "< 1" branch, and 1000000 falls
                ' into the "> 999999" branch. All three branches use the same highlight.
                Dim value As Single = LoadNum(txtSpesStrato1.Text)
                If value = 0 Then
                    ucMsg.NuovoMessaggio(0, "Inserire lo Spessore strato 1!")
                    txtSpesStrato1.Background = Brushes.Salmon
                    errore = True
                ElseIf value < 1 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per lo Spessore strato 1!")
                    txtSpesStrato1.Background = Brushes.Salmon
                    errore = True
                ElseIf value > 999999 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per lo Spessore strato 1!")
                    txtSpesStrato1.Background = Brushes.Salmon
                    errore = True
                End If
                ' An empty selected value counts as no origin chosen. The combo gets a Salmon
                ' border with thickness 4 rather than a background colour.
                If cboOrigineStrato1.SelectedValue = "" Then
                    ucMsg.NuovoMessaggio(0, "Indicare Origine strato 1!")
                    cboOrigineStrato1.BorderBrush = Brushes.Salmon
                    cboOrigineStrato1.BorderThickness = New Thickness(4)
                    errore = True
                End If
                ' Conductivity must be above 0 and at most 999. For example, 0.035 passes, 0 or a
                ' negative value gives the "Inserire la Conduttività" message, and 1200 gives the
                ' "valore valido" message.
                value = LoadNum(txtCondutStrato1.Text)
                If value <= 0 Then
                    ucMsg.NuovoMessaggio(0, "Inserire la Conduttività strato 1!")
                    txtCondutStrato1.Background = Brushes.Salmon
                    errore = True
                ElseIf value > 999 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Conduttività strato 1!")
                    txtCondutStrato1.Background = Brushes.Salmon
                    errore = True
                End If

            ' Cases 1 to 4 repeat the Case 0 checks and limits for layers 2 to 5. Only the
            ' controls and the layer number in the messages change.
            Case 1
                txtSpesStrato2.Background = Brushes.White
                txtCondutStrato2.Background = Brushes.White
                cboOrigineStrato2.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
                cboOrigineStrato2.ClearValue(Control.BorderThicknessProperty)
                Dim value As Single = LoadNum(txtSpesStrato2.Text)
                If value = 0 Then
                    ucMsg.NuovoMessaggio(0, "Inserire lo Spessore strato 2!")
                    txtSpesStrato2.Background = Brushes.Salmon
                    errore = True
                ElseIf value < 1 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per lo Spessore strato 2!")
                    txtSpesStrato2.Background = Brushes.Salmon
                    errore = True
                ElseIf value > 999999 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per lo Spessore strato 2!")
                    txtSpesStrato2.Background = Brushes.Salmon
                    errore = True
                End If
                If cboOrigineStrato2.SelectedValue = "" Then
                    ucMsg.NuovoMessaggio(0, "Indicare Origine strato 2!")
                    cboOrigineStrato2.BorderBrush = Brushes.Salmon
                    cboOrigineStrato2.BorderThickness = New Thickness(4)
                    errore = True
                End If
                value = LoadNum(txtCondutStrato2.Text)
                If value <= 0 Then
                    ucMsg.NuovoMessaggio(0, "Inserire la Conduttività strato 2!")
                    txtCondutStrato2.Background = Brushes.Salmon
                    errore = True
                ElseIf value > 999 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Conduttività strato 2!")
                    txtCondutStrato2.Background = Brushes.Salmon
                    errore = True
                End If

            Case 2
                txtSpesStrato3.Background = Brushes.White
                txtCondutStrato3.Background = Brushes.White
                cboOrigineStrato3.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
                cboOrigineStrato3.ClearValue(Control.BorderThicknessProperty)
                Dim value As Single = LoadNum(txtSpesStrato3.Text)
                If value = 0 Then
                    ucMsg.NuovoMessaggio(0, "Inserire lo Spessore strato 3!")
                    txtSpesStrato3.Background = Brushes.Salmon
                    errore = True
                ElseIf value < 1 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per lo Spessore strato 3!")
                    txtSpesStrato3.Background = Brushes.Salmon
                    errore = True
                ElseIf value > 999999 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per lo Spessore strato 3!")
                    txtSpesStrato3.Background = Brushes.Salmon
                    errore = True
                End If
                If cboOrigineStrato3.SelectedValue = "" Then
                    ucMsg.NuovoMessaggio(0, "Indicare Origine strato 3!")
                    cboOrigineStrato3.BorderBrush = Brushes.Salmon
                    cboOrigineStrato3.BorderThickness = New Thickness(4)
                    errore = True
                End If
                value = LoadNum(txtCondutStrato3.Text)
                If value <= 0 Then
                    ucMsg.NuovoMessaggio(0, "Inserire la Conduttività strato 3!")
                    txtCondutStrato3.Background = Brushes.Salmon
                    errore = True
                ElseIf value > 999 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Conduttività strato 3!")
                    txtCondutStrato3.Background = Brushes.Salmon
                    errore = True
                End If

            Case 3
                txtSpesStrato4.Background = Brushes.White
                txtCondutStrato4.Background = Brushes.White
                cboOrigineStrato4.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
                cboOrigineStrato4.ClearValue(Control.BorderThicknessProperty)
                Dim value As Single = LoadNum(txtSpesStrato4.Text)
                If value = 0 Then
                    ucMsg.NuovoMessaggio(0, "Inserire lo Spessore strato 4!")
                    txtSpesStrato4.Background = Brushes.Salmon
                    errore = True
                ElseIf value < 1 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per lo Spessore strato 4!")
                    txtSpesStrato4.Background = Brushes.Salmon
                    errore = True
                ElseIf value > 999999 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per lo Spessore strato 4!")
                    txtSpesStrato4.Background = Brushes.Salmon
                    errore = True
                End If
                If cboOrigineStrato4.SelectedValue = "" Then
                    ucMsg.NuovoMessaggio(0, "Indicare Origine strato 4!")
                    cboOrigineStrato4.BorderBrush = Brushes.Salmon
                    cboOrigineStrato4.BorderThickness = New Thickness(4)
                    errore = True
                End If
                value = LoadNum(txtCondutStrato4.Text)
                If value <= 0 Then
                    ucMsg.NuovoMessaggio(0, "Inserire la Conduttività strato 4!")
                    txtCondutStrato4.Background = Brushes.Salmon
                    errore = True
                ElseIf value > 999 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Conduttività strato 4!")
                    txtCondutStrato4.Background = Brushes.Salmon
                    errore = True
                End If

            Case 4
                txtSpesStrato5.Background = Brushes.White
                txtCondutStrato5.Background = Brushes.White
                cboOrigineStrato5.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
                cboOrigineStrato5.ClearValue(Control.BorderThicknessProperty)
                Dim value As Single = LoadNum(txtSpesStrato5.Text)
                If value = 0 Then
                    ucMsg.NuovoMessaggio(0, "Inserire lo Spessore strato 5!")
                    txtSpesStrato5.Background = Brushes.Salmon
                    errore = True
                ElseIf value < 1 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per lo Spessore strato 5!")
                    txtSpesStrato5.Background = Brushes.Salmon
                    errore = True
                ElseIf value > 999999 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per lo Spessore strato 5!")
                    txtSpesStrato5.Background = Brushes.Salmon
                    errore = True
                End If
                If cboOrigineStrato5.SelectedValue = "" Then
                    ucMsg.NuovoMessaggio(0, "Indicare Origine strato 5!")
                    cboOrigineStrato5.BorderBrush = Brushes.Salmon
                    cboOrigineStrato5.BorderThickness = New Thickness(4)
                    errore = True
                End If
                value = LoadNum(txtCondutStrato5.Text)
                If value <= 0 Then
                    ucMsg.NuovoMessaggio(0, "Inserire la Conduttività strato 5!")
                    txtCondutStrato5.Background = Brushes.Salmon
                    errore = True
                ElseIf value > 999 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Conduttività strato 5!")
                    txtCondutStrato5.Background = Brushes.Salmon
                    errore = True
                End If

        End Select

        ' True means at least one field of this layer failed. False means all passed, or riga was
        ' out of range.
        Return errore

    End Function
#End Region

#Region "Salvataggio"

    ''' <summary>
    ''' Adds an "Appendice_A" element under xnode2D with the transmittance inputs, singularities,
    ''' element lengths, pipe position, correction data and the heating mean-temperature block. When
    ''' the calculation type is not manual, it also adds a sibling "Appendice_A3" with circuit data.
    ''' It writes back into txtPompe, txtValvole and txtFlange when they are empty.
    ''' </summary>
    Public Sub SalvaXML(ByVal xnode2D As Chilkat.Xml)

        Dim newNode As Chilkat.Xml = xnode2D.NewChild("Appendice_A", "")

        Dim newNodeApp As Chilkat.Xml = newNode.NewChild("Trasmittanza_Tubazioni_Dati_Calcolo", "")

        Dim newNodeApp2 As Chilkat.Xml = newNodeApp.NewChild("Origine_Dei_Dati", "")

        ' Every "Codice" is the combo's SelectedIndex plus 1, so the first item is saved as 1 and
        ' a combo with no selection (-1) is saved as 0. "Descrizione" holds the displayed text.
        newNodeApp2.NewChild("Codice", cboOrigineDatiTrasmittanza.SelectedIndex + 1)
        newNodeApp2.NewChild("Descrizione", cboOrigineDatiTrasmittanza.Text)

        newNodeApp2 = newNodeApp.NewChild("Tipo_Tubazioni", "")

        newNodeApp2.NewChild("Codice", cboTipoTubazioni.SelectedIndex + 1)
        newNodeApp2.NewChild("Descrizione", cboTipoTubazioni.Text)

        ' Diameter, depth z and centre distance are divided by 1000 before saving. For example, a
        ' diameter typed as 25 is written as 0.025.
        newNodeApp.NewChild("Diametro_Esterno_Tubi", ReplaceComma(LoadNum(txtDiametroEst.Text) / 1000))

        newNodeApp2 = newNodeApp.NewChild("Conduttivita_Materiale_Intorno_Tubo", "")

        Dim newNodeApp3 As Chilkat.Xml = newNodeApp2.NewChild("Origine_Dei_Dati", "")
        newNodeApp3.NewChild("Codice", cboOrigineDatiLambdaG.SelectedIndex + 1)
        newNodeApp3.NewChild("Descrizione", cboOrigineDatiLambdaG.Text)

        ' LambdaG goes out as typed, through ReplaceComma only. Unlike the diameter, it is not
        ' parsed with LoadNum or scaled.
        newNodeApp2.NewChild("LambdaG", ReplaceComma(txtLambdaG.Text))

        newNodeApp2 = newNodeApp.NewChild("Profondita_Incasso_z", "")

        newNodeApp3 = newNodeApp2.NewChild("Origine_Dei_Dati", "")
        newNodeApp3.NewChild("Codice", cboOrigineDatiZ.SelectedIndex + 1)
        newNodeApp3.NewChild("Descrizione", cboOrigineDatiZ.Text)

        newNodeApp2.NewChild("Valore_Profondita_z", ReplaceComma(LoadNum(txtZ.Text) / 1000))

        newNodeApp.NewChild("Interasse_Tubazioni", ReplaceComma(LoadNum(txtInterasse.Text) / 1000))

        ' This is the box text as typed. The number of Strato elements below follows the count of
        ' appA.calcTrasm.strato instead, so the two can differ.
        newNodeApp.NewChild("Numero_Strati_Isolanti", txtNumStrati.Text)
        Dim i As Integer
        ' Layer details are written only when the transmittance origin is the first item. For any
        ' other origin, only the layer count above is saved.
        If cboOrigineDatiTrasmittanza.SelectedIndex = 0 Then

            ' Thickness, origin and lambda come from the appA.calcTrasm.strato entries rather than
            ' from the txtSpesStrato / txtCondutStrato boxes.
            For i = 0 To appA.calcTrasm.strato.Count - 1
                newNodeApp2 = newNodeApp.NewChild("Strato", "")
                newNodeApp2.NewChild("Strato_Numero", appA.calcTrasm.strato.Item(i).numStrato.ToString)
                newNodeApp2.NewChild("Spessore_Isolante", ReplaceComma(appA.calcTrasm.strato.Item(i).spessoreIso))
                newNodeApp2.NewChild("Origine_Dei_Dati", appA.calcTrasm.strato.Item(i).origineDatiLambda)
                newNodeApp2.NewChild("Lambda_Isolante", ReplaceComma(appA.calcTrasm.strato.Item(i).lambda))
            Next
        End If

        newNodeApp.NewChild("Trasmittanza_Elementi", ReplaceComma(txtTrasmittanze.Text))

        newNodeApp2 = newNodeApp.NewChild("Singolarita", "")

        ' Checkbox states are saved as the strings "True" and "False".
        newNodeApp2.NewChild("Staffe_Presenti", IIf(chkStaff.IsChecked, "True", "False"))
        newNodeApp2.NewChild("Lunghezza_Equivalente", ReplaceComma(txtLunghEqStaffe.Text))

        Dim newNodeApp4 As Chilkat.Xml = newNodeApp2.NewChild("In_Centrale_Termica", "")

        ' With VB string comparison, an empty Text equals Nothing, so an empty box is set to "0"
        ' on screen and then saved as 0. The same applies to the valve and flange boxes below.
        If txtPompe.Text = Nothing Then
            txtPompe.Text = 0
        End If
        newNodeApp4.NewChild("Pompe_Di_Circolazione", ReplaceComma(txtPompe.Text))

        If txtValvole.Text = Nothing Then
            txtValvole.Text = 0
        End If
        newNodeApp4.NewChild("Valvole_Miscelatrici", ReplaceComma(txtValvole.Text))

        If txtFlange.Text = Nothing Then
            txtFlange.Text = 0
        End If
        newNodeApp4.NewChild("Flangia", ReplaceComma(txtFlange.Text))

        newNodeApp4.NewChild("Lunghezza_Equivalente", ReplaceComma(txtLunghEq.Text))
        newNodeApp4.NewChild("Trasmittanza_Equivalente", ReplaceComma(txtTrasmEq.Text))

        ' Element lengths, pipe position, Btrx factor, recovery percentage and zone regulation
        ' hang directly under Appendice_A, not under the transmittance node.
        newNode.NewChild("Lunghezza_Elementi", ReplaceComma(txtLunghezze.Text))

        newNodeApp = newNode.NewChild("Posizione_Tubazioni", "")

        newNodeApp.NewChild("Codice", cboPosTubazioni.SelectedIndex + 1)
        newNodeApp.NewChild("Descrizione", cboPosTubazioni.Text)

        newNode.NewChild("Fattore_Di_Correzione_Btrx", ReplaceComma(txtBtrx.Text))
        newNode.NewChild("Percentuale_Di_Utilizzo_Recupero", ReplaceComma(txtPercentualeRec.Text))

        ' The value for "Regolazione_Zona" is taken from chkRecupero.
        newNode.NewChild("Regolazione_Zona", IIf(chkRecupero.IsChecked, "True", "False"))

        newNodeApp = newNode.NewChild("Dati_Temperatura_Media", "")
        ' newNodeApp2 now points at "Riscaldamento". It is not reassigned again, so the manual
        ' branch at the end can still add Temp_Media under it.
        newNodeApp2 = newNodeApp.NewChild("Riscaldamento", "")
        newNodeApp3 = newNodeApp2.NewChild("Origine_Dei_Dati", "")
        newNodeApp3.NewChild("Codice", cboTipoCalcolo.SelectedIndex + 1)
        newNodeApp3.NewChild("Descrizione", cboTipoCalcolo.Text)

        ' A calculated mean temperature adds circuit data in a new sibling Appendice_A3. Manual
        ' entry saves only the typed mean temperature under Riscaldamento.
        If cboTipoCalcolo.SelectedValue <> "Inserimento manuale" Then

            ' newNode is reused, so the Valvole_Miscelatrici element further down goes under
            ' Appendice_A3, not Appendice_A.
            newNode = xnode2D.NewChild("Appendice_A3", "")

            newNodeApp = newNode.NewChild("Tipo_Circuito", "")

            newNodeApp.NewChild("Codice", cboCircuito.SelectedIndex + 1)
            newNodeApp.NewChild("Descrizione", cboCircuito.Text)

            newNodeApp = newNode.NewChild("Dati_Circuito", "")

            ' The circuit type decides which fields are saved. A circuit with no selection (-1)
            ' matches no Case and leaves Dati_Circuito empty.
            Select Case cboCircuito.SelectedIndex

                Case 0
                    newNodeApp.NewChild("Potenza_Nominale", ReplaceComma(txtPotenzaTerminali.Text))
                    newNodeApp.NewChild("Esponente_Curva", ReplaceComma(txtEsponenteCurva.Text))
                    newNodeApp.NewChild("Temperatura_Setpoint", ReplaceComma(txtTempSetPoint.Text))
                    newNodeApp.NewChild("Salto_termico_Rif", ReplaceComma(txtSaltoTermicoRif.Text))
                    newNodeApp.NewChild("Portata_Acqua", ReplaceComma(txtPortata.Text))

                ' With regulation unchecked, the constant supply temperature is saved. With it
                ' checked, the design temperature drop is saved instead.
                Case 1
                    newNodeApp.NewChild("Regolazione", IIf(chkRegolazione.IsChecked, "True", "False"))
                    newNodeApp.NewChild("Potenza_Nominale", ReplaceComma(txtPotenzaTerminali.Text))
                    newNodeApp.NewChild("Esponente_Curva", ReplaceComma(txtEsponenteCurva.Text))
                    newNodeApp.NewChild("Temperatura_Setpoint", ReplaceComma(txtTempSetPoint.Text))
                    newNodeApp.NewChild("Salto_termico_Rif", ReplaceComma(txtSaltoTermicoRif.Text))
                    If Not chkRegolazione.IsChecked Then
                        newNodeApp.NewChild("Temperatura_Mandata", ReplaceComma(txtMandataCostante.Text))
                    Else
                        newNodeApp.NewChild("Salto_termico_Prj", ReplaceComma(txtSaltoTermicoPrj.Text))
                    End If

                ' Same as Case 1, but it also saves the water flow. When regulation is checked, it
                ' saves the theoretical mean temperature and the supply over-temperature.
                Case 2
                    newNodeApp.NewChild("Portata_Acqua", ReplaceComma(txtPortata.Text))
                    newNodeApp.NewChild("Regolazione", IIf(chkRegolazione.IsChecked, "True", "False"))
                    newNodeApp.NewChild("Potenza_Nominale", ReplaceComma(txtPotenzaTerminali.Text))
                    newNodeApp.NewChild("Esponente_Curva", ReplaceComma(txtEsponenteCurva.Text))
                    newNodeApp.NewChild("Temperatura_Setpoint", ReplaceComma(txtTempSetPoint.Text))
                    newNodeApp.NewChild("Salto_termico_Rif", ReplaceComma(txtSaltoTermicoRif.Text))
                    If Not chkRegolazione.IsChecked Then
                        newNodeApp.NewChild("Temperatura_Mandata", ReplaceComma(txtMandataCostante.Text))
                    Else
                        newNodeApp.NewChild("Temperatura_Media_Teorica", ReplaceComma(txtTMediaTeorica.Text))
                        newNodeApp.NewChild("Sovratemperatura_Mandata", ReplaceComma(txtSovratemperaturaMandata.Text))
                    End If

                ' Only flow and supply temperature are saved for this circuit type.
                Case 3
                    newNodeApp.NewChild("Portata_Acqua", ReplaceComma(txtPortata.Text))
                    newNodeApp.NewChild("Temperatura_Mandata", ReplaceComma(txtMandataCostante.Text))

            End Select
            ' The valve over-temperature is written only when the mixing-valve box is checked.
            ' Otherwise only the "False" flag appears.
            newNode.NewChild("Valvole_Miscelatrici", IIf(chkValvolaMiscelatrice.IsChecked, "True", "False"))
            If chkValvolaMiscelatrice.IsChecked Then
                newNode.NewChild("Sovratemperatura_X_Valvola", ReplaceComma(txtTempValvola.Text))
            End If
        Else
            ' Relies on newNodeApp2 still being the Riscaldamento node created above.
            newNodeApp2.NewChild("Temp_Media", ReplaceComma(TxtTAvg.Text))
        End If

        newNodeApp2 = Nothing
        newNodeApp = Nothing
        newNode = Nothing


    End Sub

#End Region

    'non funziona
    Public Function CalcoloTrasmittanza1(ByRef trasm As Single) As Boolean

        ' Manual transmittance entry ends the method with True and leaves trasm and
        ' txtTrasmittanze untouched.
        If cboOrigineDatiTrasmittanza.SelectedValue = "Inserimento manuale" Then Return True
        ' Only pipe type 0 with a position other than 8 goes through this position switch. Any
        ' other pipe type, or position 8, goes straight to the calculation.
        If cboTipoTubazioni.SelectedIndex = 0 And cboPosTubazioni.SelectedIndex <> 8 Then
            Select Case cboPosTubazioni.SelectedIndex
                Case -1
                    Return False
                ' For these positions with a calculated mean temperature, calculation type 0 marks
                ' the text "CALC", and types other than 0 and 2 return True. Type 2, and a manual
                ' calculation type, continue to the calculation below.
                Case 0, 1, 2, 3, 4, 5, 9
                    If cboTipoCalcolo.SelectedValue <> "Inserimento manuale" Then
                        Select Case cboTipoCalcolo.SelectedIndex
                            Case 0
                                txtTrasmittanze.Text = "CALC"
                                Return True
                            Case 2
                            Case Else
                                Return True
                        End Select
                    End If
                ' Positions 6 and 7 get "CALC" without calling the calculation. Position 8 never
                ' reaches this switch because of the outer condition.
                Case 6, 7, 8
                    txtTrasmittanze.Text = "CALC"
                    Return True
                Case Else
                    Return True
            End Select
        End If
        ' The last argument tells CalcolaTrasmittanzaTubazioni whether the position is index 8.
        ' trasm is passed ByRef, so the value it leaves there is what gets shown. For example,
        ' pipe type 1 at any position, or pipe type 0 at position 3 with calculation type 2, ends
        ' up here.
        If CalcolaTrasmittanzaTubazioni(appA, cboTipoTubazioni.SelectedIndex, IIf(cboPosTubazioni.SelectedIndex = 8, True, False), trasm) Then
            CalcoloTrasmittanza1 = True
            ' When the calculation succeeds, ScrivoTxtCalcolo chooses between showing "CALC" and
            ' showing trasm itself, converted from Single to text.
            If ScrivoTxtCalcolo() Then
                txtTrasmittanze.Text = "CALC"
            Else
                txtTrasmittanze.Text = trasm
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns False when the transmittance origin is manual. CalcoloTrasmittanza1 reads its result
    ''' to choose what txtTrasmittanze shows.
    ''' </summary>
    Public Function ScrivoTxtCalcolo() As Boolean

        If cboOrigineDatiTrasmittanza.SelectedValue = "Inserimento manuale" Then Return False


    End Function

End Class
