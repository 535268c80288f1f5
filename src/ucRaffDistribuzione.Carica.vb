' Fills a form from the XML tree of distribution subsystems in xmlDistribuz, using the Chilkat XML
' library. CaricaAcqua scans the tree's children, keeps those whose distribution type code is 2,
' makes sure each has a guid attribute and binds summary rows to lstAcqua. caricaDati then finds
' the Sottosistema child whose guid matches selectedGuid and copies its values into the detail
' controls. The XML paths it reads depend on the distribution type and the calculation method.
' Codes are stored 1-based and combo indexes are 0-based, so each code is reduced by one before it
' becomes a SelectedIndex, and bCarica is held True while the controls are written.
Imports Chilkat

Partial Public Class ucRaffDistribuzione
    Inherits System.Windows.Controls.UserControl

#Region "Dettaglio Distribuzione"

#Region "Carica"

    ''' <summary>
    ''' Rebuilds listDistrAcqua from scratch on each call, one cDistribuzioneC per child of
    ''' xmlDistribuz whose Tipo_Distribuzione code is 2; children with any other code are passed
    ''' over. These are the same entries that caricaDati shows through its SelectedIndex = 1 branch.
    ''' </summary>
    Private Sub CaricaAcqua()
        ' The control is detached before listDistrAcqua is replaced, and it is bound again only
        ' once the new list is full, because a plain List raises no change notifications.
        lstAcqua.ItemsSource = Nothing
        listDistrAcqua = New List(Of cDistribuzioneC)

        Dim xmlTemp As Chilkat.Xml
        ' Walks the direct children in document order with FirstChild and NextSibling. The loop
        ' ends when NextSibling returns Nothing, so an empty tree leaves the list empty.
        xmlTemp = xmlDistribuz.FirstChild
        Do Until xmlTemp Is Nothing
            Dim distrAcqua As New cDistribuzioneC
            Dim tipoDt As Double = LoadNum(XMLValueFromPath(xmlTemp, "Tipo_Distribuzione|Codice"))
            If tipoDt = 2 Then
                ' A child without a guid gets a new one, which is written back into the XML node.
                ' Later loads then reuse the same value, and caricaDati's lookup by guid attribute
                ' can match this entry.
                If xmlTemp.GetAttrValue("guid") Is Nothing Then
                    distrAcqua.Guid = common.getGUID
                    xmlTemp.AddAttribute("guid", distrAcqua.Guid)
                Else
                    distrAcqua.Guid = xmlTemp.GetAttrValue("guid")
                End If
                distrAcqua.Descrizione = xmlTemp.GetChildContent("Descrizione")
                distrAcqua.Distribuzione = XMLValueFromPath(xmlTemp, "Tipo_Distribuzione|Descrizione")
                distrAcqua.Metodo = XMLValueFromPath(xmlTemp, "Metodo_Di_Calcolo|Descrizione")
                Dim tipoDist As Double = LoadNum(XMLValueFromPath(xmlTemp, "Tipo_Distribuzione|Codice"))
                If tipoDist = 2 Then
                    ' Method code 1 shows Lunghezza_Elementi from Calcolo_Analitico|Appendice_A as
                    ' a number with default formatting, e.g. "12.5". Any other method code shows
                    ' "-".
                    If LoadNum(XMLValueFromPath(xmlTemp, "Metodo_Di_Calcolo|Codice")) = 1 Then
                        distrAcqua.Lunghezza = LoadNum(XMLValueFromPath(xmlTemp, "Calcolo_Analitico|Appendice_A|Lunghezza_Elementi")).ToString
                    Else
                        distrAcqua.Lunghezza = "-"
                    End If
                End If
                listDistrAcqua.Add(distrAcqua)
            End If
            ' Advancing must happen for skipped children too, or the loop would never move past a
            ' child whose type is not 2.
            xmlTemp = xmlTemp.NextSibling
        Loop

        ' The list is bound only after the loop, so the control receives every row at once.
        lstAcqua.ItemsSource = listDistrAcqua
        xmlTemp = Nothing
    End Sub


    ''' <summary>
    ''' Does nothing when xmlDistribuz is Nothing or no Sottosistema has a guid equal to
    ''' selectedGuid. Fields for branches not taken, and channel rows beyond the stored count, keep
    ''' whatever text they held before.
    ''' </summary>
    Private Sub caricaDati()
        If xmlDistribuz Is Nothing = False Then
            ' Stays True while the controls below are set from the XML and is reset to False at
            ' the end of the populated path.
            bCarica = True
            Dim xmlDistr As Chilkat.Xml
            xmlDistr = xmlDistribuz.GetChildWithAttr("Sottosistema", "guid", selectedGuid)
            If xmlDistr Is Nothing = False Then
                txtDescrizione.Text = XMLValueFromPath(xmlDistr, "Descrizione")
                ' Codes map to indexes by subtracting one: code 1 selects index 0 and code 2
                ' selects index 1. A code of 0 would give -1, which leaves a WPF combo with no
                ' selection and skips both branches below.
                cboTipoDistribuzione.SelectedIndex = LoadNum(XMLValueFromPath(xmlDistr, "Tipo_Distribuzione|Codice")) - 1
                cboMetodo.SelectedIndex = LoadNum(XMLValueFromPath(xmlDistr, "Metodo_Di_Calcolo|Codice")) - 1
                ' Index 0 reads channel geometry and a fan requirement, while index 1 reads pump
                ' data. The method index then picks Calcolo_Analitico (0), Calcolo_Semplificato
                ' (1) or a root-level Rendimento (2).
                If cboTipoDistribuzione.SelectedIndex = 0 Then
                    If cboMetodo.SelectedIndex = 0 Then
                        ' Both Value and Text are set from the same Numero_Canali element. Value
                        ' then sizes the channel table through gestTabellaCanali before any
                        ' channel row is filled.
                        txtNumCanali.Value = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Analitico|Numero_Canali"))
                        txtNumCanali.Text = XMLValueFromPath(xmlDistr, "Calcolo_Analitico|Numero_Canali")
                        gestTabellaCanali(txtNumCanali.Value)
                        ' Channels are read by position with GetChild(n), counted from 0, under
                        ' Calcolo_Analitico|Canali. The n-th child fills the n-th row of fields.
                        Dim xmlCanali As Chilkat.Xml = XMLPointerToPath(xmlDistr, "Calcolo_Analitico|Canali")
                        Dim xmlCanale As Chilkat.Xml
                        ' The bound is one less than the count, so a count of 3 visits n = 0, 1 and 2; only
                        ' positions 0 to 4 have fields, and any other n passes through the Select
                        ' without effect.
                        For n As Integer? = 0 To txtNumCanali.Value - 1 Step 1
                            xmlCanale = xmlCanali.GetChild(n)
                            Select Case n
                                Case 0
                                    ' Lengths use two decimals and conductivity and transmittance
                                    ' use three, while diameters and thickness keep default
                                    ' formatting. N formats follow the current culture, so 1234.5
                                    ' with "N02" gives "1,234.50" under invariant culture and
                                    ' "1.234,50" under Italian.
                                    txtLungCanale1.Text = LoadNum(XMLValueFromPath(xmlCanale, "Lunghezza")).ToString("N02")
                                    txtDIntCanale1.Text = LoadNum(XMLValueFromPath(xmlCanale, "Diametro_Interno")).ToString
                                    txtSpesCanale1.Text = LoadNum(XMLValueFromPath(xmlCanale, "Spessore")).ToString
                                    txtDEstCanale1.Text = LoadNum(XMLValueFromPath(xmlCanale, "Diametro_Esterno")).ToString
                                    ' Origine_Dei_Dati is matched against the combo's
                                    ' SelectedValue as the raw string, not as a 1-based code.
                                    cboOrigineCanale1.SelectedValue = XMLValueFromPath(xmlCanale, "Origine_Dei_Dati")
                                    txtCondutCanale1.Text = LoadNum(XMLValueFromPath(xmlCanale, "Conduttivita")).ToString("N03")
                                    txtTrasmCanale1.Text = LoadNum(XMLValueFromPath(xmlCanale, "Trasmittanza_Termica")).ToString("N03")
                                Case 1
                                    txtLungCanale2.Text = LoadNum(XMLValueFromPath(xmlCanale, "Lunghezza")).ToString("N02")
                                    txtDIntCanale2.Text = LoadNum(XMLValueFromPath(xmlCanale, "Diametro_Interno")).ToString
                                    txtSpesCanale2.Text = LoadNum(XMLValueFromPath(xmlCanale, "Spessore")).ToString
                                    txtDEstCanale2.Text = LoadNum(XMLValueFromPath(xmlCanale, "Diametro_Esterno")).ToString
                                    cboOrigineCanale2.SelectedValue = XMLValueFromPath(xmlCanale, "Origine_Dei_Dati")
                                    txtCondutCanale2.Text = LoadNum(XMLValueFromPath(xmlCanale, "Conduttivita")).ToString("N03")
                                    txtTrasmCanale2.Text = LoadNum(XMLValueFromPath(xmlCanale, "Trasmittanza_Termica")).ToString("N03")
                                Case 2
                                    txtLungCanale3.Text = LoadNum(XMLValueFromPath(xmlCanale, "Lunghezza")).ToString("N02")
                                    txtDIntCanale3.Text = LoadNum(XMLValueFromPath(xmlCanale, "Diametro_Interno")).ToString
                                    txtSpesCanale3.Text = LoadNum(XMLValueFromPath(xmlCanale, "Spessore")).ToString
                                    txtDEstCanale3.Text = LoadNum(XMLValueFromPath(xmlCanale, "Diametro_Esterno")).ToString
                                    cboOrigineCanale3.SelectedValue = XMLValueFromPath(xmlCanale, "Origine_Dei_Dati")
                                    txtCondutCanale3.Text = LoadNum(XMLValueFromPath(xmlCanale, "Conduttivita")).ToString("N03")
                                    txtTrasmCanale3.Text = LoadNum(XMLValueFromPath(xmlCanale, "Trasmittanza_Termica")).ToString("N03")
                                Case 3
                                    txtLungCanale4.Text = LoadNum(XMLValueFromPath(xmlCanale, "Lunghezza")).ToString("N02")
                                    txtDIntCanale4.Text = LoadNum(XMLValueFromPath(xmlCanale, "Diametro_Interno")).ToString
                                    txtSpesCanale4.Text = LoadNum(XMLValueFromPath(xmlCanale, "Spessore")).ToString
                                    txtDEstCanale4.Text = LoadNum(XMLValueFromPath(xmlCanale, "Diametro_Esterno")).ToString
                                    cboOrigineCanale4.SelectedValue = XMLValueFromPath(xmlCanale, "Origine_Dei_Dati")
                                    txtCondutCanale4.Text = LoadNum(XMLValueFromPath(xmlCanale, "Conduttivita")).ToString("N03")
                                    txtTrasmCanale4.Text = LoadNum(XMLValueFromPath(xmlCanale, "Trasmittanza_Termica")).ToString("N03")
                                Case 4
                                    txtLungCanale5.Text = LoadNum(XMLValueFromPath(xmlCanale, "Lunghezza")).ToString("N02")
                                    txtDIntCanale5.Text = LoadNum(XMLValueFromPath(xmlCanale, "Diametro_Interno")).ToString
                                    txtSpesCanale5.Text = LoadNum(XMLValueFromPath(xmlCanale, "Spessore")).ToString
                                    txtDEstCanale5.Text = LoadNum(XMLValueFromPath(xmlCanale, "Diametro_Esterno")).ToString
                                    cboOrigineCanale5.SelectedValue = XMLValueFromPath(xmlCanale, "Origine_Dei_Dati")
                                    txtCondutCanale5.Text = LoadNum(XMLValueFromPath(xmlCanale, "Conduttivita")).ToString("N03")
                                    txtTrasmCanale5.Text = LoadNum(XMLValueFromPath(xmlCanale, "Trasmittanza_Termica")).ToString("N03")
                            End Select
                        Next
                        ' The Ambiente code decides which location fields follow. Index 0 or 1
                        ' reads twelve monthly temperatures, index 1 also reads btrx, and index 3
                        ' reads solar absorption. Index 2 reads none of these.
                        cboAmbiente.SelectedIndex = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Analitico|Ubicazione|Ambiente|Codice")) - 1
                        If cboAmbiente.SelectedIndex = 0 Or cboAmbiente.SelectedIndex = 1 Then
                            ' Each month's element name is built by appending MeseDesc(m) to the
                            ' Temp_Ambiente path, for m running from 1 (txtTempGen) to 12
                            ' (txtTempDic).
                            txtTempGen.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Analitico|Ubicazione|Temp_Ambiente|" & MeseDesc(1))).ToString("N02")
                            txtTempFeb.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Analitico|Ubicazione|Temp_Ambiente|" & MeseDesc(2))).ToString("N02")
                            txtTempMar.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Analitico|Ubicazione|Temp_Ambiente|" & MeseDesc(3))).ToString("N02")
                            txtTempApr.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Analitico|Ubicazione|Temp_Ambiente|" & MeseDesc(4))).ToString("N02")
                            txtTempMag.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Analitico|Ubicazione|Temp_Ambiente|" & MeseDesc(5))).ToString("N02")
                            txtTempGiu.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Analitico|Ubicazione|Temp_Ambiente|" & MeseDesc(6))).ToString("N02")
                            txtTempLug.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Analitico|Ubicazione|Temp_Ambiente|" & MeseDesc(7))).ToString("N02")
                            txtTempAgo.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Analitico|Ubicazione|Temp_Ambiente|" & MeseDesc(8))).ToString("N02")
                            txtTempSet.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Analitico|Ubicazione|Temp_Ambiente|" & MeseDesc(9))).ToString("N02")
                            txtTempOtt.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Analitico|Ubicazione|Temp_Ambiente|" & MeseDesc(10))).ToString("N02")
                            txtTempNov.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Analitico|Ubicazione|Temp_Ambiente|" & MeseDesc(11))).ToString("N02")
                            txtTempDic.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Analitico|Ubicazione|Temp_Ambiente|" & MeseDesc(12))).ToString("N02")
                        End If
                        If cboAmbiente.SelectedIndex = 1 Then
                            txtBtrx.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Analitico|Ubicazione|btrx")).ToString("N02")
                        End If
                        If cboAmbiente.SelectedIndex = 3 Then
                            txtAssorbimento.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Analitico|Ubicazione|Coefficiente_Assorbimento_Solare")).ToString("N02")
                        End If
                        ' Read whatever the Ambiente index is, because the supply temperature sits
                        ' directly under Calcolo_Analitico.
                        txtTempMandata.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Analitico|Temperatura_Mandata_Progetto")).ToString("N02")
                    End If
                    If cboMetodo.SelectedIndex = 1 Then
                        'Semplificato
                        cboAmbiente.SelectedIndex = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Semplificato|Ubicazione|Ambiente|Codice")) - 1

                        ' The same location rules as the analytic branch apply, but the paths are
                        ' rooted at Calcolo_Semplificato. Room height is read only inside this
                        ' index 0 or 1 case.
                        If cboAmbiente.SelectedIndex = 0 Or cboAmbiente.SelectedIndex = 1 Then
                            txtTempGen.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Semplificato|Ubicazione|Temp_Ambiente|" & MeseDesc(1))).ToString("N02")
                            txtTempFeb.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Semplificato|Ubicazione|Temp_Ambiente|" & MeseDesc(2))).ToString("N02")
                            txtTempMar.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Semplificato|Ubicazione|Temp_Ambiente|" & MeseDesc(3))).ToString("N02")
                            txtTempApr.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Semplificato|Ubicazione|Temp_Ambiente|" & MeseDesc(4))).ToString("N02")
                            txtTempMag.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Semplificato|Ubicazione|Temp_Ambiente|" & MeseDesc(5))).ToString("N02")
                            txtTempGiu.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Semplificato|Ubicazione|Temp_Ambiente|" & MeseDesc(6))).ToString("N02")
                            txtTempLug.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Semplificato|Ubicazione|Temp_Ambiente|" & MeseDesc(7))).ToString("N02")
                            txtTempAgo.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Semplificato|Ubicazione|Temp_Ambiente|" & MeseDesc(8))).ToString("N02")
                            txtTempSet.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Semplificato|Ubicazione|Temp_Ambiente|" & MeseDesc(9))).ToString("N02")
                            txtTempOtt.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Semplificato|Ubicazione|Temp_Ambiente|" & MeseDesc(10))).ToString("N02")
                            txtTempNov.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Semplificato|Ubicazione|Temp_Ambiente|" & MeseDesc(11))).ToString("N02")
                            txtTempDic.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Semplificato|Ubicazione|Temp_Ambiente|" & MeseDesc(12))).ToString("N02")
                            ' Altezza_Locale is used as the index without subtracting one, unlike
                            ' the coded values: a stored 1 selects the second item.
                            cboAltezza.SelectedIndex = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Semplificato|Altezza_Locale"))
                        End If
                        If cboAmbiente.SelectedIndex = 1 Then
                            txtBtrx.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Semplificato|Ubicazione|btrx")).ToString("N02")
                        End If
                        If cboAmbiente.SelectedIndex = 3 Then
                            txtAssorbimento.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Semplificato|Ubicazione|Coefficiente_Assorbimento_Solare")).ToString("N02")
                        End If
                        txtLunghezzaTotale.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Semplificato|Lunghezza_Canali")).ToString("N02")
                        ' Calcolo_Per decides which one value is shown. Code 1 (index 0) reads the
                        ' equivalent diameter and code 2 (index 1) reads the linear transmittance,
                        ' both with three decimals.
                        cboCalcoloPer.SelectedIndex = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Semplificato|Calcolo_Per|Codice")) - 1
                        Select Case cboCalcoloPer.SelectedIndex
                            Case 0
                                txtDiametroEq.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Semplificato|Diametro_Equivalente")).ToString("N03")
                            Case 1
                                txtTrasmittanzaLineare.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Semplificato|Trasmittanza_Lineare")).ToString("N03")
                        End Select
                    End If
                    If cboMetodo.SelectedIndex = 2 Then
                        'Forfettario
                        txtRendimentoDistribuzione.Text = LoadNum(XMLValueFromPath(xmlDistr, "Rendimento")).ToString("N02")
                    End If
                    Dim xmlFabb As Chilkat.Xml
                    ' Fabbisogni_Elettrici is read after every method in this type, so the power
                    ' and fan operating mode load for analytic, simplified and lump-sum entries
                    ' alike.
                    xmlFabb = XMLPointerToPath(xmlDistr, "Fabbisogni_Elettrici")
                    ' "N00" rounds to a whole number with group separators, so 1234.6 shows as
                    ' "1,235" under invariant culture.
                    txtWvn.Text = LoadNum(XMLValueFromPath(xmlFabb, "Potenza")).ToString("N00")
                    cboFunzionamentoVent.SelectedIndex = LoadNum(XMLValueFromPath(xmlFabb, "Funzionamento_Ventilatore|Codice")) - 1
                ElseIf cboTipoDistribuzione.SelectedIndex = 1 Then
                    ' For this distribution type, method index 0 hands the whole subsystem node to
                    ' ucAppA.leggiDati instead of reading fields here.
                    Select Case cboMetodo.SelectedIndex
                        Case 0
                            ucAppA.leggiDati(xmlDistr)
                        Case 1
                            ' Floor count and network type are stored as 1-based codes under
                            ' Calcolo_Semplificato, and they map to combo indexes by subtracting
                            ' one.
                            cboNumPiani.SelectedIndex = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Semplificato|Numero_Piani|Codice")) - 1
                            cboTipoRete.SelectedIndex = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Semplificato|Tipo_Rete|Codice")) - 1
                            txtRendimentoProspetto.Text = LoadNum(XMLValueFromPath(xmlDistr, "Calcolo_Semplificato|Rendimento")).ToString("N02")
                        Case 2
                            ' Lump-sum efficiency is read from the subsystem root and goes into
                            ' the same text box as in the other type's lump-sum case.
                            txtRendimentoDistribuzione.Text = LoadNum(XMLValueFromPath(xmlDistr, "Rendimento")).ToString("N02")
                    End Select
                    Dim xmlFabb As Chilkat.Xml
                    xmlFabb = XMLPointerToPath(xmlDistr, "Fabbisogni_Elettrici")
                    ' The pump checkbox is set only when Fabbisogni_Elettrici exists, and its flag
                    ' text is passed through LoadBool.
                    If xmlFabb Is Nothing = False Then
                        chkPompe.IsChecked = LoadBool(xmlFabb.FindChild("Ausiliari_Presenti").Content)
                    End If
                    ' Pump power is shown as a whole number, and Tipo_Funzionamento is mapped like
                    ' the other codes: code 1 selects index 0.
                    txtWpo.Text = LoadNum(XMLValueFromPath(xmlFabb, "Potenza")).ToString("N00")
                    cboVelocitaPompa.SelectedIndex = LoadNum(XMLValueFromPath(xmlFabb, "Tipo_Funzionamento|Codice")) - 1
                End If
            End If
            ' Put back once every control for the matched subsystem has been written.
            bCarica = False
        End If
    End Sub

#End Region

#End Region

End Class
