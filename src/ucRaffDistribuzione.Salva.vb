' Writes the cooling-distribution form's current inputs into a Chilkat XML tree, and provides the
' control's save, apply and reset entry points. SalvaXMLDistribuzione finds or creates the
' Raffrescamento and Distribuzione nodes under xmlElemento. It then either makes a new
' Sottosistema tagged with a fresh guid or empties the one matching selectedGuid, and rebuilds it
' from the controls; the combo selections decide which branches are written (air or water;
' analytic, simplified or efficiency-only). Salva runs it only after Applica returns True, and
' xmlDistribuz, xmlElemento and selectedGuid carry state from one call to the next. Option Compare
' Text makes the string comparisons here, such as the tag check for "Impianto", ignore case.
Option Compare Text

Imports System.Xml
Imports System.Xml.Serialization
Imports C1.WPF.FlexGrid
Imports System.Runtime.CompilerServices

Partial Public Class ucRaffDistribuzione
    Inherits System.Windows.Controls.UserControl

#Region "Properties"


#Region "Aria"


#End Region

#Region "Acqua"


#End Region

#Region "Generali"

#End Region

#End Region

#Region "Salva"

    ''' <summary>
    ''' Rebuilds one Sottosistema node from the form. The first call (xmlDistribuz still Nothing)
    ''' finds or creates the container nodes and appends a new Sottosistema; later calls reuse the
    ''' node whose guid attribute equals selectedGuid. Every coded choice is stored as Codice =
    ''' SelectedIndex + 1 next to the combo text, so the first item is Codice 1 and an empty
    ''' selection (-1) gives Codice 0.
    ''' </summary>
    Private Sub SalvaXMLDistribuzione()

        Dim xmlSott As Chilkat.Xml
        Dim xml1 As Chilkat.Xml
        Dim xmlCan As Chilkat.Xml
        Dim xml2 As Chilkat.Xml
        ' Running total written as Lunghezza_Totale: summed channel by channel in the analytic air
        ' path, taken from the single total field in the simplified path, and left at 0 otherwise.
        Dim ldblLungTot As Single

        ' With no distribution node yet and no xmlElemento either, xmlSott stays Nothing and the
        ' method writes nothing.
        If xmlDistribuz Is Nothing Then

            If xmlElemento IsNot Nothing Then

                ' When given the plant-level element, xmlElemento itself is moved down to its
                ' Raffrescamento child (created if absent), so the code below and later calls work
                ' from that node.
                If xmlElemento.Tag = "Impianto" Then
                    If Not xmlElemento.HasChildWithTag("Raffrescamento") Then
                        xmlElemento = xmlElemento.NewChild("Raffrescamento", "")
                    Else
                        xmlElemento = xmlElemento.GetChildWithTag("Raffrescamento")
                    End If
                End If

                If xmlElemento.HasChildWithTag("Distribuzione") Then
                    xmlDistribuz = xmlElemento.GetChildWithTag("Distribuzione")
                Else
                    xmlDistribuz = xmlElemento.NewChild("Distribuzione", "")
                End If
                ' The new guid is kept in selectedGuid. Once xmlDistribuz is set, the next save
                ' takes the Else branch and finds this same Sottosistema by that guid instead of
                ' adding another one.
                selectedGuid = common.getGUID()
                xmlSott = xmlDistribuz.NewChild("Sottosistema", "")
                xmlSott.AddAttribute("guid", selectedGuid)

            End If

        Else
            ' If no Sottosistema carries selectedGuid, xmlSott is Nothing and nothing is written.
            ' Clearing the children first means the rebuild below replaces the old content rather
            ' than appending a second copy of every element.
            xmlSott = xmlDistribuz.GetChildWithAttr("Sottosistema", "guid", selectedGuid)
            If xmlSott IsNot Nothing Then
                xmlSott.RemoveAllChildren()
            End If

        End If

        If xmlSott IsNot Nothing Then

            xmlSott.NewChild("Descrizione", txtDescrizione.Text)

            ' Index 0 is the air branch and index 1 the water branch below; any other index writes
            ' only Descrizione and Tipo_Distribuzione.
            xml1 = xmlSott.NewChild("Tipo_Distribuzione", "")
            xml1.NewChild("Codice", cboTipoDistribuzione.SelectedIndex + 1)
            xml1.NewChild("Descrizione", cboTipoDistribuzione.Text)

            If cboTipoDistribuzione.SelectedIndex = 0 Then 'Aria

                xml1 = xmlSott.NewChild("Metodo_Di_Calcolo", "")
                xml1.NewChild("Codice", cboMetodo.SelectedIndex + 1)
                xml1.NewChild("Descrizione", cboMetodo.Text)

                If cboMetodo.SelectedIndex = 0 Then 'Analitico

                    xml1 = xmlSott.NewChild("Calcolo_Analitico", "")
                    xml1.NewChild("Numero_Canali", mFunctionXml.ReplaceComma(txtNumCanali.Text))
                    xml2 = xml1.NewChild("Canali", "")

                    ldblLungTot = 0

                    ' Loops from 1 to the channel count; a count of 0 writes an empty Canali node
                    ' and leaves the total at 0. Only channels 1 to 5 have fields on the form, so
                    ' a higher number gets a Canale containing only its Numero.
                    For i As Integer? = 1 To txtNumCanali.Value Step 1
                        xmlCan = xml2.NewChild("Canale", "")
                        xmlCan.NewChild("Numero", CStr(i.Value))

                        Select Case i
                            Case 1
                                xmlCan.NewChild("Lunghezza", mFunctionXml.ReplaceComma(txtLungCanale1.Text))
                                xmlCan.NewChild("Diametro_Interno", mFunctionXml.ReplaceComma(txtDIntCanale1.Text))
                                xmlCan.NewChild("Spessore", mFunctionXml.ReplaceComma(txtSpesCanale1.Text))
                                xmlCan.NewChild("Diametro_Esterno", mFunctionXml.ReplaceComma(txtDEstCanale1.Text))
                                xmlCan.NewChild("Origine_Dei_Dati", cboOrigineCanale1.Text)
                                xmlCan.NewChild("Conduttivita", mFunctionXml.ReplaceComma(txtCondutCanale1.Text))
                                xmlCan.NewChild("Trasmittanza_Termica", mFunctionXml.ReplaceComma(txtTrasmCanale1.Text))
                                ' Example: with two channels whose lengths LoadNum reads as 10 and
                                ' 2.5, ldblLungTot is 12.5 after the loop.
                                ldblLungTot += LoadNum(txtLungCanale1.Text)

                            Case 2
                                xmlCan.NewChild("Lunghezza", mFunctionXml.ReplaceComma(txtLungCanale2.Text))
                                xmlCan.NewChild("Diametro_Interno", mFunctionXml.ReplaceComma(txtDIntCanale2.Text))
                                xmlCan.NewChild("Spessore", mFunctionXml.ReplaceComma(txtSpesCanale2.Text))
                                xmlCan.NewChild("Diametro_Esterno", mFunctionXml.ReplaceComma(txtDEstCanale2.Text))
                                xmlCan.NewChild("Origine_Dei_Dati", cboOrigineCanale2.Text)
                                xmlCan.NewChild("Conduttivita", mFunctionXml.ReplaceComma(txtCondutCanale2.Text))
                                xmlCan.NewChild("Trasmittanza_Termica", mFunctionXml.ReplaceComma(txtTrasmCanale2.Text))
                                ldblLungTot += LoadNum(txtLungCanale2.Text)

                            Case 3
                                xmlCan.NewChild("Lunghezza", mFunctionXml.ReplaceComma(txtLungCanale3.Text))
                                xmlCan.NewChild("Diametro_Interno", mFunctionXml.ReplaceComma(txtDIntCanale3.Text))
                                xmlCan.NewChild("Spessore", mFunctionXml.ReplaceComma(txtSpesCanale3.Text))
                                xmlCan.NewChild("Diametro_Esterno", mFunctionXml.ReplaceComma(txtDEstCanale3.Text))
                                xmlCan.NewChild("Origine_Dei_Dati", cboOrigineCanale3.Text)
                                xmlCan.NewChild("Conduttivita", mFunctionXml.ReplaceComma(txtCondutCanale3.Text))
                                xmlCan.NewChild("Trasmittanza_Termica", mFunctionXml.ReplaceComma(txtTrasmCanale3.Text))
                                ldblLungTot += LoadNum(txtLungCanale3.Text)

                            Case 4
                                xmlCan.NewChild("Lunghezza", mFunctionXml.ReplaceComma(txtLungCanale4.Text))
                                xmlCan.NewChild("Diametro_Interno", mFunctionXml.ReplaceComma(txtDIntCanale4.Text))
                                xmlCan.NewChild("Spessore", mFunctionXml.ReplaceComma(txtSpesCanale4.Text))
                                xmlCan.NewChild("Diametro_Esterno", mFunctionXml.ReplaceComma(txtDEstCanale4.Text))
                                xmlCan.NewChild("Origine_Dei_Dati", cboOrigineCanale4.Text)
                                xmlCan.NewChild("Conduttivita", mFunctionXml.ReplaceComma(txtCondutCanale4.Text))
                                xmlCan.NewChild("Trasmittanza_Termica", mFunctionXml.ReplaceComma(txtTrasmCanale4.Text))
                                ldblLungTot += LoadNum(txtLungCanale4.Text)

                            Case 5
                                xmlCan.NewChild("Lunghezza", mFunctionXml.ReplaceComma(txtLungCanale5.Text))
                                xmlCan.NewChild("Diametro_Interno", mFunctionXml.ReplaceComma(txtDIntCanale5.Text))
                                xmlCan.NewChild("Spessore", mFunctionXml.ReplaceComma(txtSpesCanale5.Text))
                                xmlCan.NewChild("Diametro_Esterno", mFunctionXml.ReplaceComma(txtDEstCanale5.Text))
                                xmlCan.NewChild("Origine_Dei_Dati", cboOrigineCanale5.Text)
                                xmlCan.NewChild("Conduttivita", mFunctionXml.ReplaceComma(txtCondutCanale5.Text))
                                xmlCan.NewChild("Trasmittanza_Termica", mFunctionXml.ReplaceComma(txtTrasmCanale5.Text))
                                ldblLungTot += LoadNum(txtLungCanale5.Text)
                        End Select

                    Next i

                    xmlCan = xml1.NewChild("Ubicazione", "")
                    xml2 = xmlCan.NewChild("Ambiente", "")
                    xml2.NewChild("Codice", cboAmbiente.SelectedIndex + 1)
                    xml2.NewChild("Descrizione", cboAmbiente.Text)
                    ' Ambiente indices 0 and 1 get the twelve monthly temperatures, keyed by
                    ' MeseDesc(1) to MeseDesc(12). Index 1 also gets btrx and index 3 the solar
                    ' absorption coefficient, while index 2 gets none of these.
                    If cboAmbiente.SelectedIndex = 0 Or cboAmbiente.SelectedIndex = 1 Then
                        xml2 = xmlCan.NewChild("Temp_Ambiente", "")
                        xml2.NewChild(MeseDesc(1), mFunctionXml.ReplaceComma(txtTempGen.Text))
                        xml2.NewChild(MeseDesc(2), mFunctionXml.ReplaceComma(txtTempFeb.Text))
                        xml2.NewChild(MeseDesc(3), mFunctionXml.ReplaceComma(txtTempMar.Text))
                        xml2.NewChild(MeseDesc(4), mFunctionXml.ReplaceComma(txtTempApr.Text))
                        xml2.NewChild(MeseDesc(5), mFunctionXml.ReplaceComma(txtTempMag.Text))
                        xml2.NewChild(MeseDesc(6), mFunctionXml.ReplaceComma(txtTempGiu.Text))
                        xml2.NewChild(MeseDesc(7), mFunctionXml.ReplaceComma(txtTempLug.Text))
                        xml2.NewChild(MeseDesc(8), mFunctionXml.ReplaceComma(txtTempAgo.Text))
                        xml2.NewChild(MeseDesc(9), mFunctionXml.ReplaceComma(txtTempSet.Text))
                        xml2.NewChild(MeseDesc(10), mFunctionXml.ReplaceComma(txtTempOtt.Text))
                        xml2.NewChild(MeseDesc(11), mFunctionXml.ReplaceComma(txtTempNov.Text))
                        xml2.NewChild(MeseDesc(12), mFunctionXml.ReplaceComma(txtTempDic.Text))
                    End If

                    If cboAmbiente.SelectedIndex = 1 Then
                        xmlCan.NewChild("btrx", mFunctionXml.ReplaceComma(txtBtrx.Text))
                    End If

                    If cboAmbiente.SelectedIndex = 3 Then
                        xmlCan.NewChild("Coefficiente_Assorbimento_Solare", mFunctionXml.ReplaceComma(txtAssorbimento.Text))
                    End If


                    ' Written inside Calcolo_Analitico, after the Ubicazione block.
                    xml1.NewChild("Temperatura_Mandata_Progetto", mFunctionXml.ReplaceComma(txtTempMandata.Text))

                ElseIf cboMetodo.SelectedIndex = 1 Then 'Semplificato

                    ' Writes the same Ubicazione block as the analytic branch, followed by the
                    ' inputs of the simplified method.
                    xml1 = xmlSott.NewChild("Calcolo_Semplificato", "")

                    xmlCan = xml1.NewChild("Ubicazione", "")
                    xml2 = xmlCan.NewChild("Ambiente", "")
                    xml2.NewChild("Codice", cboAmbiente.SelectedIndex + 1)
                    xml2.NewChild("Descrizione", cboAmbiente.Text)
                    If cboAmbiente.SelectedIndex = 0 Or cboAmbiente.SelectedIndex = 1 Then
                        xml2 = xmlCan.NewChild("Temp_Ambiente", "")
                        xml2.NewChild(MeseDesc(1), mFunctionXml.ReplaceComma(txtTempGen.Text))
                        xml2.NewChild(MeseDesc(2), mFunctionXml.ReplaceComma(txtTempFeb.Text))
                        xml2.NewChild(MeseDesc(3), mFunctionXml.ReplaceComma(txtTempMar.Text))
                        xml2.NewChild(MeseDesc(4), mFunctionXml.ReplaceComma(txtTempApr.Text))
                        xml2.NewChild(MeseDesc(5), mFunctionXml.ReplaceComma(txtTempMag.Text))
                        xml2.NewChild(MeseDesc(6), mFunctionXml.ReplaceComma(txtTempGiu.Text))
                        xml2.NewChild(MeseDesc(7), mFunctionXml.ReplaceComma(txtTempLug.Text))
                        xml2.NewChild(MeseDesc(8), mFunctionXml.ReplaceComma(txtTempAgo.Text))
                        xml2.NewChild(MeseDesc(9), mFunctionXml.ReplaceComma(txtTempSet.Text))
                        xml2.NewChild(MeseDesc(10), mFunctionXml.ReplaceComma(txtTempOtt.Text))
                        xml2.NewChild(MeseDesc(11), mFunctionXml.ReplaceComma(txtTempNov.Text))
                        xml2.NewChild(MeseDesc(12), mFunctionXml.ReplaceComma(txtTempDic.Text))
                    End If

                    If cboAmbiente.SelectedIndex = 1 Then
                        xmlCan.NewChild("btrx", mFunctionXml.ReplaceComma(txtBtrx.Text))
                    End If

                    If cboAmbiente.SelectedIndex = 3 Then
                        xmlCan.NewChild("Coefficiente_Assorbimento_Solare", mFunctionXml.ReplaceComma(txtAssorbimento.Text))
                    End If

                    xmlCan = xml1.NewChild("Calcolo_Per", "")
                    xmlCan.NewChild("Codice", cboCalcoloPer.SelectedIndex + 1)
                    xmlCan.NewChild("Descrizione", cboCalcoloPer.Text)

                    ' Calcolo_Per index 0 stores the equivalent diameter and index 1 the linear
                    ' transmittance; any other index stores neither.
                    Select Case cboCalcoloPer.SelectedIndex
                        Case 0
                            xml1.NewChild("Diametro_Equivalente", mFunctionXml.ReplaceComma(txtDiametroEq.Text))
                        Case 1
                            xml1.NewChild("Trasmittanza_Lineare", mFunctionXml.ReplaceComma(txtTrasmittanzaLineare.Text))

                    End Select

                    ' The test is <= 1, so an empty selection (-1) also writes the room height, in
                    ' addition to indices 0 and 1.
                    If cboAmbiente.SelectedIndex <= 1 Then
                        xml1.NewChild("Altezza_Locale", mFunctionXml.ReplaceComma(cboAltezza.Text))
                    End If

                    xml1.NewChild("Lunghezza_Canali", mFunctionXml.ReplaceComma(txtLunghezzaTotale.Text))

                    ' Here the total comes straight from the total-length field, so no per-channel
                    ' sum is involved.
                    ldblLungTot = LoadNum(txtLunghezzaTotale.Text)

                ElseIf cboMetodo.SelectedIndex = 2 Then  'Solo Rendimento
                    xmlSott.NewChild("Rendimento", mFunctionXml.ReplaceComma(txtRendimentoDistribuzione.Text))
                End If
                ' The efficiency-only method (index 2) skips this element. Any other index,
                ' including no selection, writes the current ldblLungTot, which is 0 if no branch
                ' set it; CStr formats it with the current culture before ReplaceComma.
                If cboMetodo.SelectedIndex <> 2 Then
                    xmlSott.NewChild("Lunghezza_Totale", mFunctionXml.ReplaceComma(CStr(ldblLungTot)))
                End If

                ' Fan power and operating mode are written for every air method. CaricaAria is
                ' called only after the whole air subtree is complete.
                xml1 = xmlSott.NewChild("Fabbisogni_Elettrici", "")
                xml1.NewChild("Potenza", mFunctionXml.ReplaceComma(txtWvn.Text))
                xmlCan = xml1.NewChild("Funzionamento_Ventilatore", "")
                xmlCan.NewChild("Codice", cboFunzionamentoVent.SelectedIndex + 1)
                xmlCan.NewChild("Descrizione", cboFunzionamentoVent.Text)

                CaricaAria()

            End If

            ' Water branch. It uses the same Codice convention and the same three methods as air,
            ' but the analytic inputs are written by ucAppA into the Calcolo_Analitico node passed
            ' to it.
            If cboTipoDistribuzione.SelectedIndex = 1 Then  'Sola Acqua

                xml1 = xmlSott.NewChild("Metodo_Di_Calcolo", "")
                xml1.NewChild("Codice", cboMetodo.SelectedIndex + 1)
                xml1.NewChild("Descrizione", cboMetodo.Text)

                If cboMetodo.SelectedIndex = 0 Then  'Analitico

                    xml1 = xmlSott.NewChild("Calcolo_Analitico", "")
                    ucAppA.SalvaXML(xml1)

                ElseIf cboMetodo.SelectedIndex = 1 Then  'Semplificato

                    xml1 = xmlSott.NewChild("Calcolo_Semplificato", "")
                    xmlCan = xml1.NewChild("Numero_Piani", "")
                    xmlCan.NewChild("Codice", cboNumPiani.SelectedIndex + 1)
                    xmlCan.NewChild("Descrizione", cboNumPiani.Text)

                    xmlCan = xml1.NewChild("Tipo_Rete", "")
                    xmlCan.NewChild("Codice", cboTipoRete.SelectedIndex + 1)
                    xmlCan.NewChild("Descrizione", cboTipoRete.Text)

                    ' The simplified water method stores its efficiency inside
                    ' Calcolo_Semplificato, whereas the efficiency-only method stores it directly
                    ' under Sottosistema.
                    xml1.NewChild("Rendimento", mFunctionXml.ReplaceComma(txtRendimentoProspetto.Text))

                ElseIf cboMetodo.SelectedIndex = 2 Then  'Solo Rendimento

                    xmlSott.NewChild("Rendimento", mFunctionXml.ReplaceComma(txtRendimentoDistribuzione.Text))

                End If

                xml1 = xmlSott.NewChild("Fabbisogni_Elettrici", Nothing)
                ' The pump check box is stored as the literal text True or False.
                xml1.NewChild("Ausiliari_Presenti", IIf(chkPompe.IsChecked, "True", "False"))
                xml1.NewChild("Potenza", mFunctionXml.ReplaceComma(txtWpo.Text))
                xmlCan = xml1.NewChild("Tipo_Funzionamento", Nothing)
                xmlCan.NewChild("Codice", cboVelocitaPompa.SelectedIndex + 1)
                xmlCan.NewChild("Descrizione", cboVelocitaPompa.Text)

                ' Called only after the whole water subtree, including the electrical needs, has
                ' been written.
                CaricaAcqua()

            End If

        End If

        ' Drops only the local references; the written nodes stay attached under xmlDistribuz.
        xml2 = Nothing
        xmlCan = Nothing
        xml1 = Nothing
        xmlSott = Nothing

    End Sub

    ''' <summary>
    ''' Writes the XML and posts the message only when Applica returns True; otherwise nothing is
    ''' written.
    ''' </summary>
    Public Sub Salva()

        If Applica() = True Then

            SalvaXMLDistribuzione()
            ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")

        End If

    End Sub

    ''' <summary>
    ''' lbCancel starts False and becomes True only when ValidateForm returns False. That flag is
    ''' the return value, and Salva saves only when it is True.
    ''' </summary>
    Public Function Applica() As Boolean

        Dim lbCancel As Boolean = False

        If ValidateForm() = False Then

            lbCancel = True

        End If

        Return lbCancel

    End Function

    ''' <summary>
    ''' Public reset entry point; it only forwards to resettaDati.
    ''' </summary>
    Public Sub Azzera()
        resettaDati()
    End Sub

#End Region

End Class
