' Shows, in a read-only grid, the per-zone quotas of one building for six services, plus a totals
' row. On Loaded the control stamps the current date and time, rebuilds lstMillesimi, and only
' then binds the grid to it. Quotas come from the Quote_Millesimali node reached through the
' "Calcolo_11300|Edifici" path of xmlResP. The zones, and which services apply to each, come from
' xmlEdifici. getQuotaMillesimi resolves one zone/service pair to a number, and caricaMillesimi
' formats it, sums per-service totals and flags totals that do not come to 1000.
Option Compare Text
Imports System.Windows

Public Class ucRisultMillesimi
    ''' <summary>
    ''' Set by the caller before the control loads. It may be an Edificio element itself or a node
    ''' containing one.
    ''' </summary>
    Public xmlEdifici As New Chilkat.Xml
    ''' <summary>
    ''' Replaced with a fresh collection on every load, so any binding to it must be made after
    ''' caricaMillesimi returns.
    ''' </summary>
    Private lstMillesimi As New ObjectModel.ObservableCollection(Of cResMillesimi)

    Private Sub ucRisultMillesimi_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not IsNothing(xmlEdifici) Then
            Me.labData.Content = DateTime.Today.ToShortDateString + " " + DateTime.Now.ToLongTimeString
            caricaMillesimi()
            ' Must follow caricaMillesimi, because that method swaps lstMillesimi for a new
            ' instance. Binding earlier would leave the grid on the old, empty collection.
            grdMillesimi.ItemsSource = lstMillesimi
        End If
    End Sub

    Private Sub grdMillesimi_Loaded(sender As Object, e As RoutedEventArgs) Handles grdMillesimi.Loaded
        grdMillesimi.ColumnHeaders.Rows(0).Height = 35
    End Sub

    ''' <summary>
    ''' Cancelling every selection change keeps the grid display-only.
    ''' </summary>
    Private Sub grdMillesimi_SelectionChanging(sender As Object, e As C1.WPF.FlexGrid.CellRangeEventArgs) Handles grdMillesimi.SelectionChanging
        e.Cancel = True

    End Sub

    Private Sub caricaMillesimi()
        lstMillesimi = New ObjectModel.ObservableCollection(Of cResMillesimi)
        ' The nested checks narrow this node down to Quote_Millesimali (first child of Edifici,
        ' then its Quote_Millesimali child). If any step is missing, the list stays empty.
        Dim xMillesimi As Chilkat.Xml = XMLPointerToPath(xmlResP, "Calcolo_11300|Edifici")
        Dim xZone As Chilkat.Xml
        Dim xZona As Chilkat.Xml
        Dim xEd As Chilkat.Xml
        Dim qTotRisc, qTotRaff, qTotAcs, qTotVent, qTotIllu, qTotTras As Double
        If Not IsNothing(xMillesimi) Then
            xMillesimi = xMillesimi.FirstChild
            If Not IsNothing(xMillesimi) Then
                xMillesimi = xMillesimi.FindChild("Quote_Millesimali")
                If Not IsNothing(xMillesimi) Then
                    ' Skips an xmlEdifici with no children, such as the empty instance created by
                    ' its declaration if the caller never replaces it.
                    If Not IsNothing(xmlEdifici) AndAlso xmlEdifici.NumChildren > 0 Then
                        If xmlEdifici.Tag = "Edificio" Then
                            xEd = xmlEdifici
                        Else
                            xEd = xmlEdifici.GetChildWithTag("Edificio")
                        End If
                        If Not IsNothing(xEd) Then
                            xZone = xEd.GetChildWithTag("Zone")
                            ' Case con Zone
                            If Not IsNothing(xZone) Then
                                xZona = xZone.FirstChild
                                While Not IsNothing(xZona)
                                    ' One row per child of Zone, in document order. The id
                                    ' attribute becomes the displayed name, and guid is the key
                                    ' matched against the quota entries.
                                    Dim vMill As New cResMillesimi
                                    Dim qm As Double = 0.0
                                    vMill.Zona = xZona.GetAttrValue("id")
                                    vMill.Guid = xZona.GetAttrValue("guid")
                                    qm = getQuotaMillesimi(xZona, xMillesimi, "Riscaldamento", vMill.Guid)
                                    vMill.ForeH = "Black"
                                    ' Only positive quotas are shown and added to the totals; zero
                                    ' shows as "-". Example: qm = 125.5 gives "125.5000" (N04,
                                    ' with culture-specific separators) and adds 125.5 to
                                    ' qTotRisc.
                                    If qm > 0 Then
                                        vMill.Risc = qm.ToString("N04")
                                        qTotRisc += qm
                                    Else
                                        vMill.Risc = "-"
                                    End If
                                    qm = getQuotaMillesimi(xZona, xMillesimi, "Raffrescamento", vMill.Guid)
                                    vMill.ForeC = "Black"
                                    If qm > 0 Then
                                        vMill.Raff = qm.ToString("N04")
                                        qTotRaff += qm
                                    Else
                                        vMill.Raff = "-"
                                    End If
                                    qm = getQuotaMillesimi(xZona, xMillesimi, "Acqua_Calda_Sanitaria", vMill.Guid)
                                    vMill.ForeW = "Black"
                                    If qm > 0 Then
                                        vMill.Acs = qm.ToString("N04")
                                        qTotAcs += qm
                                    Else
                                        vMill.Acs = "-"
                                    End If
                                    qm = getQuotaMillesimi(xZona, xMillesimi, "Ventilazione", vMill.Guid)
                                    vMill.ForeV = "Black"
                                    If qm > 0 Then
                                        vMill.Vent = qm.ToString("N04")
                                        qTotVent += qm
                                    Else
                                        vMill.Vent = "-"
                                    End If
                                    qm = getQuotaMillesimi(xZona, xMillesimi, "Illuminazione", vMill.Guid)
                                    vMill.ForeL = "Black"
                                    If qm > 0 Then
                                        vMill.Illu = qm.ToString("N04")
                                        qTotIllu += qm
                                    Else
                                        vMill.Illu = "-"
                                    End If
                                    qm = getQuotaMillesimi(xZona, xMillesimi, "Trasporto", vMill.Guid)
                                    vMill.ForeT = "Black"
                                    If qm > 0 Then
                                        vMill.Tras = qm.ToString("N04")
                                        qTotTras += qm
                                    Else
                                        vMill.Tras = "-"
                                    End If
                                    lstMillesimi.Add(vMill)
                                    xZona = xZona.NextSibling
                                End While
                            End If
                            ' The totals row is added only when some service has a positive total.
                            ' A building with no counted quotas therefore shows zone rows only.
                            If qTotRisc + qTotRaff + qTotAcs + qTotVent + qTotIllu + qTotTras > 0 Then
                                Dim vMill As New cResMillesimi
                                vMill.Zona = "Totale"
                                vMill.Guid = ""
                                vMill.Bold = True
                                vMill.ForeH = "Black"
                                vMill.ForeC = "Black"
                                vMill.ForeW = "Black"
                                vMill.ForeV = "Black"
                                vMill.ForeL = "Black"
                                vMill.ForeT = "Black"
                                If qTotRisc > 0 Then
                                    vMill.Risc = qTotRisc.ToString("N04")
                                    ' A total turns red when it does not round to 1000. Example:
                                    ' 333.3333 × 3 = 999.9999 rounds to 1000 and stays black,
                                    ' while 998.6 rounds to 999 and turns red. A service with a
                                    ' zero total is skipped, and its cell stays Nothing rather
                                    ' than "-".
                                    If Math.Round(qTotRisc, 0) <> 1000 Then
                                        vMill.ForeH = "Red"
                                    End If
                                End If
                                If qTotRaff > 0 Then
                                    vMill.Raff = qTotRaff.ToString("N04")
                                    If Math.Round(qTotRaff, 0) <> 1000 Then
                                        vMill.ForeC = "Red"
                                    End If
                                End If
                                If qTotAcs > 0 Then
                                    vMill.Acs = qTotAcs.ToString("N04")
                                    If Math.Round(qTotAcs, 0) <> 1000 Then
                                        vMill.ForeW = "Red"
                                    End If
                                End If
                                If qTotVent > 0 Then
                                    vMill.Vent = qTotVent.ToString("N04")
                                    If Math.Round(qTotVent, 0) <> 1000 Then
                                        vMill.ForeV = "Red"
                                    End If
                                End If
                                If qTotIllu > 0 Then
                                    vMill.Illu = qTotIllu.ToString("N04")
                                    If Math.Round(qTotIllu, 0) <> 1000 Then
                                        vMill.ForeL = "Red"
                                    End If
                                End If
                                If qTotTras > 0 Then
                                    vMill.Tras = qTotTras.ToString("N04")
                                    If Math.Round(qTotTras, 0) <> 1000 Then
                                        vMill.ForeT = "Red"
                                    End If
                                End If
                                lstMillesimi.Add(vMill)
                            End If
                        End If
                    End If
                    xMillesimi = Nothing
                    xZone = Nothing
                    xZona = Nothing
                    xEd = Nothing
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 unless the zone's Presente value is "True" and Impianto_Autonomo is "False" for
    ''' this service (case-insensitive under Option Compare Text). The service node under xNodoQM
    ''' must also hold a Zona entry whose id equals the zone guid. If so, QM is used, and QM_Calc
    ''' only when QM yields 0. Example: QM 0 and QM_Calc 250 give 250.
    ''' </summary>
    Private Function getQuotaMillesimi(ByVal xNodoZona As Chilkat.Xml, ByVal xNodoQM As Chilkat.Xml, ByVal sTag As String, ByVal sGuid As String) As Double
        Dim xQM As Chilkat.Xml
        getQuotaMillesimi = 0
        If XMLValueFromPath(xNodoZona, "Dati_Generali|Servizi_Inclusi|" & sTag & "|Presente") = "True" Then
            If XMLValueFromPath(xNodoZona, "Dati_Generali|Servizi_Inclusi|" & sTag & "|Impianto_Autonomo") = "False" Then
                xQM = xNodoQM.FindChild(sTag)
                If Not IsNothing(xQM) Then
                    xQM = xQM.SearchForAttribute(xQM, "Zona", "id", sGuid)
                    If Not IsNothing(xQM) Then
                        getQuotaMillesimi = LoadNum(xQM.FindChild("QM").Content)
                        If getQuotaMillesimi = 0 Then getQuotaMillesimi = LoadNum(xQM.FindChild("QM_Calc").Content)
                    End If
                End If
            End If
        End If
        xQM = Nothing
    End Function

    ''' <summary>
    ''' Only shows a message box with a fixed text.
    ''' </summary>
    Sub Stampa()
        MsgBox("Stampa Millesimali")
    End Sub

    ''' <summary>
    ''' Only shows a message box with a fixed text.
    ''' </summary>
    Sub Esporta()
        MsgBox("Esporta Millesimali")
    End Sub


End Class
