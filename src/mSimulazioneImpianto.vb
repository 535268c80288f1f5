' Keeps a thermal plant XML tree in step with the services requested. When a service is off, it
' removes the generated hot-water or heating parts. When a service is on and its distribution is
' not already generated, it grafts in copies of a default plant template. Every node this module
' adds carries the Simulazione attribute, and the cleanup loops delete only nodes that carry it,
' so those loops leave user-entered zones and subsystems alone. The template file is read on the
' first call that needs it and is kept in module state for later calls. Option Compare Text makes
' the tag and attribute comparisons here case-insensitive.
Option Compare Text
Imports System.Xml
Imports Chilkat
Imports Cls_pdf
Imports System.Printing
Module mSimulazioneImpianto

    ''' <summary>
    ''' Attribute name used as a marker on generated nodes; every check in this module tests only
    ''' whether it is present, never its value.
    ''' </summary>
    Public Const TAG_SIMULAZIONE As String = "Simulazione"
    ''' <summary>
    ''' Set after the first load attempt, so the template file is read at most once and the same
    ''' tree serves every later call.
    ''' </summary>
    Dim bTemplate As Boolean
    ''' <summary>
    ''' Shared template tree; callers only copy out of it and put the marker on the copies, so the
    ''' template itself stays unmarked from one call to the next.
    ''' </summary>
    Dim xTemplateSimulazioneImpianto As New Chilkat.Xml
    ''' <summary>
    ''' Returns True when the tree under xmlOut was modified, and False when xmlOut is Nothing or
    ''' nothing changed. Cleanup for disabled services runs first. Then, if at least one service is
    ''' enabled and the template has content, generated distribution and generator nodes are
    ''' inserted for each enabled service that lacks them.
    ''' </summary>
    Public Function simulazioneImpiantoTermico(ByRef xmlOut As Chilkat.Xml, bACS As Boolean, bRiscaldamento As Boolean) As Boolean
        Dim ris As Boolean
        Dim xAppoggio As New Chilkat.Xml
        ris = False  'serve per capire se c'è stato cambiamento
        If xmlOut Is Nothing Then Return ris
        Dim bCambio As Boolean = False
        Dim xImpianto As Chilkat.Xml
        Dim xDistribuzione As Chilkat.Xml
        Dim xTmp As Chilkat.Xml
        Dim i As Integer
        xImpianto = xmlOut.FindChild("Impianto")
        If xImpianto IsNot Nothing Then
            'rimozione distribuzione e generazione simulata se NO ACS o Riscaldamento
            If Not bACS Then
                'cancella simulazione zone ACS e generatori ACS 
                xDistribuzione = XMLPointerToPath(xImpianto, "Acqua_Calda_Sanitaria|Distribuzione")
                If xDistribuzione IsNot Nothing Then
                    ' Walks children from last to first, so RemoveFromTree never shifts the index
                    ' of a child still to be visited.
                    For i = xDistribuzione.NumChildren - 1 To 0 Step -1
                        xTmp = xDistribuzione.GetChild(i)
                        If xTmp.Tag = "Zona" AndAlso xTmp.HasAttribute(TAG_SIMULAZIONE) Then
                            xTmp.RemoveFromTree()
                            bCambio = True
                        End If
                    Next
                End If
                '-------------------------
                xDistribuzione = XMLPointerToPath(xImpianto, "Riscaldamento_ACS|Generazione")
                If xDistribuzione IsNot Nothing Then
                    For i = xDistribuzione.NumChildren - 1 To 0 Step -1
                        xTmp = xDistribuzione.GetChild(i)
                        ' Only simulated subsystems whose Utilizzo|Codice reads as 1 are removed
                        ' here; the code pairs 1 with hot water and 2 with heating throughout,
                        ' because both services share the same Generazione node.
                        If xTmp.Tag = "Sottosistema" AndAlso LoadNum(XMLValueFromPath(xTmp, "Utilizzo|Codice")) = 1 AndAlso xTmp.HasAttribute(TAG_SIMULAZIONE) Then
                            xTmp.RemoveFromTree()
                            bCambio = True
                        End If
                    Next
                End If
            End If
            If Not bRiscaldamento Then
                'cancella simulazione zone Riscaldamento e generatori Riscaldamento
                xDistribuzione = XMLPointerToPath(xImpianto, "Riscaldamento|Distribuzione")
                If xDistribuzione IsNot Nothing Then
                    For i = xDistribuzione.NumChildren - 1 To 0 Step -1
                        xTmp = xDistribuzione.GetChild(i)
                        If xTmp.Tag = "Zona" AndAlso xTmp.HasAttribute(TAG_SIMULAZIONE) Then
                            xTmp.RemoveFromTree()
                            bCambio = True
                        End If
                    Next
                End If
                '-------------------------
                xDistribuzione = XMLPointerToPath(xImpianto, "Riscaldamento_ACS|Generazione")
                If xDistribuzione IsNot Nothing Then
                    For i = xDistribuzione.NumChildren - 1 To 0 Step -1
                        xTmp = xDistribuzione.GetChild(i)
                        If xTmp.Tag = "Sottosistema" AndAlso LoadNum(XMLValueFromPath(xTmp, "Utilizzo|Codice")) = 2 AndAlso xTmp.HasAttribute(TAG_SIMULAZIONE) Then
                            xTmp.RemoveFromTree()
                            bCambio = True
                        End If
                    Next
                End If
            End If
        End If

        ' At this point the result reflects cleanup only; it is what the function returns when
        ' both services are off or the template is empty.
        ris = bCambio
        '--------------------------------------------------------------------------------------
        If bACS = False And bRiscaldamento = False Then
            Return ris
        End If

        If Not bTemplate Then
            ' The path is built from the tables folder global, so PercorsoTabelle must be set
            ' before the first call that enables a service.
            xTemplateSimulazioneImpianto.LoadXmlFile(PercorsoTabelle & "\simulazione_no_generatore.xml")
            bTemplate = True
        End If
        ' An empty template stops integration and leaves the tree exactly as the cleanup above
        ' left it.
        If xTemplateSimulazioneImpianto.NumChildren = 0 Then Return ris
        '-------------------------------------------------------
        ' INTEGRAZIONE SIMULAZIONE
        '-------------------------------------------------------
        Dim xDisAcs As Chilkat.Xml
        Dim xDisRiscaldamento As Chilkat.Xml
        Dim xGeneratori As Chilkat.Xml
        Dim xOut As Chilkat.Xml

        ' Unlike the lookup above, this creates Impianto when it is absent, so a document without
        ' one gains it here.
        xImpianto = MakeSureXMLPathExists(xmlOut, "Impianto")
        Dim add_ACS As Boolean = False
        If bACS Then
            add_ACS = True
            xDisAcs = XMLPointerToPath(xImpianto, "Acqua_Calda_Sanitaria|Distribuzione|Zona")
            ' Only the Zona returned by the path lookup is checked. If it already carries the
            ' marker, the ACS block is left as is; if it is a real zone or there is no zone, the
            ' whole ACS distribution is replaced below.
            If xDisAcs IsNot Nothing Then If xDisAcs.HasAttribute(TAG_SIMULAZIONE) Then add_ACS = False
        End If
        Dim add_Riscaldameno As Boolean = False
        If bRiscaldamento Then
            add_Riscaldameno = True
            xDisRiscaldamento = XMLPointerToPath(xImpianto, "Riscaldamento|Distribuzione|Zona")
            ' Same rule for heating: an already simulated zone means nothing is regenerated for
            ' heating.
            If xDisRiscaldamento IsNot Nothing Then If xDisRiscaldamento.HasAttribute(TAG_SIMULAZIONE) Then add_Riscaldameno = False
        End If

        '----------------------------------------------------------------------------------
        'inserimento zona ACS in acs/distribuzione
        '----------------------------------------------------------------------------------
        If add_ACS Then
            'cancella acs/erogazione
            xDistribuzione = XMLPointerToPath(xImpianto, "Acqua_Calda_Sanitaria|Erogazione")
            If xDistribuzione IsNot Nothing Then
                ' Erogazione is dropped whenever it is present, and its removal always counts as a
                ' change.
                xDistribuzione.RemoveFromTree()
                bCambio = True
            End If
            '---------------
            xDistribuzione = XMLPointerToPath(xImpianto, "Acqua_Calda_Sanitaria|Distribuzione")
            If xDistribuzione IsNot Nothing Then
                ' The old Distribuzione counts as a change only if it had children, but it is
                ' removed even when empty, so the template copy never sits beside it.
                If xDistribuzione.NumChildren > 0 Then bCambio = True
                xDistribuzione.RemoveFromTree()
            End If
            Dim xTmpTotAcs As Chilkat.Xml
            xTmpTotAcs = MakeSureXMLPathExists(xImpianto, "Acqua_Calda_Sanitaria")
            xAppoggio.Clear()
            xOut = xTemplateSimulazioneImpianto.FindChild("Acqua_Calda_Sanitaria").FindChild("Distribuzione")
            XMLCopyTree(xOut, xAppoggio)
            ' The marker goes on the first element inside the copied Distribuzione, the node the
            ' check above reads back as Zona, and never on the shared template.
            xAppoggio.FirstChild().FirstChild().AddAttribute(TAG_SIMULAZIONE, "yes")
            xOut = xAppoggio.FirstChild
            XMLCopyTree(xOut, xTmpTotAcs)
        End If
        '----------------------------------------------------------------------------------
        'inserimento zone riscaldamento in riscaldmaneto/distribuzione
        '----------------------------------------------------------------------------------
        If add_Riscaldameno Then

            ' Heating replaces both Emissione_Regolazione and Distribuzione; each one counts as a
            ' change only when it had children.
            xDistribuzione = XMLPointerToPath(xImpianto, "Riscaldamento|Emissione_Regolazione")
            If xDistribuzione IsNot Nothing Then
                If xDistribuzione.NumChildren > 0 Then
                    bCambio = True
                End If
                xDistribuzione.RemoveFromTree()
            End If
            xDistribuzione = XMLPointerToPath(xImpianto, "Riscaldamento|Distribuzione")
            If xDistribuzione IsNot Nothing Then
                If xDistribuzione.NumChildren > 0 Then
                    bCambio = True
                End If
                xDistribuzione.RemoveFromTree()
            End If
            Dim xTmpTotRisc As Chilkat.Xml
            xTmpTotRisc = MakeSureXMLPathExists(xImpianto, "Riscaldamento")
            xAppoggio.Clear()
            xOut = xTemplateSimulazioneImpianto.FindChild("Riscaldamento").FindChild("Distribuzione")
            XMLCopyTree(xOut, xAppoggio)
            xAppoggio.FirstChild().FirstChild().AddAttribute(TAG_SIMULAZIONE, "yes")
            xOut = xAppoggio.FirstChild
            XMLCopyTree(xOut, xTmpTotRisc)


        End If
        '-----------------------------------------------------------------------------------
        'inserisci GENERAZIONE
        '-----------------------------------------------------------------------------------
        xGeneratori = MakeSureXMLPathExists(xImpianto, "Riscaldamento_ACS", "Generazione")
        '----------------------------------------------------------------------------------
        'NB viene inserito in ritardo, tanto confrontato con la zona ho anche il ritorno id zona se serve il generatore
        'inserisci generatore riscaldamento
        '-----------------------------------------------------------------------------------
        If add_Riscaldameno Then
            ' cancella eventuali simulati con lo stesso Utilizzo
            xDistribuzione = xGeneratori
            ' Drops earlier simulated heating generators so repeated calls do not pile them up;
            ' these removals leave the change flag alone because the insertion below always sets
            ' it.
            For i = xDistribuzione.NumChildren - 1 To 0 Step -1
                xTmp = xDistribuzione.GetChild(i)
                If xTmp.Tag = "Sottosistema" AndAlso LoadNum(XMLValueFromPath(xTmp, "Utilizzo|Codice")) = 2 AndAlso xTmp.HasAttribute(TAG_SIMULAZIONE) Then
                    xTmp.RemoveFromTree()
                End If
            Next

            xAppoggio.Clear()
            xOut = xTemplateSimulazioneImpianto.FindChild("Riscaldamento").FindChild("Generazione").FirstChild
            XMLCopyTree(xOut, xAppoggio)
            xAppoggio.FirstChild.AddAttribute(TAG_SIMULAZIONE, "yes")
            ' Placed at index 0, ahead of the existing subsystems.
            xGeneratori.InsertChildTreeBefore(0, xAppoggio.FirstChild)
            bCambio = True
        End If


        'acs

        If add_ACS Then
            ' cancella eventuali simulati con lo stesso Utilizzo
            xDistribuzione = xGeneratori
            For i = xDistribuzione.NumChildren - 1 To 0 Step -1
                xTmp = xDistribuzione.GetChild(i)
                If xTmp.Tag = "Sottosistema" AndAlso LoadNum(XMLValueFromPath(xTmp, "Utilizzo|Codice")) = 1 AndAlso xTmp.HasAttribute(TAG_SIMULAZIONE) Then
                    xTmp.RemoveFromTree()
                End If
            Next
            xAppoggio.Clear()
            xOut = xTemplateSimulazioneImpianto.FindChild("Acqua_Calda_Sanitaria").FindChild("Generazione").FirstChild
            XMLCopyTree(xOut, xAppoggio)
            xAppoggio.FirstChild.AddAttribute(TAG_SIMULAZIONE, "yes")
            ' Also placed at index 0, after the heating insertion. When both services are added,
            ' the order becomes simulated ACS, then simulated heating, then the subsystems that
            ' were already there.
            xGeneratori.InsertChildTreeBefore(0, xAppoggio.FirstChild)
            bCambio = True
        End If


        ' Any added service makes this True, because each generator insertion sets the flag even
        ' when its distribution was newly created.
        ris = bCambio
        Return ris
    End Function
End Module
