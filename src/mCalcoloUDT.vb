Module mCalcoloUDT
    ''' <summary>
    ''' mDati is a value type, but its arrays are references, so copying an mDati leaves both
    ''' copies sharing the same arrays. Every array is Nothing until it is sized with ReDim.
    ''' </summary>
    Structure mDati

        'Zona Climatica*
        Public ds As DurataStagione
        Public Uopachi As UMP
        Public Ucopertura As UMP
        Public Ubasamento As UMP
        Public Uinfissi As UMP
        'End Zona Climatica
        ' Output’s Vectors nominated in origin Excel spreadsheet
        Public Umopachi As Single ' Media spessaore muri
        Public Umcopertura As Single ' Media spessaore copertura 
        Public Umbasamento As Single ' Media spessaore basamento
        Public Uminfissi As Single ' Media spessaore infissi
        Public Htradj() As Double ' coeff. Accop tot adjust 
        Public hveadj() As Double ' coeff. Accop tot adjust (ventilaz.)
        Public Qd() As Double 'Flusso termico asse periodo in esame090413
        Public QxsOP() As Double 'Flusso termico maturato per scambioto in esame  OPACHE
        Public QxsTR() As Double 'Flusso termico maturato per scambioto in esame  TRASPARENTI
        Public Qxs_U() As Double 'Flusso termico maturato per scambioto in esame verso ambienti non condizionati
        Public Qg() As Double 'Flusso termico asse periodo in esame090413
        Public Qu() As Double 'flusso termico per scambio termico tra ambienti
        Public Qa() As Double 'flusso termico per scambio suolo
        Public Qtr() As Double 'flusso disperso per trasmissione
        Public Qve() As Double 'flusso disperso per ventilazione
        Public Qve_vmc() As Double 'Flusso legato ad UR con VMC a flusso inferiore di NVE
        Public Qve_nat() As Double 'Flusso legato ad UR in ventilazione NATURALE
        Public Qint() As Double
        Public Qint_U() As Double 'Apporti interni scambiati nel periodo in esame con ambienti non condizionati
        Public QsolOP() As Double
        Public QsolTR() As Double
        Public Qsol_U() As Double 'Note: Qsol_U, radiazione solare trasmessa dai componenti trasparenti14-1100Tau (-) 'type = 4 fattori di trasparenza (IGU)
        Public Tau() As Single 'type = 4 fattori di trasparenza (IGU)
        Public gg_attivazione() As Integer
        Public gg_attivazione_eff() As Integer
        ' Attenzione so que sono definite le grandezze per AMBIENTE, si definiranno dopo le grandezze per ZONA.
        Public Qgn() As Double ' Fabbisogno di energia termica netto per riscaldamento ambiente120416A
        Public qht() As Double
        Public Qht_eff() As Double
        Public gamma() As Single
        ''' <summary>
        ''' Aw and Af are both Single in this single declaration.
        ''' </summary>
        Public Aw, Af As Single
        Public etagn() As Single
        Public EtaGn_Eff() As Single
        Public Qnd() As Double
        Public Qnd_eff() As Double
        Public Qh() As Double 'fabbisogno annuale di energia frigorifera nel mese 'j'

    End Structure
    Structure UMP
        'UNI/TS 11300-2:2014 prospetto 16
        Public Htot As Double
        ''' <summary>
        ''' STot is Single while Htot is Double.
        ''' </summary>
        Public STot As Single ' Zona Climatica disperdente dell’edificio'mc'
    End Structure

    Structure DurataStagione
        Public gOn As Integer
        Public gOff As Integer
        Public mOn As Integer
        Public mOff As Integer
        Public ng As Integer
    End Structure

    ''' <summary>
    ''' All four arrays start as Nothing and must be allocated before they are indexed.
    ''' </summary>
    Structure udtGTScambiTermici
        Public Phi_sd_op() As Double
        Public Phi_sd_w() As Double
        Public Phi_si_part() As Double
        Public Phi_si() As Double
        Public qvesup As Double
    End Structure

    ''' <summary>
    ''' Heating and Cooling are separate structures, but assigning one to the other makes them
    ''' share the same arrays.
    ''' </summary>
    Structure udtTotalizzatore
        Public Heating As udtGTScambiTermici
        Public Cooling As udtGTScambiTermici
    End Structure
End Module
