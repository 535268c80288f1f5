Option Compare Text

Imports Chilkat

Partial Module mDML90

    ''' <summary>
    ''' Sottosistemi ACS dell'edificio di riferimento: ogni nodo
    ''' Acqua_Calda_Sanitaria|Rendimento_Complessivo dell'impianto (zona o edificio) aggiunge le
    ''' perdite QhW·(1 - η)/η; Qgnout = QhW più le perdite. Una zona servita dall'impianto comune
    ''' somma il proprio Qgnout in QhW, che diventa la richiesta dell'impianto. Ng: quota mensile
    ''' dell'acqua calda sanitaria sul fabbisogno complessivo. False se un rendimento non è valido.
    ''' </summary>
    Private Function procRendimentoComplessivoACSDM90(ByVal xmlImpianto As Chilkat.Xml, ByRef QhW() As Double, ByVal Ng() As Double, ByVal bZona As Boolean, ByVal rAcs As FAcs) As Boolean
        Dim eta As Double
        Dim xRend As Chilkat.Xml

        azzeraSottosistemiACS(rAcs)
        With rAcs
            For m As Integer = 0 To 11
                .Etaer(m) = 1 : .ETaD(m) = 1 : .EtaS(m) = 1
            Next
        End With

        xRend = XMLPointerToPath(xmlImpianto, "Acqua_Calda_Sanitaria|Rendimento_Complessivo")
        Do Until xRend Is Nothing
            If xRend.Tag = "Rendimento_Complessivo" Then
                eta = LoadNum(XMLValueFromPath(xRend, "Valore"))
                If eta <= 0 Then
                    cNuovoMessaggio(0, "Rendimento complessivo dell'impianto di acqua calda sanitaria di riferimento non valido. L'elaborazione viene interrotta.")
                    Return False
                End If
                For m As Integer = 0 To 11
                    rAcs.QlWer(m) += Math.Round(rAcs.QhW(m) * (1 - eta) / eta, 0)
                    rAcs.Etaer(m) = eta
                Next
            End If
            xRend = xRend.NextSibling
        Loop

        For m As Integer = 0 To 11
            rAcs.Qgnout(m) = rAcs.QhW(m) + rAcs.QlWer(m)
            If Ng IsNot Nothing Then rAcs.Pw(m) = Ng(m)
            If bZona AndAlso Not rAcs.Impianto_Autonomo Then QhW(m) += rAcs.Qgnout(m)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Generatore dell'edificio di riferimento descritto dai rendimenti del nodo Rendimento
    ''' (Riscaldamento, Acqua_Calda_Sanitaria, El): copre la richiesta residua dei servizi che
    ''' serve (Utilizzo 1 ACS, 2 riscaldamento, altrimenti entrambi) con Qgnin = Qgnout / η; per la
    ''' cogenerazione (tipo 6) El è il rendimento elettrico e l'energia prodotta va in Qcg, per gli
    ''' altri è l'energia elettrica ausiliaria per unità di calore fornito. I risultati sono
    ''' registrati nel gruppo termico della zona sguid ("Zona") o dell'impianto.
    ''' </summary>
    Private Sub rendimentoGeneratoreDM90(ByVal CodTipo As Integer, ByVal xmlG As Chilkat.Xml, ByRef QgnOutH() As Double, ByRef QgnOutW() As Double, ByRef Qcg() As Double, ByVal pOggetto As String, ByVal sguid As String)
        Dim guid As String
        Dim fpnren, fpren, fCO2, PCI As Single
        Dim descrVettore As String = ""

        guid = xmlG.GetAttrValue("guid")
        If guid Is Nothing OrElse guid = "" Then
            guid = getGUID()
            xmlG.AddAttribute("guid", guid)
        End If

        Dim Rc As Double = LoadNum(XMLValueFromPath(xmlG, "Rendimento|Riscaldamento"))
        Dim Racs As Double = LoadNum(XMLValueFromPath(xmlG, "Rendimento|Acqua_Calda_Sanitaria"))
        Dim Rel As Double = LoadNum(XMLValueFromPath(xmlG, "Rendimento|El"))
        Dim codUtilizzo As Integer = CInt(LoadNum(XMLValueFromPath(xmlG, "Utilizzo|Codice")))

        Dim xVett As Chilkat.Xml = XMLPointerToPath(xmlG, "Vettore_Energetico")
        wLeggiDatiVettoreEnergetico(xVett, fpnren, fpren, fCO2, PCI, descrVettore)
        Dim id192 As String = XMLValueFromPath(xVett, "Tipo_Combustibile|id192")
        Dim um As String = XMLValueFromPath(xVett, "Unita_Misura")

        Dim gH As Sottosistema = nuovoSottosistemaDM90(xmlG, xVett)
        Dim gW As Sottosistema = nuovoSottosistemaDM90(xmlG, xVett)

        Dim serveH As Boolean = (codUtilizzo <> 1) AndAlso Rc > 0
        Dim serveW As Boolean = (codUtilizzo <> 2) AndAlso Racs > 0

        For Each g As Sottosistema In New Sottosistema() {gH, gW}
            Dim riscaldamento As Boolean = (g Is gH)
            Dim serve As Boolean = If(riscaldamento, serveH, serveW)
            Dim eta As Double = If(riscaldamento, Rc, Racs)
            Dim Qout() As Double = If(riscaldamento, QgnOutH, QgnOutW)
            g.fpnren = fpnren
            g.fpren = fpren
            g.fptot = fpnren + fpren
            g.kemdel = fCO2
            g.fpaux = fpaux
            g.kemaux = kemaux
            g.Combustibile_id192 = id192
            g.Combustibile_Descrizione = descrVettore
            g.Combustibile_Unita_Misura = um
            For m As Integer = 0 To 11
                g.Qgnout(m) = Qout(m)
                If serve AndAlso Qout(m) > 0 Then
                    g.Q1gnout(m) = Qout(m)
                    g.Qgnin(m) = Math.Round(Qout(m) / eta, 0)
                    g.Qdel(m) = g.Qgnin(m)
                    g.QPdel(m) = Math.Round(g.Qgnin(m) * fpnren, 0)
                    If id192 = "0" Then
                        g.Qel(m) = g.Qgnin(m)
                        g.QPdel_EL(m) = g.QPdel(m)
                        g.QPren_EL(m) = Math.Round(g.Qgnin(m) * fpren, 0)
                    Else
                        g.QPren(m) = Math.Round(g.Qgnin(m) * fpren, 0)
                    End If
                    g.QPtot(m) = g.QPdel(m) + g.QPren(m) + g.QPren_EL(m)
                    g.CO2emdel(m) = Math.Round(fCO2 * g.Qgnin(m) / 1000, 5)
                    If PCI > 0 Then
                        g.Combustibile_Consumo(m) = Math.Round(g.Qgnin(m) / 1000 / PCI, 3)
                    Else
                        g.Combustibile_Consumo(m) = Math.Round(g.Qgnin(m) / 1000, 3)
                    End If
                    If CodTipo = 6 Then
                        Qcg(m) += Math.Round(g.Qgnin(m) * Rel, 0)
                    Else
                        g.QgnAuxEl(m) = Math.Round(g.Q1gnout(m) * Rel, 0)
                        g.CO2emaux(m) = Math.Round(kemaux * g.QgnAuxEl(m) / 1000, 5)
                    End If
                    ' la richiesta coperta non passa ai generatori successivi
                    Qout(m) = 0
                End If
            Next
        Next

        Select Case codUtilizzo
            Case 1
                registraGeneratoreDM90(guid, Nothing, gW, pOggetto, sguid)
            Case 2
                registraGeneratoreDM90(guid, gH, Nothing, pOggetto, sguid)
            Case Else
                registraGeneratoreDM90(guid, gH, gW, pOggetto, sguid)
        End Select
    End Sub

    Private Function nuovoSottosistemaDM90(ByVal xmlG As Chilkat.Xml, ByVal xVett As Chilkat.Xml) As Sottosistema
        Dim g As New Sottosistema
        g.Descrizione = XMLValueFromPath(xmlG, "Descrizione")
        If g.Descrizione Is Nothing OrElse g.Descrizione = "" Then g.Descrizione = "Generatore di calore"
        g.TipoCod = CInt(LoadNum(XMLValueFromPath(xmlG, "Tipo|Codice")))
        g.TipoDesc = XMLValueFromPath(xmlG, "Tipo|Descrizione")
        g.UtilizzoCod = CInt(LoadNum(XMLValueFromPath(xmlG, "Utilizzo|Codice")))
        g.UtilizzoDesc = XMLValueFromPath(xmlG, "Utilizzo|Descrizione")
        g.SpecificaTecnica = XMLValueFromPath(xmlG, "Specifica_Tecnica_Calcolo|Codice")
        If xVett IsNot Nothing Then
            g.Vett.TipoCombCod = XMLValueFromPath(xVett, "Tipo_Combustibile|Codice")
            g.Vett.TipoCombDescr = XMLValueFromPath(xVett, "Tipo_Combustibile|Descrizione")
            g.Vett.TipoCombId192 = XMLValueFromPath(xVett, "Tipo_Combustibile|id192")
            g.Vett.fpnren = CSng(LoadNum(XMLValueFromPath(xVett, "Fattore_Conversione_Energia_Primaria")))
            g.Vett.fpren = CSng(LoadNum(XMLValueFromPath(xVett, "Fattore_Conversione_Energia_Primaria_Rinnovabile")))
            g.Vett.fCo2 = CSng(LoadNum(XMLValueFromPath(xVett, "Fattore_Emissione_CO2_Eq")))
            g.Vett.Umisura = XMLValueFromPath(xVett, "Unita_Misura")
            g.Vett.PCI = CSng(LoadNum(XMLValueFromPath(xVett, "Potere_Calorifico_Inferiore")) * 1000)
        End If
        Return g
    End Function

    Private Sub registraGeneratoreDM90(ByVal guid As String, ByVal gH As Sottosistema, ByVal gW As Sottosistema, ByVal pOggetto As String, ByVal sguid As String)
        Dim gtH, gtW As GruppoTermico
        If pOggetto = "Zona" Then
            gtH = DatiC.ZoneT(sguid).FabbRisc.gt
            gtW = DatiC.ZoneT(sguid).FabbACS.gt
        Else
            gtH = DatiC.IRisc.gt
            gtW = DatiC.IACS.gt
        End If
        If gH IsNot Nothing AndAlso Not gtH.Gen.ContainsKey(guid) Then gtH.Gen.Add(guid, gH)
        If gW IsNot Nothing AndAlso Not gtW.Gen.ContainsKey(guid) Then gtW.Gen.Add(guid, gW)
    End Sub

    ''' <summary>
    ''' Calcolo dell'edificio di riferimento dopo il fabbisogno di energia utile: sottosistemi e
    ''' generazione per riscaldamento e ACS (zone, poi impianto), ventilazione, raffrescamento,
    ''' illuminazione, trasporto, energia elettrica ed energia primaria; per l'edificio di
    ''' riferimento (non standard, EdRif False) anche gli indici di prestazione. False se un passo
    ''' fallisce.
    ''' </summary>
    Private Function CalcoloSottosistemiDM90(ByVal xmlE As Chilkat.Xml, ByVal pXmlProgettoER As Chilkat.Xml, ByVal EdRif As Boolean) As Boolean
        If Not mainCalcoloFabbisognoRiscaldamentoDM90(pXmlProgettoER, xmlE, "Zona", EdRif) Then Return False
        mVentilazione.MainVentilazione(xmlE)
        If Not mainCalcoloGruppoTermicoDM90(pXmlProgettoER, xmlE, "Zona") Then Return False
        mCalcolo.ricalcoloQgnOutRiscaldamento()
        mCalcolo.ricalcoloQgnOutAcs()
        If Not mainCalcoloFabbisognoRiscaldamentoDM90(pXmlProgettoER, xmlE, "Impianto", EdRif) Then Return False
        If Not mainCalcoloGruppoTermicoDM90(pXmlProgettoER, xmlE, "Impianto") Then Return False
        If Not mainCalcoloFabbisognoRaffrescamentoDM90(xmlE) Then Return False
        If Not mIlluminazione.mainCalcoloFabbisognoIlluminazione(xmlE) Then Return False
        mVentilazione.MainFabbisognoVentilazione(xmlE, True)
        If Not mTrasporto.mainCalcoloFabbisognoTrasporto(xmlE) Then Return False
        mCalcolo.CalcoloQuoteMillesimali(pXmlProgettoER)
        If Not mEnergiaPrimaria.cFabbisognoEnergiaElettrica(xmlE, True, True) Then Return False
        If Not mEnergiaPrimaria.cFabbisognoEnergiaPrimaria(True) Then Return False
        mEnergiaPrimaria.MainFabbisognoEnergiaPrimaria(xmlE)
        If Not EdRif Then
            Dim xmlZona As Chilkat.Xml = XMLPointerToPath(xmlE, "Zone|Zona")
            Do Until xmlZona Is Nothing
                mEnergiaPrimaria.CalcoloEp(pXmlProgettoER, xmlZona, True, "Zona")
                xmlZona = xmlZona.NextSibling
            Loop
            mEnergiaPrimaria.CalcoloEp(pXmlProgettoER, xmlE, True, "Edificio")
        End If
        Return True
    End Function

End Module
