' Adds domestic hot water results for one zone of one building to one of three result grids.
' tipoRisult picks both the results subtree and the target grid: 0 uses Calcolo_11300 and
' grdReale, 1 uses Edificio_Riferimento and grdRif, and 2 uses Edificio_Riferimento_Standard and
' grdRifStandard. The method then walks Edifici, the building matched by guidEdif,
' Acqua_Calda_Sanitaria and the zone matched by guidZona, and appends a water volume row and an
' energy need row. The fields guidEdif, guidZona and tipoSel must already be set by the caller.
Imports Chilkat
Imports C1.WPF.Excel
Imports System.Windows.Media
Imports System.Windows.Threading
Imports C1.WPF

Partial Public Class ucRisultati
    Inherits System.Windows.Controls.UserControl

    Private Sub caricaDatiACSZona(ByVal tipoRisult As Integer)
        Dim xmlEdifici As Chilkat.Xml
        Dim xmlACS As Chilkat.Xml
        Dim xmlZona As Chilkat.Xml

        ' xmlRisultati is a class field, so a tipoRisult outside 0–2 leaves it holding whatever an
        ' earlier call stored.
        Select Case tipoRisult
            Case 0
                xmlRisultati = mFunctionXml.xmlResP.FindChild("Calcolo_11300")
            Case 1
                xmlRisultati = mFunctionXml.xmlResPEr.FindChild("Edificio_Riferimento")
            Case 2
                xmlRisultati = mFunctionXml.xmlResPEr.FindChild("Edificio_Riferimento_Standard")
        End Select

        xmlEdifici = mFunctionXml.XMLPointerToPath(xmlRisultati, "Edifici")

        ' Each lookup is nested, so a missing node at any level adds no rows and raises no error.
        If xmlEdifici Is Nothing = False Then
            xmlEdifici = xmlEdifici.GetChildWithAttr("Edificio", "id", guidEdif)
            If xmlEdifici Is Nothing = False Then
                ' Rows are built only when tipoSel is 1; any other value leaves the grid
                ' unchanged.
                If Me.tipoSel = 1 Then
                    xmlACS = mFunctionXml.XMLPointerToPath(xmlEdifici, "Acqua_Calda_Sanitaria")
                    If xmlACS Is Nothing = False Then
                        xmlZona = xmlACS.GetChildWithAttr("Zona", "guid", guidZona)
                        If xmlZona Is Nothing = False Then
                            Dim xmlValoreZona As New Chilkat.Xml
                            Dim newRiga As C1.WPF.FlexGrid.Row
                            Dim listValori As New List(Of String)
                            Dim indexRiga As Integer = 1

                            ' The row is added to the grid before its cells are set. Column 0
                            ' holds the row number, 1 the description, 2 the symbol with sub
                            ' markup, 3 the unit, 4 the yearly figure and 5–16 the twelve months.
                            newRiga = New C1.WPF.FlexGrid.Row
                            Select Case tipoRisult
                                Case 0
                                    Me.grdReale.Rows.Add(newRiga)
                                Case 1
                                    Me.grdRif.Rows.Add(newRiga)
                                Case 2
                                    Me.grdRifStandard.Rows.Add(newRiga)
                            End Select

                            newRiga.Background = Brushes.White

                            newRiga(0) = indexRiga.ToString()
                            newRiga(1) = "Volume dell'acqua richiesta"
                            newRiga(2) = "V<sub>W</sub>"
                            newRiga(3) = "[" & "m" & ChrW(179) & "/G" & "]"
                            newRiga(4) = ""

                            ' The default holds thirteen blanks, but only indices 0–11 are read,
                            ' so a missing Vw node leaves every cell blank.
                            listValori = New List(Of String)(New String() {"", "", "", "", "", "", "", "", "", "", "", "", ""})
                            xmlValoreZona = xmlZona.FindChild("Vw")

                            If xmlValoreZona Is Nothing = False Then
                                listValori = New List(Of String)
                                ' Vw is a single value divided by 1000 and shown with three
                                ' decimals, for example content 2500 becomes "2.500".
                                Dim value As Double = LoadNum(xmlValoreZona.Content) / 1000
                                newRiga(4) = value.ToString("N03")

                                ' Volume has no monthly breakdown, so the month columns are filled
                                ' with blanks.
                                For IndexMesi As Integer = 0 To 11
                                    listValori.Add("")
                                Next
                            End If

                            For IndexMesi As Integer = 0 To 11
                                newRiga(IndexMesi + 5) = listValori(IndexMesi)
                            Next

                            indexRiga += 1

                            newRiga = New C1.WPF.FlexGrid.Row
                            Select Case tipoRisult
                                Case 0
                                    Me.grdReale.Rows.Add(newRiga)
                                Case 1
                                    Me.grdRif.Rows.Add(newRiga)
                                Case 2
                                    Me.grdRifStandard.Rows.Add(newRiga)
                            End Select

                            newRiga.Background = Brushes.White

                            newRiga(0) = indexRiga.ToString()
                            newRiga(1) = "Fabbisogno di energia termica per la produzione di acqua calda sanitaria"
                            newRiga(2) = "Q<sub>W</sub>"
                            newRiga(3) = "[Wh]"
                            newRiga(4) = ""

                            listValori = New List(Of String)(New String() {"", "", "", "", "", "", "", "", "", "", "", "", ""})
                            ' The monthly values are read by position from the first twelve
                            ' attributes of Qhw, not by attribute name.
                            xmlValoreZona = xmlZona.FindChild("Qhw")

                            If xmlValoreZona Is Nothing = False Then
                                Dim totale As Double = 0
                                listValori = New List(Of String)

                                ' The total adds the unrounded values and is rounded only when it
                                ' is formatted. For example, 100.4 and 200.4 display as "100" and
                                ' "200", but their sum 300.8 displays as "301".
                                For IndexMesi As Integer = 0 To 11
                                    totale += LoadNum(xmlValoreZona.GetAttributeValue(IndexMesi))
                                    listValori.Add(LoadNum(xmlValoreZona.GetAttributeValue(IndexMesi)).ToString("N00"))
                                Next

                                newRiga(4) = totale.ToString("N00")
                            End If

                            For IndexMesi As Integer = 0 To 11
                                newRiga(IndexMesi + 5) = listValori(IndexMesi)
                            Next

                            indexRiga += 1
                        End If
                    End If
                End If
            End If
        End If

        ' The local XML references are released once both rows have been written or skipped.
        xmlZona = Nothing
        xmlACS = Nothing
        xmlEdifici = Nothing
    End Sub

End Class
