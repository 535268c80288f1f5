Imports Chilkat

Partial Module mCreaXMLRes

    ''' <summary>
    ''' Mette sotto Fabbisogno_Termico (xnP) una copia della sezione Acqua_Calda_Sanitaria che
    ''' ScriviAcquaCaldaSaniataria ha già scritto accanto (stesso nodo padre): i nodi Zona, con i
    ''' fabbisogni e le perdite ACS di ogni zona, e Impianto, ai quali si aggiunge poi il gruppo
    ''' termico. Se la sezione manca, si creano i soli nodi Zona e Impianto con i loro attributi.
    ''' </summary>
    Private Sub copiaACSinFabbisognoTermico(ByVal xnP As Chilkat.Xml)
        Dim xnAcs As Chilkat.Xml = Nothing
        Dim xnE As Chilkat.Xml = xnP.GetParent()
        If xnE IsNot Nothing Then
            Dim xn As Chilkat.Xml = xnE.FirstChild()
            Do Until xn Is Nothing
                If xn.Tag = "Acqua_Calda_Sanitaria" AndAlso xn.FindChild("Impianto") IsNot Nothing Then xnAcs = xn
                xn = xn.NextSibling()
            Loop
        End If

        If xnAcs IsNot Nothing Then
            XMLCopyTree(xnAcs, xnP)
            Exit Sub
        End If

        Dim xnNuovo As Chilkat.Xml = xnP.NewChild("Acqua_Calda_Sanitaria", "")
        For Each zona As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            Dim xnZ As Chilkat.Xml = xnNuovo.NewChild("Zona", Nothing)
            xnZ.AddAttribute("guid", zona.Value.Guid)
            xnZ.AddAttribute("id", zona.Value.Id)
            xnZ.AddAttribute("Impianto_Autonomo", CStr(zona.Value.FabbACS.Impianto_Autonomo))
        Next
        Dim xnI As Chilkat.Xml = xnNuovo.NewChild("Impianto", Nothing)
        xnI.AddAttribute("guid", DatiC.IDGenerali.Guid)
        xnI.AddAttribute("id", DatiC.IDGenerali.Id)
    End Sub

End Module
