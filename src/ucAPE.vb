Option Compare Text

Imports C1.WPF
Imports System.Windows.Shapes
Imports System.Windows.Controls
Imports System.IO
Imports System.Windows
Imports MaterialDesignThemes.Wpf
Imports Fluent
Imports System.Xml

Partial Public Class ucAPE
    Inherits System.Windows.Controls.UserControl


    ''' <summary>
    ''' Fills the certificate screen for the whole building when sezione is "Edificio", otherwise
    ''' for the zone whose guid attribute equals SguidZ. It reads the module-level documents
    ''' xmlResP, xmlResPEr, xmlProgetto, xmlImmagineEdificio and xmlAPEStampa. Besides the controls
    ''' it sets ee_esportata, suACS, suIlluminazione, suVentilazione, suTrasporto, etaIlluminazione,
    ''' epglnrenrifStandard and chkCombinatoER. Controls are updated in place, so anything a step
    ''' does not write keeps the value from the previous call.
    ''' </summary>
    Private Sub Aggiorna(sezione As String, xnRes As Chilkat.Xml, SguidZ As String)
        ' Every node pointer below is looked up fresh on each call from the module-level result
        ' and project documents, and all are cleared at the end. Which branch assigns a pointer
        ' depends on sezione. xnEpren and xnEprinnokWhm2anno stay Nothing in building mode.
        Dim xnEdificioRif As Chilkat.Xml
        Dim xnEP As Chilkat.Xml
        Dim xnFabEnvRif As Chilkat.Xml
        Dim xnFabEnv As Chilkat.Xml
        Dim xnEPElemento As Chilkat.Xml
        ' xnEprinnokWhm2anno is set only on the zone path. There it points to the same Zona entry
        ' as xnNewCombustibileEsterno and supplies the Quote_Millesimali attribute that scales the
        ' photovoltaic row.
        Dim xnEprinnokWhm2anno As Chilkat.Xml
        ' xnEpren holds the Energia_Elettrica container, which the zone path searches for the
        ' zone's entry. The building path never assigns it.
        Dim xnEpren As Chilkat.Xml
        Dim xnEpGen As Chilkat.Xml
        Dim xnEprinnokWhm2annoRIF As Chilkat.Xml
        Dim xnZeroEnergy As Chilkat.Xml
        Dim xnImmagineEdificio As Chilkat.Xml
        Dim xnSuh As Chilkat.Xml
        Dim xnEnEsportata As Chilkat.Xml
        ' xn is a scratch pointer reused in turn for the fuel-carrier walk, the Servizi_Inclusi
        ' lookups, the Servizi_Energetici block and the APE_Stampa search. vtt accumulates the
        ' photovoltaic sums. it carries each combo's selected index across that combo's rebuild.
        Dim xn As Chilkat.Xml, xnEsportataValore As Chilkat.Xml, vtt As Double, it As Integer
        Dim xnNewCombustibileEsterno As Chilkat.Xml
        ' xnTemp is the container pointer used before each guid search on the zone path.
        ' sIdCombustibile192 holds the raw id text of the carrier being visited.
        Dim xnTemp As Chilkat.Xml, sIdCombustibile192 As String
        ' strData ends up as the .jpg path that the building photo is written to and then read
        ' back from.
        Dim strData As String = ""
        Dim iVtt As Single
        ' ss holds the certifier category code as a Double and is compared against 1, 2 and 3.
        Dim ss As Double
        ' suRisc is the heated useful area read back from lblSURisc. suOld is reused for each
        ' service's own area before the fallback choice is made.
        Dim suOld As Double, suRisc As Double

        ' Reference building, minimum-requirement and zero-energy results come from xmlResPEr, the
        ' actual building's results from xmlResP, and project inputs from xmlProgetto.
        xnEdificioRif = XMLPointerToPath(xmlResPEr, "Edificio_Riferimento")
        ' xnEP is taken from this node. So the class, the global EP value and limit, the quality
        ' levels and EpRif are all read from the minimum-requirement results, not from the actual
        ' building's EP node.
        xnFabEnvRif = XMLPointerToPath(xmlResPEr, "Requisiti_Minimi")
        ' xnZeroEnergy starts at Edificio_Zero and is then narrowed to the building entry, or on
        ' the zone path to the zone entry. Only its Globale|Verifica child is read later.
        xnZeroEnergy = XMLPointerToPath(xmlResPEr, "Edificio_Zero")
        ' Path segments are separated by "|", one per nesting level. Every XMLPointerToPath and
        ' XMLValueFromPath call in the method follows this convention.
        xnFabEnv = XMLPointerToPath(xmlResP, "Calcolo_11300|Edifici|Edificio")
        ' Every step below needs the actual building's results. When
        ' Calcolo_11300|Edifici|Edificio is missing, no control is touched and the screen keeps
        ' what the previous call left.
        If xnFabEnv IsNot Nothing Then

            ' Option Compare Text makes this and every other string test in the method
            ' case-insensitive, so "edificio", "true" or "ALTA" also match. Any other sezione
            ' value takes the zone path.
            If sezione = "Edificio" Then
                ' Building mode takes the single Edificio entry under each container, with no guid
                ' lookup.
                xnEPElemento = XMLPointerToPath(xnFabEnv, "EP|Edificio")
                ' Building mode reads the Requisiti_Minimi child named Edificio. The zone path
                ' searches the same container for a Zona with the matching guid instead.
                xnEP = XMLPointerToPath(xnFabEnvRif, "Edificio")
                ' The reference building's EP entry supplies only Globale|EPgl, which is shown in
                ' lblepglnrif.
                xnEprinnokWhm2annoRIF = XMLPointerToPath(xnEdificioRif, "Edifici|Edificio|EP|Edificio")
                ' In building mode both exported-energy pointers are the same building-level
                ' Impianto node.
                xnEnEsportata = XMLPointerToPath(xnFabEnv, "Energia_Elettrica|Impianto")
                xnNewCombustibileEsterno = XMLPointerToPath(xnFabEnv, "Energia_Elettrica|Impianto")
                ' xnEpGen comes from the project inputs, not the results. It is read only for the
                ' Dati_Generali|Servizi_Inclusi flags that decide whether combos 1, 2 and 5 show
                ' the simulated placeholder.
                xnEpGen = XMLPointerToPath(xmlProgetto, "Edifici|Edificio")
                ' The building-level Impianto entry under Superficie_Utile provides the Suh
                ' fallback for the heated area.
                xnSuh = XMLPointerToPath(xnFabEnv, "Dati_Dimensionali|Superficie_Utile|Impianto")
                ' Building mode uses the Edificio child of Edificio_Zero directly. Zone mode takes
                ' the same step and then searches inside it.
                xnZeroEnergy = XMLPointerToPath(xnZeroEnergy, "Edificio")
            Else
                ' On the zone path SguidZ must match the guid attribute of a Zona element in each
                ' container. The EP, Energia_Elettrica and Superficie_Utile containers,
                ' Requisiti_Minimi and the reference EP node must all exist, because
                ' SearchForAttribute is called on them directly and a Nothing receiver throws
                ' NullReferenceException.
                xnTemp = XMLPointerToPath(xnFabEnv, "EP")
                ' The search starts from the EP container itself and returns the Zona whose guid
                ' equals SguidZ. That entry feeds every per-service figure, the fuel carriers and
                ' the destination of use.
                xnEPElemento = xnTemp.SearchForAttribute(xnTemp, "Zona", "guid", SguidZ)
                ' Here the whole Requisiti_Minimi node is searched. The EP lookup above, by
                ' contrast, starts from the EP child of the actual building's results.
                xnEP = xnFabEnvRif.SearchForAttribute(xnFabEnvRif, "Zona", "guid", SguidZ)
                xnTemp = XMLPointerToPath(xnEdificioRif, "Edifici|Edificio|EP")
                ' Matching the guid in the reference building's EP container gives the zone's
                ' reference EPgl.
                xnEprinnokWhm2annoRIF = xnTemp.SearchForAttribute(xnTemp, "Zona", "guid", SguidZ)
                ' xnEpren is the Energia_Elettrica container. Both zone-level electric pointers
                ' below come from a search inside it.
                xnEpren = XMLPointerToPath(xnFabEnv, "Energia_Elettrica")
                ' In zone mode xnEnEsportata stays on the building-level Impianto node, while
                ' xnNewCombustibileEsterno becomes the zone's own Energia_Elettrica entry. So the
                ' photovoltaic row is scaled by the zone quota, and the exported total in
                ' lblEnEspo is read from the zone node with no scaling.
                xnEnEsportata = XMLPointerToPath(xnFabEnv, "Energia_Elettrica|Impianto")
                ' This is the same search as the next line, so both pointers end up on one Zona
                ' entry. One is read for its quota attribute and the other for Eelpvexp.
                xnEprinnokWhm2anno = xnEpren.SearchForAttribute(xnEpren, "Zona", "guid", SguidZ)
                xnNewCombustibileEsterno = xnEpren.SearchForAttribute(xnEpren, "Zona", "guid", SguidZ)
                ' xnSuh is first the Superficie_Utile container and is then replaced by the zone's
                ' entry. In building mode it is the building-level Impianto entry. Either way the
                ' fallback area comes from its Suh child.
                xnSuh = XMLPointerToPath(xnFabEnv, "Dati_Dimensionali|Superficie_Utile")
                xnSuh = xnSuh.SearchForAttribute(xnSuh, "Zona", "guid", SguidZ)
                xnTemp = XMLPointerToPath(xmlProgetto, "Edifici|Edificio")
                ' A zone's simulated-system flags come from the project's Zona entry that carries
                ' the same guid as the results.
                xnEpGen = xnTemp.SearchForAttribute(xnTemp, "Zona", "guid", SguidZ)
                ' Zone entries are children of Edificio_Zero|Edificio, as read for the building.
                xnZeroEnergy = XMLPointerToPath(xnZeroEnergy, "Edificio")
                ' The guard skips the guid search when Edificio_Zero has no Edificio child. In
                ' that case xnZeroEnergy stays Nothing.
                If xnZeroEnergy IsNot Nothing Then xnZeroEnergy = xnZeroEnergy.SearchForAttribute(xnZeroEnergy, "Zona", "guid", SguidZ)
            End If

            ' Veneto gets its own uppercase list of system types for all twelve combos, and every
            ' other region gets the national list. Under Option Compare Text the comparison is
            ' case-insensitive even without LCase.
            If LCase(XMLValueFromPath(xmlProgetto, "Dati_Climatici|Regione")) = "veneto" Then
                ' SelectedIndex is read before Items.Clear, because clearing drops the selection
                ' to -1. It is put back by position, not by text, so the order of these 31 items
                ' is what a saved choice means. Inserting or reordering an entry shifts every
                ' restored selection. The national list below has 32 entries in a different order,
                ' so the same index names a different system type once the region changes.
                it = cmbTipoImp1.SelectedIndex
                cmbTipoImp1.Items.Clear()
                ' Indices 0 to 7 are the individual systems. For comparison, index 8 is
                ' TELERISCALDAMENTO here but HP ad assorbimento aria-aria in the national list, so
                ' a saved 8 changes meaning when the project's region changes.
                cmbTipoImp1.Items.Add("INDIVIDUALE - RADIATORI")
                cmbTipoImp1.Items.Add("INDIVIDUALE - PANNELLI RADIANTI")
                cmbTipoImp1.Items.Add("INDIVIDUALE - AEROTERMI")
                cmbTipoImp1.Items.Add("INDIVIDUALE - VENTILCONVETTORI")
                cmbTipoImp1.Items.Add("INDIVIDUALE - STUFE")
                cmbTipoImp1.Items.Add("INDIVIDUALE - ELETTRICO")
                cmbTipoImp1.Items.Add("INDIVIDUALE - MONO/MULTI SPLIT")
                cmbTipoImp1.Items.Add("INDIVIDUALE ALTRO")
                cmbTipoImp1.Items.Add("TELERISCALDAMENTO")
                cmbTipoImp1.Items.Add("TELERAFFRESCAMENTO")
                ' Centralised systems take indices 10 to 14. They come after district heating at 8
                ' and district cooling at 9.
                cmbTipoImp1.Items.Add("CENTRALIZZATO - COLONNE MONTANTI")
                cmbTipoImp1.Items.Add("CENTRALIZZATO - ZONE")
                cmbTipoImp1.Items.Add("CENTRALIZZATO - AEROTERMI")
                cmbTipoImp1.Items.Add("CENTRALIZZATO - VENTILCONVETTORI")
                cmbTipoImp1.Items.Add("CENTRALIZZATO - ALTRO")
                ' Water heaters sit at 15 and 16, solar thermal at 17, photovoltaic at 18, wind at
                ' 19, and the two mechanical ventilation types at 20 and 21.
                cmbTipoImp1.Items.Add("SCALDA ACQUA ELETTRICO")
                cmbTipoImp1.Items.Add("SCALDA ACQUA GAS")
                cmbTipoImp1.Items.Add("SOLARE TERMICO")
                cmbTipoImp1.Items.Add("SOLARE FOTOVOLTAICO")
                cmbTipoImp1.Items.Add("EOLICO")
                cmbTipoImp1.Items.Add("VMC A RECUPERO TERMICO")
                cmbTipoImp1.Items.Add("VMC SENZA RECUPERO TERMICO")
                cmbTipoImp1.Items.Add("LAMPADE AD INCANDESCENZA")
                cmbTipoImp1.Items.Add("LAMPADE FLUORESCENTI")
                cmbTipoImp1.Items.Add("LAMPADE A LED")
                cmbTipoImp1.Items.Add("LAMPADE A SCARICA")
                cmbTipoImp1.Items.Add("ASCENSORE A FUNE")
                cmbTipoImp1.Items.Add("ASCENSORE IDRAULICO")
                cmbTipoImp1.Items.Add("SCALA MOBILE")
                cmbTipoImp1.Items.Add("MARCIAPIEDE MOBILE")
                ' ALTRO is the last entry, at index 30. A saved index of 31 from the national list
                ' has no entry in this list.
                cmbTipoImp1.Items.Add("ALTRO")
                ' Combo 1 may still be replaced by the simulated-heating placeholder later in this
                ' call, after this restore has run.
                cmbTipoImp1.SelectedIndex = it

                ' Combo 2 gets the same entries. Later in the method it is the combo whose
                ' selection is cleared when heating is simulated.
                it = cmbTipoImp2.SelectedIndex
                cmbTipoImp2.Items.Clear()
                cmbTipoImp2.Items.Add("INDIVIDUALE - RADIATORI")
                cmbTipoImp2.Items.Add("INDIVIDUALE - PANNELLI RADIANTI")
                cmbTipoImp2.Items.Add("INDIVIDUALE - AEROTERMI")
                cmbTipoImp2.Items.Add("INDIVIDUALE - VENTILCONVETTORI")
                cmbTipoImp2.Items.Add("INDIVIDUALE - STUFE")
                cmbTipoImp2.Items.Add("INDIVIDUALE - ELETTRICO")
                cmbTipoImp2.Items.Add("INDIVIDUALE - MONO/MULTI SPLIT")
                cmbTipoImp2.Items.Add("INDIVIDUALE ALTRO")
                cmbTipoImp2.Items.Add("TELERISCALDAMENTO")
                cmbTipoImp2.Items.Add("TELERAFFRESCAMENTO")
                cmbTipoImp2.Items.Add("CENTRALIZZATO - COLONNE MONTANTI")
                cmbTipoImp2.Items.Add("CENTRALIZZATO - ZONE")
                cmbTipoImp2.Items.Add("CENTRALIZZATO - AEROTERMI")
                cmbTipoImp2.Items.Add("CENTRALIZZATO - VENTILCONVETTORI")
                cmbTipoImp2.Items.Add("CENTRALIZZATO - ALTRO")
                cmbTipoImp2.Items.Add("SCALDA ACQUA ELETTRICO")
                cmbTipoImp2.Items.Add("SCALDA ACQUA GAS")
                cmbTipoImp2.Items.Add("SOLARE TERMICO")
                cmbTipoImp2.Items.Add("SOLARE FOTOVOLTAICO")
                cmbTipoImp2.Items.Add("EOLICO")
                cmbTipoImp2.Items.Add("VMC A RECUPERO TERMICO")
                cmbTipoImp2.Items.Add("VMC SENZA RECUPERO TERMICO")
                cmbTipoImp2.Items.Add("LAMPADE AD INCANDESCENZA")
                cmbTipoImp2.Items.Add("LAMPADE FLUORESCENTI")
                cmbTipoImp2.Items.Add("LAMPADE A LED")
                cmbTipoImp2.Items.Add("LAMPADE A SCARICA")
                cmbTipoImp2.Items.Add("ASCENSORE A FUNE")
                cmbTipoImp2.Items.Add("ASCENSORE IDRAULICO")
                cmbTipoImp2.Items.Add("SCALA MOBILE")
                cmbTipoImp2.Items.Add("MARCIAPIEDE MOBILE")
                cmbTipoImp2.Items.Add("ALTRO")
                cmbTipoImp2.SelectedIndex = it

                ' Nothing after this rebuild touches combo 3 again, so the index restored here is
                ' what stays on screen.
                it = cmbTipoImp3.SelectedIndex
                cmbTipoImp3.Items.Clear()
                cmbTipoImp3.Items.Add("INDIVIDUALE - RADIATORI")
                cmbTipoImp3.Items.Add("INDIVIDUALE - PANNELLI RADIANTI")
                cmbTipoImp3.Items.Add("INDIVIDUALE - AEROTERMI")
                cmbTipoImp3.Items.Add("INDIVIDUALE - VENTILCONVETTORI")
                cmbTipoImp3.Items.Add("INDIVIDUALE - STUFE")
                cmbTipoImp3.Items.Add("INDIVIDUALE - ELETTRICO")
                cmbTipoImp3.Items.Add("INDIVIDUALE - MONO/MULTI SPLIT")
                cmbTipoImp3.Items.Add("INDIVIDUALE ALTRO")
                cmbTipoImp3.Items.Add("TELERISCALDAMENTO")
                cmbTipoImp3.Items.Add("TELERAFFRESCAMENTO")
                cmbTipoImp3.Items.Add("CENTRALIZZATO - COLONNE MONTANTI")
                cmbTipoImp3.Items.Add("CENTRALIZZATO - ZONE")
                cmbTipoImp3.Items.Add("CENTRALIZZATO - AEROTERMI")
                cmbTipoImp3.Items.Add("CENTRALIZZATO - VENTILCONVETTORI")
                cmbTipoImp3.Items.Add("CENTRALIZZATO - ALTRO")
                cmbTipoImp3.Items.Add("SCALDA ACQUA ELETTRICO")
                cmbTipoImp3.Items.Add("SCALDA ACQUA GAS")
                cmbTipoImp3.Items.Add("SOLARE TERMICO")
                cmbTipoImp3.Items.Add("SOLARE FOTOVOLTAICO")
                cmbTipoImp3.Items.Add("EOLICO")
                cmbTipoImp3.Items.Add("VMC A RECUPERO TERMICO")
                cmbTipoImp3.Items.Add("VMC SENZA RECUPERO TERMICO")
                cmbTipoImp3.Items.Add("LAMPADE AD INCANDESCENZA")
                cmbTipoImp3.Items.Add("LAMPADE FLUORESCENTI")
                cmbTipoImp3.Items.Add("LAMPADE A LED")
                cmbTipoImp3.Items.Add("LAMPADE A SCARICA")
                cmbTipoImp3.Items.Add("ASCENSORE A FUNE")
                cmbTipoImp3.Items.Add("ASCENSORE IDRAULICO")
                cmbTipoImp3.Items.Add("SCALA MOBILE")
                cmbTipoImp3.Items.Add("MARCIAPIEDE MOBILE")
                cmbTipoImp3.Items.Add("ALTRO")
                cmbTipoImp3.SelectedIndex = it

                ' Combo 4 is likewise not touched again after this restore.
                it = cmbTipoImp4.SelectedIndex
                cmbTipoImp4.Items.Clear()
                cmbTipoImp4.Items.Add("INDIVIDUALE - RADIATORI")
                cmbTipoImp4.Items.Add("INDIVIDUALE - PANNELLI RADIANTI")
                cmbTipoImp4.Items.Add("INDIVIDUALE - AEROTERMI")
                cmbTipoImp4.Items.Add("INDIVIDUALE - VENTILCONVETTORI")
                cmbTipoImp4.Items.Add("INDIVIDUALE - STUFE")
                cmbTipoImp4.Items.Add("INDIVIDUALE - ELETTRICO")
                cmbTipoImp4.Items.Add("INDIVIDUALE - MONO/MULTI SPLIT")
                cmbTipoImp4.Items.Add("INDIVIDUALE ALTRO")
                cmbTipoImp4.Items.Add("TELERISCALDAMENTO")
                cmbTipoImp4.Items.Add("TELERAFFRESCAMENTO")
                cmbTipoImp4.Items.Add("CENTRALIZZATO - COLONNE MONTANTI")
                cmbTipoImp4.Items.Add("CENTRALIZZATO - ZONE")
                cmbTipoImp4.Items.Add("CENTRALIZZATO - AEROTERMI")
                cmbTipoImp4.Items.Add("CENTRALIZZATO - VENTILCONVETTORI")
                cmbTipoImp4.Items.Add("CENTRALIZZATO - ALTRO")
                cmbTipoImp4.Items.Add("SCALDA ACQUA ELETTRICO")
                cmbTipoImp4.Items.Add("SCALDA ACQUA GAS")
                cmbTipoImp4.Items.Add("SOLARE TERMICO")
                cmbTipoImp4.Items.Add("SOLARE FOTOVOLTAICO")
                cmbTipoImp4.Items.Add("EOLICO")
                cmbTipoImp4.Items.Add("VMC A RECUPERO TERMICO")
                cmbTipoImp4.Items.Add("VMC SENZA RECUPERO TERMICO")
                cmbTipoImp4.Items.Add("LAMPADE AD INCANDESCENZA")
                cmbTipoImp4.Items.Add("LAMPADE FLUORESCENTI")
                cmbTipoImp4.Items.Add("LAMPADE A LED")
                cmbTipoImp4.Items.Add("LAMPADE A SCARICA")
                cmbTipoImp4.Items.Add("ASCENSORE A FUNE")
                cmbTipoImp4.Items.Add("ASCENSORE IDRAULICO")
                cmbTipoImp4.Items.Add("SCALA MOBILE")
                cmbTipoImp4.Items.Add("MARCIAPIEDE MOBILE")
                cmbTipoImp4.Items.Add("ALTRO")
                cmbTipoImp4.SelectedIndex = it

                ' Combo 5 is rebuilt here but is swapped for the placeholder later when hot water
                ' is simulated.
                it = cmbTipoImp5.SelectedIndex
                cmbTipoImp5.Items.Clear()
                cmbTipoImp5.Items.Add("INDIVIDUALE - RADIATORI")
                cmbTipoImp5.Items.Add("INDIVIDUALE - PANNELLI RADIANTI")
                cmbTipoImp5.Items.Add("INDIVIDUALE - AEROTERMI")
                cmbTipoImp5.Items.Add("INDIVIDUALE - VENTILCONVETTORI")
                cmbTipoImp5.Items.Add("INDIVIDUALE - STUFE")
                cmbTipoImp5.Items.Add("INDIVIDUALE - ELETTRICO")
                cmbTipoImp5.Items.Add("INDIVIDUALE - MONO/MULTI SPLIT")
                cmbTipoImp5.Items.Add("INDIVIDUALE ALTRO")
                cmbTipoImp5.Items.Add("TELERISCALDAMENTO")
                cmbTipoImp5.Items.Add("TELERAFFRESCAMENTO")
                cmbTipoImp5.Items.Add("CENTRALIZZATO - COLONNE MONTANTI")
                cmbTipoImp5.Items.Add("CENTRALIZZATO - ZONE")
                cmbTipoImp5.Items.Add("CENTRALIZZATO - AEROTERMI")
                cmbTipoImp5.Items.Add("CENTRALIZZATO - VENTILCONVETTORI")
                cmbTipoImp5.Items.Add("CENTRALIZZATO - ALTRO")
                cmbTipoImp5.Items.Add("SCALDA ACQUA ELETTRICO")
                cmbTipoImp5.Items.Add("SCALDA ACQUA GAS")
                cmbTipoImp5.Items.Add("SOLARE TERMICO")
                cmbTipoImp5.Items.Add("SOLARE FOTOVOLTAICO")
                cmbTipoImp5.Items.Add("EOLICO")
                cmbTipoImp5.Items.Add("VMC A RECUPERO TERMICO")
                cmbTipoImp5.Items.Add("VMC SENZA RECUPERO TERMICO")
                cmbTipoImp5.Items.Add("LAMPADE AD INCANDESCENZA")
                cmbTipoImp5.Items.Add("LAMPADE FLUORESCENTI")
                cmbTipoImp5.Items.Add("LAMPADE A LED")
                cmbTipoImp5.Items.Add("LAMPADE A SCARICA")
                cmbTipoImp5.Items.Add("ASCENSORE A FUNE")
                cmbTipoImp5.Items.Add("ASCENSORE IDRAULICO")
                cmbTipoImp5.Items.Add("SCALA MOBILE")
                cmbTipoImp5.Items.Add("MARCIAPIEDE MOBILE")
                cmbTipoImp5.Items.Add("ALTRO")
                cmbTipoImp5.SelectedIndex = it

                ' Combos 6 to 12 are not touched again after their restore in this method.
                it = cmbTipoImp6.SelectedIndex
                cmbTipoImp6.Items.Clear()
                cmbTipoImp6.Items.Add("INDIVIDUALE - RADIATORI")
                cmbTipoImp6.Items.Add("INDIVIDUALE - PANNELLI RADIANTI")
                cmbTipoImp6.Items.Add("INDIVIDUALE - AEROTERMI")
                cmbTipoImp6.Items.Add("INDIVIDUALE - VENTILCONVETTORI")
                cmbTipoImp6.Items.Add("INDIVIDUALE - STUFE")
                cmbTipoImp6.Items.Add("INDIVIDUALE - ELETTRICO")
                cmbTipoImp6.Items.Add("INDIVIDUALE - MONO/MULTI SPLIT")
                cmbTipoImp6.Items.Add("INDIVIDUALE ALTRO")
                cmbTipoImp6.Items.Add("TELERISCALDAMENTO")
                cmbTipoImp6.Items.Add("TELERAFFRESCAMENTO")
                cmbTipoImp6.Items.Add("CENTRALIZZATO - COLONNE MONTANTI")
                cmbTipoImp6.Items.Add("CENTRALIZZATO - ZONE")
                cmbTipoImp6.Items.Add("CENTRALIZZATO - AEROTERMI")
                cmbTipoImp6.Items.Add("CENTRALIZZATO - VENTILCONVETTORI")
                cmbTipoImp6.Items.Add("CENTRALIZZATO - ALTRO")
                cmbTipoImp6.Items.Add("SCALDA ACQUA ELETTRICO")
                cmbTipoImp6.Items.Add("SCALDA ACQUA GAS")
                cmbTipoImp6.Items.Add("SOLARE TERMICO")
                cmbTipoImp6.Items.Add("SOLARE FOTOVOLTAICO")
                cmbTipoImp6.Items.Add("EOLICO")
                cmbTipoImp6.Items.Add("VMC A RECUPERO TERMICO")
                cmbTipoImp6.Items.Add("VMC SENZA RECUPERO TERMICO")
                cmbTipoImp6.Items.Add("LAMPADE AD INCANDESCENZA")
                cmbTipoImp6.Items.Add("LAMPADE FLUORESCENTI")
                cmbTipoImp6.Items.Add("LAMPADE A LED")
                cmbTipoImp6.Items.Add("LAMPADE A SCARICA")
                cmbTipoImp6.Items.Add("ASCENSORE A FUNE")
                cmbTipoImp6.Items.Add("ASCENSORE IDRAULICO")
                cmbTipoImp6.Items.Add("SCALA MOBILE")
                cmbTipoImp6.Items.Add("MARCIAPIEDE MOBILE")
                cmbTipoImp6.Items.Add("ALTRO")
                cmbTipoImp6.SelectedIndex = it

                ' Combo 7 keeps the index restored here for the rest of the call.
                it = cmbTipoImp7.SelectedIndex
                cmbTipoImp7.Items.Clear()
                cmbTipoImp7.Items.Add("INDIVIDUALE - RADIATORI")
                cmbTipoImp7.Items.Add("INDIVIDUALE - PANNELLI RADIANTI")
                cmbTipoImp7.Items.Add("INDIVIDUALE - AEROTERMI")
                cmbTipoImp7.Items.Add("INDIVIDUALE - VENTILCONVETTORI")
                cmbTipoImp7.Items.Add("INDIVIDUALE - STUFE")
                cmbTipoImp7.Items.Add("INDIVIDUALE - ELETTRICO")
                cmbTipoImp7.Items.Add("INDIVIDUALE - MONO/MULTI SPLIT")
                cmbTipoImp7.Items.Add("INDIVIDUALE ALTRO")
                cmbTipoImp7.Items.Add("TELERISCALDAMENTO")
                cmbTipoImp7.Items.Add("TELERAFFRESCAMENTO")
                cmbTipoImp7.Items.Add("CENTRALIZZATO - COLONNE MONTANTI")
                cmbTipoImp7.Items.Add("CENTRALIZZATO - ZONE")
                cmbTipoImp7.Items.Add("CENTRALIZZATO - AEROTERMI")
                cmbTipoImp7.Items.Add("CENTRALIZZATO - VENTILCONVETTORI")
                cmbTipoImp7.Items.Add("CENTRALIZZATO - ALTRO")
                cmbTipoImp7.Items.Add("SCALDA ACQUA ELETTRICO")
                cmbTipoImp7.Items.Add("SCALDA ACQUA GAS")
                cmbTipoImp7.Items.Add("SOLARE TERMICO")
                cmbTipoImp7.Items.Add("SOLARE FOTOVOLTAICO")
                cmbTipoImp7.Items.Add("EOLICO")
                cmbTipoImp7.Items.Add("VMC A RECUPERO TERMICO")
                cmbTipoImp7.Items.Add("VMC SENZA RECUPERO TERMICO")
                cmbTipoImp7.Items.Add("LAMPADE AD INCANDESCENZA")
                cmbTipoImp7.Items.Add("LAMPADE FLUORESCENTI")
                cmbTipoImp7.Items.Add("LAMPADE A LED")
                cmbTipoImp7.Items.Add("LAMPADE A SCARICA")
                cmbTipoImp7.Items.Add("ASCENSORE A FUNE")
                cmbTipoImp7.Items.Add("ASCENSORE IDRAULICO")
                cmbTipoImp7.Items.Add("SCALA MOBILE")
                cmbTipoImp7.Items.Add("MARCIAPIEDE MOBILE")
                cmbTipoImp7.Items.Add("ALTRO")
                cmbTipoImp7.SelectedIndex = it

                ' Combo 8 keeps the index restored here for the rest of the call.
                it = cmbTipoImp8.SelectedIndex
                cmbTipoImp8.Items.Clear()
                cmbTipoImp8.Items.Add("INDIVIDUALE - RADIATORI")
                cmbTipoImp8.Items.Add("INDIVIDUALE - PANNELLI RADIANTI")
                cmbTipoImp8.Items.Add("INDIVIDUALE - AEROTERMI")
                cmbTipoImp8.Items.Add("INDIVIDUALE - VENTILCONVETTORI")
                cmbTipoImp8.Items.Add("INDIVIDUALE - STUFE")
                cmbTipoImp8.Items.Add("INDIVIDUALE - ELETTRICO")
                cmbTipoImp8.Items.Add("INDIVIDUALE - MONO/MULTI SPLIT")
                cmbTipoImp8.Items.Add("INDIVIDUALE ALTRO")
                cmbTipoImp8.Items.Add("TELERISCALDAMENTO")
                cmbTipoImp8.Items.Add("TELERAFFRESCAMENTO")
                cmbTipoImp8.Items.Add("CENTRALIZZATO - COLONNE MONTANTI")
                cmbTipoImp8.Items.Add("CENTRALIZZATO - ZONE")
                cmbTipoImp8.Items.Add("CENTRALIZZATO - AEROTERMI")
                cmbTipoImp8.Items.Add("CENTRALIZZATO - VENTILCONVETTORI")
                cmbTipoImp8.Items.Add("CENTRALIZZATO - ALTRO")
                cmbTipoImp8.Items.Add("SCALDA ACQUA ELETTRICO")
                cmbTipoImp8.Items.Add("SCALDA ACQUA GAS")
                cmbTipoImp8.Items.Add("SOLARE TERMICO")
                cmbTipoImp8.Items.Add("SOLARE FOTOVOLTAICO")
                cmbTipoImp8.Items.Add("EOLICO")
                cmbTipoImp8.Items.Add("VMC A RECUPERO TERMICO")
                cmbTipoImp8.Items.Add("VMC SENZA RECUPERO TERMICO")
                cmbTipoImp8.Items.Add("LAMPADE AD INCANDESCENZA")
                cmbTipoImp8.Items.Add("LAMPADE FLUORESCENTI")
                cmbTipoImp8.Items.Add("LAMPADE A LED")
                cmbTipoImp8.Items.Add("LAMPADE A SCARICA")
                cmbTipoImp8.Items.Add("ASCENSORE A FUNE")
                cmbTipoImp8.Items.Add("ASCENSORE IDRAULICO")
                cmbTipoImp8.Items.Add("SCALA MOBILE")
                cmbTipoImp8.Items.Add("MARCIAPIEDE MOBILE")
                cmbTipoImp8.Items.Add("ALTRO")
                cmbTipoImp8.SelectedIndex = it

                ' Combo 9 keeps the index restored here for the rest of the call.
                it = cmbTipoImp9.SelectedIndex
                cmbTipoImp9.Items.Clear()
                cmbTipoImp9.Items.Add("INDIVIDUALE - RADIATORI")
                cmbTipoImp9.Items.Add("INDIVIDUALE - PANNELLI RADIANTI")
                cmbTipoImp9.Items.Add("INDIVIDUALE - AEROTERMI")
                cmbTipoImp9.Items.Add("INDIVIDUALE - VENTILCONVETTORI")
                cmbTipoImp9.Items.Add("INDIVIDUALE - STUFE")
                cmbTipoImp9.Items.Add("INDIVIDUALE - ELETTRICO")
                cmbTipoImp9.Items.Add("INDIVIDUALE - MONO/MULTI SPLIT")
                cmbTipoImp9.Items.Add("INDIVIDUALE ALTRO")
                cmbTipoImp9.Items.Add("TELERISCALDAMENTO")
                cmbTipoImp9.Items.Add("TELERAFFRESCAMENTO")
                cmbTipoImp9.Items.Add("CENTRALIZZATO - COLONNE MONTANTI")
                cmbTipoImp9.Items.Add("CENTRALIZZATO - ZONE")
                cmbTipoImp9.Items.Add("CENTRALIZZATO - AEROTERMI")
                cmbTipoImp9.Items.Add("CENTRALIZZATO - VENTILCONVETTORI")
                cmbTipoImp9.Items.Add("CENTRALIZZATO - ALTRO")
                cmbTipoImp9.Items.Add("SCALDA ACQUA ELETTRICO")
                cmbTipoImp9.Items.Add("SCALDA ACQUA GAS")
                cmbTipoImp9.Items.Add("SOLARE TERMICO")
                cmbTipoImp9.Items.Add("SOLARE FOTOVOLTAICO")
                cmbTipoImp9.Items.Add("EOLICO")
                cmbTipoImp9.Items.Add("VMC A RECUPERO TERMICO")
                cmbTipoImp9.Items.Add("VMC SENZA RECUPERO TERMICO")
                cmbTipoImp9.Items.Add("LAMPADE AD INCANDESCENZA")
                cmbTipoImp9.Items.Add("LAMPADE FLUORESCENTI")
                cmbTipoImp9.Items.Add("LAMPADE A LED")
                cmbTipoImp9.Items.Add("LAMPADE A SCARICA")
                cmbTipoImp9.Items.Add("ASCENSORE A FUNE")
                cmbTipoImp9.Items.Add("ASCENSORE IDRAULICO")
                cmbTipoImp9.Items.Add("SCALA MOBILE")
                cmbTipoImp9.Items.Add("MARCIAPIEDE MOBILE")
                cmbTipoImp9.Items.Add("ALTRO")
                cmbTipoImp9.SelectedIndex = it

                ' Combo 10 keeps the index restored here for the rest of the call.
                it = cmbTipoImp10.SelectedIndex
                cmbTipoImp10.Items.Clear()
                cmbTipoImp10.Items.Add("INDIVIDUALE - RADIATORI")
                cmbTipoImp10.Items.Add("INDIVIDUALE - PANNELLI RADIANTI")
                cmbTipoImp10.Items.Add("INDIVIDUALE - AEROTERMI")
                cmbTipoImp10.Items.Add("INDIVIDUALE - VENTILCONVETTORI")
                cmbTipoImp10.Items.Add("INDIVIDUALE - STUFE")
                cmbTipoImp10.Items.Add("INDIVIDUALE - ELETTRICO")
                cmbTipoImp10.Items.Add("INDIVIDUALE - MONO/MULTI SPLIT")
                cmbTipoImp10.Items.Add("INDIVIDUALE ALTRO")
                cmbTipoImp10.Items.Add("TELERISCALDAMENTO")
                cmbTipoImp10.Items.Add("TELERAFFRESCAMENTO")
                cmbTipoImp10.Items.Add("CENTRALIZZATO - COLONNE MONTANTI")
                cmbTipoImp10.Items.Add("CENTRALIZZATO - ZONE")
                cmbTipoImp10.Items.Add("CENTRALIZZATO - AEROTERMI")
                cmbTipoImp10.Items.Add("CENTRALIZZATO - VENTILCONVETTORI")
                cmbTipoImp10.Items.Add("CENTRALIZZATO - ALTRO")
                cmbTipoImp10.Items.Add("SCALDA ACQUA ELETTRICO")
                cmbTipoImp10.Items.Add("SCALDA ACQUA GAS")
                cmbTipoImp10.Items.Add("SOLARE TERMICO")
                cmbTipoImp10.Items.Add("SOLARE FOTOVOLTAICO")
                cmbTipoImp10.Items.Add("EOLICO")
                cmbTipoImp10.Items.Add("VMC A RECUPERO TERMICO")
                cmbTipoImp10.Items.Add("VMC SENZA RECUPERO TERMICO")
                cmbTipoImp10.Items.Add("LAMPADE AD INCANDESCENZA")
                cmbTipoImp10.Items.Add("LAMPADE FLUORESCENTI")
                cmbTipoImp10.Items.Add("LAMPADE A LED")
                cmbTipoImp10.Items.Add("LAMPADE A SCARICA")
                cmbTipoImp10.Items.Add("ASCENSORE A FUNE")
                cmbTipoImp10.Items.Add("ASCENSORE IDRAULICO")
                cmbTipoImp10.Items.Add("SCALA MOBILE")
                cmbTipoImp10.Items.Add("MARCIAPIEDE MOBILE")
                cmbTipoImp10.Items.Add("ALTRO")
                cmbTipoImp10.SelectedIndex = it

                ' Combo 11 keeps the index restored here for the rest of the call.
                it = cmbTipoImp11.SelectedIndex
                cmbTipoImp11.Items.Clear()
                cmbTipoImp11.Items.Add("INDIVIDUALE - RADIATORI")
                cmbTipoImp11.Items.Add("INDIVIDUALE - PANNELLI RADIANTI")
                cmbTipoImp11.Items.Add("INDIVIDUALE - AEROTERMI")
                cmbTipoImp11.Items.Add("INDIVIDUALE - VENTILCONVETTORI")
                cmbTipoImp11.Items.Add("INDIVIDUALE - STUFE")
                cmbTipoImp11.Items.Add("INDIVIDUALE - ELETTRICO")
                cmbTipoImp11.Items.Add("INDIVIDUALE - MONO/MULTI SPLIT")
                cmbTipoImp11.Items.Add("INDIVIDUALE ALTRO")
                cmbTipoImp11.Items.Add("TELERISCALDAMENTO")
                cmbTipoImp11.Items.Add("TELERAFFRESCAMENTO")
                cmbTipoImp11.Items.Add("CENTRALIZZATO - COLONNE MONTANTI")
                cmbTipoImp11.Items.Add("CENTRALIZZATO - ZONE")
                cmbTipoImp11.Items.Add("CENTRALIZZATO - AEROTERMI")
                cmbTipoImp11.Items.Add("CENTRALIZZATO - VENTILCONVETTORI")
                cmbTipoImp11.Items.Add("CENTRALIZZATO - ALTRO")
                cmbTipoImp11.Items.Add("SCALDA ACQUA ELETTRICO")
                cmbTipoImp11.Items.Add("SCALDA ACQUA GAS")
                cmbTipoImp11.Items.Add("SOLARE TERMICO")
                cmbTipoImp11.Items.Add("SOLARE FOTOVOLTAICO")
                cmbTipoImp11.Items.Add("EOLICO")
                cmbTipoImp11.Items.Add("VMC A RECUPERO TERMICO")
                cmbTipoImp11.Items.Add("VMC SENZA RECUPERO TERMICO")
                cmbTipoImp11.Items.Add("LAMPADE AD INCANDESCENZA")
                cmbTipoImp11.Items.Add("LAMPADE FLUORESCENTI")
                cmbTipoImp11.Items.Add("LAMPADE A LED")
                cmbTipoImp11.Items.Add("LAMPADE A SCARICA")
                cmbTipoImp11.Items.Add("ASCENSORE A FUNE")
                cmbTipoImp11.Items.Add("ASCENSORE IDRAULICO")
                cmbTipoImp11.Items.Add("SCALA MOBILE")
                cmbTipoImp11.Items.Add("MARCIAPIEDE MOBILE")
                cmbTipoImp11.Items.Add("ALTRO")
                cmbTipoImp11.SelectedIndex = it

                ' Combo 12 keeps the index restored here for the rest of the call.
                it = cmbTipoImp12.SelectedIndex
                cmbTipoImp12.Items.Clear()
                cmbTipoImp12.Items.Add("INDIVIDUALE - RADIATORI")
                cmbTipoImp12.Items.Add("INDIVIDUALE - PANNELLI RADIANTI")
                cmbTipoImp12.Items.Add("INDIVIDUALE - AEROTERMI")
                cmbTipoImp12.Items.Add("INDIVIDUALE - VENTILCONVETTORI")
                cmbTipoImp12.Items.Add("INDIVIDUALE - STUFE")
                cmbTipoImp12.Items.Add("INDIVIDUALE - ELETTRICO")
                cmbTipoImp12.Items.Add("INDIVIDUALE - MONO/MULTI SPLIT")
                cmbTipoImp12.Items.Add("INDIVIDUALE ALTRO")
                cmbTipoImp12.Items.Add("TELERISCALDAMENTO")
                cmbTipoImp12.Items.Add("TELERAFFRESCAMENTO")
                cmbTipoImp12.Items.Add("CENTRALIZZATO - COLONNE MONTANTI")
                cmbTipoImp12.Items.Add("CENTRALIZZATO - ZONE")
                cmbTipoImp12.Items.Add("CENTRALIZZATO - AEROTERMI")
                cmbTipoImp12.Items.Add("CENTRALIZZATO - VENTILCONVETTORI")
                cmbTipoImp12.Items.Add("CENTRALIZZATO - ALTRO")
                cmbTipoImp12.Items.Add("SCALDA ACQUA ELETTRICO")
                cmbTipoImp12.Items.Add("SCALDA ACQUA GAS")
                cmbTipoImp12.Items.Add("SOLARE TERMICO")
                cmbTipoImp12.Items.Add("SOLARE FOTOVOLTAICO")
                cmbTipoImp12.Items.Add("EOLICO")
                cmbTipoImp12.Items.Add("VMC A RECUPERO TERMICO")
                cmbTipoImp12.Items.Add("VMC SENZA RECUPERO TERMICO")
                cmbTipoImp12.Items.Add("LAMPADE AD INCANDESCENZA")
                cmbTipoImp12.Items.Add("LAMPADE FLUORESCENTI")
                cmbTipoImp12.Items.Add("LAMPADE A LED")
                cmbTipoImp12.Items.Add("LAMPADE A SCARICA")
                cmbTipoImp12.Items.Add("ASCENSORE A FUNE")
                cmbTipoImp12.Items.Add("ASCENSORE IDRAULICO")
                cmbTipoImp12.Items.Add("SCALA MOBILE")
                cmbTipoImp12.Items.Add("MARCIAPIEDE MOBILE")
                cmbTipoImp12.Items.Add("ALTRO")
                cmbTipoImp12.SelectedIndex = it

            Else
                ' National list of 32 entries. The same read-before-Clear, restore-by-position
                ' rule holds for each of the twelve combos, so the item order must stay as it is.
                it = cmbTipoImp1.SelectedIndex
                cmbTipoImp1.Items.Clear()
                ' Index 0 is Caldaia standard and index 31, the last, is Altro. Heat pumps occupy
                ' indices 4 to 15, grouped by drive (electric 4 to 7, absorption 8 to 11,
                ' endothermic engine 12 to 15) and then by source and sink.
                cmbTipoImp1.Items.Add("Caldaia standard")
                cmbTipoImp1.Items.Add("Caldaia a condensazione")
                cmbTipoImp1.Items.Add("Stufa o caminetto")
                cmbTipoImp1.Items.Add("Riscaldamento elettrico")
                cmbTipoImp1.Items.Add("HP elettrica aria-aria")
                cmbTipoImp1.Items.Add("HP elettrica aria-acqua")
                cmbTipoImp1.Items.Add("HP elettrica acqua-aria")
                cmbTipoImp1.Items.Add("HP elettrica acqua-acqua")
                cmbTipoImp1.Items.Add("HP ad assorbimento aria-aria")
                cmbTipoImp1.Items.Add("HP ad assorbimento aria-acqua")
                cmbTipoImp1.Items.Add("HP ad assorbimento acqua-aria")
                cmbTipoImp1.Items.Add("HP ad assorbimento acqua-acqua")
                cmbTipoImp1.Items.Add("HP a motore endotermico aria-aria")
                cmbTipoImp1.Items.Add("HP a motore endotermico aria-acqua")
                cmbTipoImp1.Items.Add("HP a motore endotermico acqua-aria")
                cmbTipoImp1.Items.Add("HP a motore endotermico acqua-acqua")
                ' Generation entries follow at 16 to 20: solar thermal, photovoltaic, cogenerator,
                ' district heating and wind.
                cmbTipoImp1.Items.Add("Impianto solare termico")
                cmbTipoImp1.Items.Add("Impianto fotovoltaico")
                cmbTipoImp1.Items.Add("Cogeneratore")
                cmbTipoImp1.Items.Add("Teleriscaldamento")
                cmbTipoImp1.Items.Add("Eolico")
                ' Ventilatori is index 21. Lamp types take 22 to 25, lifts and moving stairs or
                ' walkways 26 to 30, and Altro is 31.
                cmbTipoImp1.Items.Add("Ventilatori")
                cmbTipoImp1.Items.Add("Lampade ad incandescenza")
                cmbTipoImp1.Items.Add("Lampade fluorescenti")
                cmbTipoImp1.Items.Add("Lampade a led")
                cmbTipoImp1.Items.Add("Lampade a scarica")
                cmbTipoImp1.Items.Add("Ascensore a motore elettrico a fune con contrappeso")
                cmbTipoImp1.Items.Add("Ascensore a motore elettrico a fune con argano agganciato")
                cmbTipoImp1.Items.Add("Ascensore idraulico")
                cmbTipoImp1.Items.Add("Scala mobile")
                cmbTipoImp1.Items.Add("Marciapiede mobile")
                cmbTipoImp1.Items.Add("Altro")
                ' The simulated-heating placeholder may still replace this restored selection on
                ' combo 1 later in the call.
                cmbTipoImp1.SelectedIndex = it

                ' Combo 2 is the one that loses its selection, but keeps these items, when heating
                ' is simulated.
                it = cmbTipoImp2.SelectedIndex
                cmbTipoImp2.Items.Clear()
                cmbTipoImp2.Items.Add("Caldaia standard")
                cmbTipoImp2.Items.Add("Caldaia a condensazione")
                cmbTipoImp2.Items.Add("Stufa o caminetto")
                cmbTipoImp2.Items.Add("Riscaldamento elettrico")
                cmbTipoImp2.Items.Add("HP elettrica aria-aria")
                cmbTipoImp2.Items.Add("HP elettrica aria-acqua")
                cmbTipoImp2.Items.Add("HP elettrica acqua-aria")
                cmbTipoImp2.Items.Add("HP elettrica acqua-acqua")
                cmbTipoImp2.Items.Add("HP ad assorbimento aria-aria")
                cmbTipoImp2.Items.Add("HP ad assorbimento aria-acqua")
                cmbTipoImp2.Items.Add("HP ad assorbimento acqua-aria")
                cmbTipoImp2.Items.Add("HP ad assorbimento acqua-acqua")
                cmbTipoImp2.Items.Add("HP a motore endotermico aria-aria")
                cmbTipoImp2.Items.Add("HP a motore endotermico aria-acqua")
                cmbTipoImp2.Items.Add("HP a motore endotermico acqua-aria")
                cmbTipoImp2.Items.Add("HP a motore endotermico acqua-acqua")
                cmbTipoImp2.Items.Add("Impianto solare termico")
                cmbTipoImp2.Items.Add("Impianto fotovoltaico")
                cmbTipoImp2.Items.Add("Cogeneratore")
                cmbTipoImp2.Items.Add("Teleriscaldamento")
                cmbTipoImp2.Items.Add("Eolico")
                cmbTipoImp2.Items.Add("Ventilatori")
                cmbTipoImp2.Items.Add("Lampade ad incandescenza")
                cmbTipoImp2.Items.Add("Lampade fluorescenti")
                cmbTipoImp2.Items.Add("Lampade a led")
                cmbTipoImp2.Items.Add("Lampade a scarica")
                cmbTipoImp2.Items.Add("Ascensore a motore elettrico a fune con contrappeso")
                cmbTipoImp2.Items.Add("Ascensore a motore elettrico a fune con argano agganciato")
                cmbTipoImp2.Items.Add("Ascensore idraulico")
                cmbTipoImp2.Items.Add("Scala mobile")
                cmbTipoImp2.Items.Add("Marciapiede mobile")
                cmbTipoImp2.Items.Add("Altro")
                cmbTipoImp2.SelectedIndex = it

                ' Combo 3 is not touched again after this restore.
                it = cmbTipoImp3.SelectedIndex
                cmbTipoImp3.Items.Clear()
                cmbTipoImp3.Items.Add("Caldaia standard")
                cmbTipoImp3.Items.Add("Caldaia a condensazione")
                cmbTipoImp3.Items.Add("Stufa o caminetto")
                cmbTipoImp3.Items.Add("Riscaldamento elettrico")
                cmbTipoImp3.Items.Add("HP elettrica aria-aria")
                cmbTipoImp3.Items.Add("HP elettrica aria-acqua")
                cmbTipoImp3.Items.Add("HP elettrica acqua-aria")
                cmbTipoImp3.Items.Add("HP elettrica acqua-acqua")
                cmbTipoImp3.Items.Add("HP ad assorbimento aria-aria")
                cmbTipoImp3.Items.Add("HP ad assorbimento aria-acqua")
                cmbTipoImp3.Items.Add("HP ad assorbimento acqua-aria")
                cmbTipoImp3.Items.Add("HP ad assorbimento acqua-acqua")
                cmbTipoImp3.Items.Add("HP a motore endotermico aria-aria")
                cmbTipoImp3.Items.Add("HP a motore endotermico aria-acqua")
                cmbTipoImp3.Items.Add("HP a motore endotermico acqua-aria")
                cmbTipoImp3.Items.Add("HP a motore endotermico acqua-acqua")
                cmbTipoImp3.Items.Add("Impianto solare termico")
                cmbTipoImp3.Items.Add("Impianto fotovoltaico")
                cmbTipoImp3.Items.Add("Cogeneratore")
                cmbTipoImp3.Items.Add("Teleriscaldamento")
                cmbTipoImp3.Items.Add("Eolico")
                cmbTipoImp3.Items.Add("Ventilatori")
                cmbTipoImp3.Items.Add("Lampade ad incandescenza")
                cmbTipoImp3.Items.Add("Lampade fluorescenti")
                cmbTipoImp3.Items.Add("Lampade a led")
                cmbTipoImp3.Items.Add("Lampade a scarica")
                cmbTipoImp3.Items.Add("Ascensore a motore elettrico a fune con contrappeso")
                cmbTipoImp3.Items.Add("Ascensore a motore elettrico a fune con argano agganciato")
                cmbTipoImp3.Items.Add("Ascensore idraulico")
                cmbTipoImp3.Items.Add("Scala mobile")
                cmbTipoImp3.Items.Add("Marciapiede mobile")
                cmbTipoImp3.Items.Add("Altro")
                cmbTipoImp3.SelectedIndex = it

                ' Combo 4 is not touched again after this restore.
                it = cmbTipoImp4.SelectedIndex
                cmbTipoImp4.Items.Clear()
                cmbTipoImp4.Items.Add("Caldaia standard")
                cmbTipoImp4.Items.Add("Caldaia a condensazione")
                cmbTipoImp4.Items.Add("Stufa o caminetto")
                cmbTipoImp4.Items.Add("Riscaldamento elettrico")
                cmbTipoImp4.Items.Add("HP elettrica aria-aria")
                cmbTipoImp4.Items.Add("HP elettrica aria-acqua")
                cmbTipoImp4.Items.Add("HP elettrica acqua-aria")
                cmbTipoImp4.Items.Add("HP elettrica acqua-acqua")
                cmbTipoImp4.Items.Add("HP ad assorbimento aria-aria")
                cmbTipoImp4.Items.Add("HP ad assorbimento aria-acqua")
                cmbTipoImp4.Items.Add("HP ad assorbimento acqua-aria")
                cmbTipoImp4.Items.Add("HP ad assorbimento acqua-acqua")
                cmbTipoImp4.Items.Add("HP a motore endotermico aria-aria")
                cmbTipoImp4.Items.Add("HP a motore endotermico aria-acqua")
                cmbTipoImp4.Items.Add("HP a motore endotermico acqua-aria")
                cmbTipoImp4.Items.Add("HP a motore endotermico acqua-acqua")
                cmbTipoImp4.Items.Add("Impianto solare termico")
                cmbTipoImp4.Items.Add("Impianto fotovoltaico")
                cmbTipoImp4.Items.Add("Cogeneratore")
                cmbTipoImp4.Items.Add("Teleriscaldamento")
                cmbTipoImp4.Items.Add("Eolico")
                cmbTipoImp4.Items.Add("Ventilatori")
                cmbTipoImp4.Items.Add("Lampade ad incandescenza")
                cmbTipoImp4.Items.Add("Lampade fluorescenti")
                cmbTipoImp4.Items.Add("Lampade a led")
                cmbTipoImp4.Items.Add("Lampade a scarica")
                cmbTipoImp4.Items.Add("Ascensore a motore elettrico a fune con contrappeso")
                cmbTipoImp4.Items.Add("Ascensore a motore elettrico a fune con argano agganciato")
                cmbTipoImp4.Items.Add("Ascensore idraulico")
                cmbTipoImp4.Items.Add("Scala mobile")
                cmbTipoImp4.Items.Add("Marciapiede mobile")
                cmbTipoImp4.Items.Add("Altro")
                cmbTipoImp4.SelectedIndex = it

                ' Combo 5 may later be replaced by the placeholder when hot water is simulated.
                it = cmbTipoImp5.SelectedIndex
                cmbTipoImp5.Items.Clear()
                cmbTipoImp5.Items.Add("Caldaia standard")
                cmbTipoImp5.Items.Add("Caldaia a condensazione")
                cmbTipoImp5.Items.Add("Stufa o caminetto")
                cmbTipoImp5.Items.Add("Riscaldamento elettrico")
                cmbTipoImp5.Items.Add("HP elettrica aria-aria")
                cmbTipoImp5.Items.Add("HP elettrica aria-acqua")
                cmbTipoImp5.Items.Add("HP elettrica acqua-aria")
                cmbTipoImp5.Items.Add("HP elettrica acqua-acqua")
                cmbTipoImp5.Items.Add("HP ad assorbimento aria-aria")
                cmbTipoImp5.Items.Add("HP ad assorbimento aria-acqua")
                cmbTipoImp5.Items.Add("HP ad assorbimento acqua-aria")
                cmbTipoImp5.Items.Add("HP ad assorbimento acqua-acqua")
                cmbTipoImp5.Items.Add("HP a motore endotermico aria-aria")
                cmbTipoImp5.Items.Add("HP a motore endotermico aria-acqua")
                cmbTipoImp5.Items.Add("HP a motore endotermico acqua-aria")
                cmbTipoImp5.Items.Add("HP a motore endotermico acqua-acqua")
                cmbTipoImp5.Items.Add("Impianto solare termico")
                cmbTipoImp5.Items.Add("Impianto fotovoltaico")
                cmbTipoImp5.Items.Add("Cogeneratore")
                cmbTipoImp5.Items.Add("Teleriscaldamento")
                cmbTipoImp5.Items.Add("Eolico")
                cmbTipoImp5.Items.Add("Ventilatori")
                cmbTipoImp5.Items.Add("Lampade ad incandescenza")
                cmbTipoImp5.Items.Add("Lampade fluorescenti")
                cmbTipoImp5.Items.Add("Lampade a led")
                cmbTipoImp5.Items.Add("Lampade a scarica")
                cmbTipoImp5.Items.Add("Ascensore a motore elettrico a fune con contrappeso")
                cmbTipoImp5.Items.Add("Ascensore a motore elettrico a fune con argano agganciato")
                cmbTipoImp5.Items.Add("Ascensore idraulico")
                cmbTipoImp5.Items.Add("Scala mobile")
                cmbTipoImp5.Items.Add("Marciapiede mobile")
                cmbTipoImp5.Items.Add("Altro")
                cmbTipoImp5.SelectedIndex = it

                ' Combos 6 to 12 keep the index restored here for the rest of the call.
                it = cmbTipoImp6.SelectedIndex
                cmbTipoImp6.Items.Clear()
                cmbTipoImp6.Items.Add("Caldaia standard")
                cmbTipoImp6.Items.Add("Caldaia a condensazione")
                cmbTipoImp6.Items.Add("Stufa o caminetto")
                cmbTipoImp6.Items.Add("Riscaldamento elettrico")
                cmbTipoImp6.Items.Add("HP elettrica aria-aria")
                cmbTipoImp6.Items.Add("HP elettrica aria-acqua")
                cmbTipoImp6.Items.Add("HP elettrica acqua-aria")
                cmbTipoImp6.Items.Add("HP elettrica acqua-acqua")
                cmbTipoImp6.Items.Add("HP ad assorbimento aria-aria")
                cmbTipoImp6.Items.Add("HP ad assorbimento aria-acqua")
                cmbTipoImp6.Items.Add("HP ad assorbimento acqua-aria")
                cmbTipoImp6.Items.Add("HP ad assorbimento acqua-acqua")
                cmbTipoImp6.Items.Add("HP a motore endotermico aria-aria")
                cmbTipoImp6.Items.Add("HP a motore endotermico aria-acqua")
                cmbTipoImp6.Items.Add("HP a motore endotermico acqua-aria")
                cmbTipoImp6.Items.Add("HP a motore endotermico acqua-acqua")
                cmbTipoImp6.Items.Add("Impianto solare termico")
                cmbTipoImp6.Items.Add("Impianto fotovoltaico")
                cmbTipoImp6.Items.Add("Cogeneratore")
                cmbTipoImp6.Items.Add("Teleriscaldamento")
                cmbTipoImp6.Items.Add("Eolico")
                cmbTipoImp6.Items.Add("Ventilatori")
                cmbTipoImp6.Items.Add("Lampade ad incandescenza")
                cmbTipoImp6.Items.Add("Lampade fluorescenti")
                cmbTipoImp6.Items.Add("Lampade a led")
                cmbTipoImp6.Items.Add("Lampade a scarica")
                cmbTipoImp6.Items.Add("Ascensore a motore elettrico a fune con contrappeso")
                cmbTipoImp6.Items.Add("Ascensore a motore elettrico a fune con argano agganciato")
                cmbTipoImp6.Items.Add("Ascensore idraulico")
                cmbTipoImp6.Items.Add("Scala mobile")
                cmbTipoImp6.Items.Add("Marciapiede mobile")
                cmbTipoImp6.Items.Add("Altro")
                cmbTipoImp6.SelectedIndex = it

                ' Combo 7 keeps this restored index.
                it = cmbTipoImp7.SelectedIndex
                cmbTipoImp7.Items.Clear()
                cmbTipoImp7.Items.Add("Caldaia standard")
                cmbTipoImp7.Items.Add("Caldaia a condensazione")
                cmbTipoImp7.Items.Add("Stufa o caminetto")
                cmbTipoImp7.Items.Add("Riscaldamento elettrico")
                cmbTipoImp7.Items.Add("HP elettrica aria-aria")
                cmbTipoImp7.Items.Add("HP elettrica aria-acqua")
                cmbTipoImp7.Items.Add("HP elettrica acqua-aria")
                cmbTipoImp7.Items.Add("HP elettrica acqua-acqua")
                cmbTipoImp7.Items.Add("HP ad assorbimento aria-aria")
                cmbTipoImp7.Items.Add("HP ad assorbimento aria-acqua")
                cmbTipoImp7.Items.Add("HP ad assorbimento acqua-aria")
                cmbTipoImp7.Items.Add("HP ad assorbimento acqua-acqua")
                cmbTipoImp7.Items.Add("HP a motore endotermico aria-aria")
                cmbTipoImp7.Items.Add("HP a motore endotermico aria-acqua")
                cmbTipoImp7.Items.Add("HP a motore endotermico acqua-aria")
                cmbTipoImp7.Items.Add("HP a motore endotermico acqua-acqua")
                cmbTipoImp7.Items.Add("Impianto solare termico")
                cmbTipoImp7.Items.Add("Impianto fotovoltaico")
                cmbTipoImp7.Items.Add("Cogeneratore")
                cmbTipoImp7.Items.Add("Teleriscaldamento")
                cmbTipoImp7.Items.Add("Eolico")
                cmbTipoImp7.Items.Add("Ventilatori")
                cmbTipoImp7.Items.Add("Lampade ad incandescenza")
                cmbTipoImp7.Items.Add("Lampade fluorescenti")
                cmbTipoImp7.Items.Add("Lampade a led")
                cmbTipoImp7.Items.Add("Lampade a scarica")
                cmbTipoImp7.Items.Add("Ascensore a motore elettrico a fune con contrappeso")
                cmbTipoImp7.Items.Add("Ascensore a motore elettrico a fune con argano agganciato")
                cmbTipoImp7.Items.Add("Ascensore idraulico")
                cmbTipoImp7.Items.Add("Scala mobile")
                cmbTipoImp7.Items.Add("Marciapiede mobile")
                cmbTipoImp7.Items.Add("Altro")
                cmbTipoImp7.SelectedIndex = it

                ' Combo 8 keeps this restored index.
                it = cmbTipoImp8.SelectedIndex
                cmbTipoImp8.Items.Clear()
                cmbTipoImp8.Items.Add("Caldaia standard")
                cmbTipoImp8.Items.Add("Caldaia a condensazione")
                cmbTipoImp8.Items.Add("Stufa o caminetto")
                cmbTipoImp8.Items.Add("Riscaldamento elettrico")
                cmbTipoImp8.Items.Add("HP elettrica aria-aria")
                cmbTipoImp8.Items.Add("HP elettrica aria-acqua")
                cmbTipoImp8.Items.Add("HP elettrica acqua-aria")
                cmbTipoImp8.Items.Add("HP elettrica acqua-acqua")
                cmbTipoImp8.Items.Add("HP ad assorbimento aria-aria")
                cmbTipoImp8.Items.Add("HP ad assorbimento aria-acqua")
                cmbTipoImp8.Items.Add("HP ad assorbimento acqua-aria")
                cmbTipoImp8.Items.Add("HP ad assorbimento acqua-acqua")
                cmbTipoImp8.Items.Add("HP a motore endotermico aria-aria")
                cmbTipoImp8.Items.Add("HP a motore endotermico aria-acqua")
                cmbTipoImp8.Items.Add("HP a motore endotermico acqua-aria")
                cmbTipoImp8.Items.Add("HP a motore endotermico acqua-acqua")
                cmbTipoImp8.Items.Add("Impianto solare termico")
                cmbTipoImp8.Items.Add("Impianto fotovoltaico")
                cmbTipoImp8.Items.Add("Cogeneratore")
                cmbTipoImp8.Items.Add("Teleriscaldamento")
                cmbTipoImp8.Items.Add("Eolico")
                cmbTipoImp8.Items.Add("Ventilatori")
                cmbTipoImp8.Items.Add("Lampade ad incandescenza")
                cmbTipoImp8.Items.Add("Lampade fluorescenti")
                cmbTipoImp8.Items.Add("Lampade a led")
                cmbTipoImp8.Items.Add("Lampade a scarica")
                cmbTipoImp8.Items.Add("Ascensore a motore elettrico a fune con contrappeso")
                cmbTipoImp8.Items.Add("Ascensore a motore elettrico a fune con argano agganciato")
                cmbTipoImp8.Items.Add("Ascensore idraulico")
                cmbTipoImp8.Items.Add("Scala mobile")
                cmbTipoImp8.Items.Add("Marciapiede mobile")
                cmbTipoImp8.Items.Add("Altro")
                cmbTipoImp8.SelectedIndex = it

                ' Combo 9 keeps this restored index.
                it = cmbTipoImp9.SelectedIndex
                cmbTipoImp9.Items.Clear()
                cmbTipoImp9.Items.Add("Caldaia standard")
                cmbTipoImp9.Items.Add("Caldaia a condensazione")
                cmbTipoImp9.Items.Add("Stufa o caminetto")
                cmbTipoImp9.Items.Add("Riscaldamento elettrico")
                cmbTipoImp9.Items.Add("HP elettrica aria-aria")
                cmbTipoImp9.Items.Add("HP elettrica aria-acqua")
                cmbTipoImp9.Items.Add("HP elettrica acqua-aria")
                cmbTipoImp9.Items.Add("HP elettrica acqua-acqua")
                cmbTipoImp9.Items.Add("HP ad assorbimento aria-aria")
                cmbTipoImp9.Items.Add("HP ad assorbimento aria-acqua")
                cmbTipoImp9.Items.Add("HP ad assorbimento acqua-aria")
                cmbTipoImp9.Items.Add("HP ad assorbimento acqua-acqua")
                cmbTipoImp9.Items.Add("HP a motore endotermico aria-aria")
                cmbTipoImp9.Items.Add("HP a motore endotermico aria-acqua")
                cmbTipoImp9.Items.Add("HP a motore endotermico acqua-aria")
                cmbTipoImp9.Items.Add("HP a motore endotermico acqua-acqua")
                cmbTipoImp9.Items.Add("Impianto solare termico")
                cmbTipoImp9.Items.Add("Impianto fotovoltaico")
                cmbTipoImp9.Items.Add("Cogeneratore")
                cmbTipoImp9.Items.Add("Teleriscaldamento")
                cmbTipoImp9.Items.Add("Eolico")
                cmbTipoImp9.Items.Add("Ventilatori")
                cmbTipoImp9.Items.Add("Lampade ad incandescenza")
                cmbTipoImp9.Items.Add("Lampade fluorescenti")
                cmbTipoImp9.Items.Add("Lampade a led")
                cmbTipoImp9.Items.Add("Lampade a scarica")
                cmbTipoImp9.Items.Add("Ascensore a motore elettrico a fune con contrappeso")
                cmbTipoImp9.Items.Add("Ascensore a motore elettrico a fune con argano agganciato")
                cmbTipoImp9.Items.Add("Ascensore idraulico")
                cmbTipoImp9.Items.Add("Scala mobile")
                cmbTipoImp9.Items.Add("Marciapiede mobile")
                cmbTipoImp9.Items.Add("Altro")
                cmbTipoImp9.SelectedIndex = it

                ' Combo 10 keeps this restored index.
                it = cmbTipoImp10.SelectedIndex
                cmbTipoImp10.Items.Clear()
                cmbTipoImp10.Items.Add("Caldaia standard")
                cmbTipoImp10.Items.Add("Caldaia a condensazione")
                cmbTipoImp10.Items.Add("Stufa o caminetto")
                cmbTipoImp10.Items.Add("Riscaldamento elettrico")
                cmbTipoImp10.Items.Add("HP elettrica aria-aria")
                cmbTipoImp10.Items.Add("HP elettrica aria-acqua")
                cmbTipoImp10.Items.Add("HP elettrica acqua-aria")
                cmbTipoImp10.Items.Add("HP elettrica acqua-acqua")
                cmbTipoImp10.Items.Add("HP ad assorbimento aria-aria")
                cmbTipoImp10.Items.Add("HP ad assorbimento aria-acqua")
                cmbTipoImp10.Items.Add("HP ad assorbimento acqua-aria")
                cmbTipoImp10.Items.Add("HP ad assorbimento acqua-acqua")
                cmbTipoImp10.Items.Add("HP a motore endotermico aria-aria")
                cmbTipoImp10.Items.Add("HP a motore endotermico aria-acqua")
                cmbTipoImp10.Items.Add("HP a motore endotermico acqua-aria")
                cmbTipoImp10.Items.Add("HP a motore endotermico acqua-acqua")
                cmbTipoImp10.Items.Add("Impianto solare termico")
                cmbTipoImp10.Items.Add("Impianto fotovoltaico")
                cmbTipoImp10.Items.Add("Cogeneratore")
                cmbTipoImp10.Items.Add("Teleriscaldamento")
                cmbTipoImp10.Items.Add("Eolico")
                cmbTipoImp10.Items.Add("Ventilatori")
                cmbTipoImp10.Items.Add("Lampade ad incandescenza")
                cmbTipoImp10.Items.Add("Lampade fluorescenti")
                cmbTipoImp10.Items.Add("Lampade a led")
                cmbTipoImp10.Items.Add("Lampade a scarica")
                cmbTipoImp10.Items.Add("Ascensore a motore elettrico a fune con contrappeso")
                cmbTipoImp10.Items.Add("Ascensore a motore elettrico a fune con argano agganciato")
                cmbTipoImp10.Items.Add("Ascensore idraulico")
                cmbTipoImp10.Items.Add("Scala mobile")
                cmbTipoImp10.Items.Add("Marciapiede mobile")
                cmbTipoImp10.Items.Add("Altro")
                cmbTipoImp10.SelectedIndex = it

                ' Combo 11 keeps this restored index.
                it = cmbTipoImp11.SelectedIndex
                cmbTipoImp11.Items.Clear()
                cmbTipoImp11.Items.Add("Caldaia standard")
                cmbTipoImp11.Items.Add("Caldaia a condensazione")
                cmbTipoImp11.Items.Add("Stufa o caminetto")
                cmbTipoImp11.Items.Add("Riscaldamento elettrico")
                cmbTipoImp11.Items.Add("HP elettrica aria-aria")
                cmbTipoImp11.Items.Add("HP elettrica aria-acqua")
                cmbTipoImp11.Items.Add("HP elettrica acqua-aria")
                cmbTipoImp11.Items.Add("HP elettrica acqua-acqua")
                cmbTipoImp11.Items.Add("HP ad assorbimento aria-aria")
                cmbTipoImp11.Items.Add("HP ad assorbimento aria-acqua")
                cmbTipoImp11.Items.Add("HP ad assorbimento acqua-aria")
                cmbTipoImp11.Items.Add("HP ad assorbimento acqua-acqua")
                cmbTipoImp11.Items.Add("HP a motore endotermico aria-aria")
                cmbTipoImp11.Items.Add("HP a motore endotermico aria-acqua")
                cmbTipoImp11.Items.Add("HP a motore endotermico acqua-aria")
                cmbTipoImp11.Items.Add("HP a motore endotermico acqua-acqua")
                cmbTipoImp11.Items.Add("Impianto solare termico")
                cmbTipoImp11.Items.Add("Impianto fotovoltaico")
                cmbTipoImp11.Items.Add("Cogeneratore")
                cmbTipoImp11.Items.Add("Teleriscaldamento")
                cmbTipoImp11.Items.Add("Eolico")
                cmbTipoImp11.Items.Add("Ventilatori")
                cmbTipoImp11.Items.Add("Lampade ad incandescenza")
                cmbTipoImp11.Items.Add("Lampade fluorescenti")
                cmbTipoImp11.Items.Add("Lampade a led")
                cmbTipoImp11.Items.Add("Lampade a scarica")
                cmbTipoImp11.Items.Add("Ascensore a motore elettrico a fune con contrappeso")
                cmbTipoImp11.Items.Add("Ascensore a motore elettrico a fune con argano agganciato")
                cmbTipoImp11.Items.Add("Ascensore idraulico")
                cmbTipoImp11.Items.Add("Scala mobile")
                cmbTipoImp11.Items.Add("Marciapiede mobile")
                cmbTipoImp11.Items.Add("Altro")
                cmbTipoImp11.SelectedIndex = it

                ' Combo 12 keeps this restored index.
                it = cmbTipoImp12.SelectedIndex
                cmbTipoImp12.Items.Clear()
                cmbTipoImp12.Items.Add("Caldaia standard")
                cmbTipoImp12.Items.Add("Caldaia a condensazione")
                cmbTipoImp12.Items.Add("Stufa o caminetto")
                cmbTipoImp12.Items.Add("Riscaldamento elettrico")
                cmbTipoImp12.Items.Add("HP elettrica aria-aria")
                cmbTipoImp12.Items.Add("HP elettrica aria-acqua")
                cmbTipoImp12.Items.Add("HP elettrica acqua-aria")
                cmbTipoImp12.Items.Add("HP elettrica acqua-acqua")
                cmbTipoImp12.Items.Add("HP ad assorbimento aria-aria")
                cmbTipoImp12.Items.Add("HP ad assorbimento aria-acqua")
                cmbTipoImp12.Items.Add("HP ad assorbimento acqua-aria")
                cmbTipoImp12.Items.Add("HP ad assorbimento acqua-acqua")
                cmbTipoImp12.Items.Add("HP a motore endotermico aria-aria")
                cmbTipoImp12.Items.Add("HP a motore endotermico aria-acqua")
                cmbTipoImp12.Items.Add("HP a motore endotermico acqua-aria")
                cmbTipoImp12.Items.Add("HP a motore endotermico acqua-acqua")
                cmbTipoImp12.Items.Add("Impianto solare termico")
                cmbTipoImp12.Items.Add("Impianto fotovoltaico")
                cmbTipoImp12.Items.Add("Cogeneratore")
                cmbTipoImp12.Items.Add("Teleriscaldamento")
                cmbTipoImp12.Items.Add("Eolico")
                cmbTipoImp12.Items.Add("Ventilatori")
                cmbTipoImp12.Items.Add("Lampade ad incandescenza")
                cmbTipoImp12.Items.Add("Lampade fluorescenti")
                cmbTipoImp12.Items.Add("Lampade a led")
                cmbTipoImp12.Items.Add("Lampade a scarica")
                cmbTipoImp12.Items.Add("Ascensore a motore elettrico a fune con contrappeso")
                cmbTipoImp12.Items.Add("Ascensore a motore elettrico a fune con argano agganciato")
                cmbTipoImp12.Items.Add("Ascensore idraulico")
                cmbTipoImp12.Items.Add("Scala mobile")
                cmbTipoImp12.Items.Add("Marciapiede mobile")
                cmbTipoImp12.Items.Add("Altro")
                cmbTipoImp12.SelectedIndex = it
            End If


            ' *****AGGIORNAMENTO DESTINAZIONI D'USO
            If mGlobalFunctions.LoadNum(XMLValueFromPath(xnEPElemento, "Destinazione_Uso|Codice")) <= 1 Then
                ' Codes up to 1 get fixed residential labels. Exactly 1 gives the E1 (1)bis text,
                ' and any lower code, 0 or negative, gives the plain E1 (1) text. Codes above 1,
                ' including fractional ones such as 1.5, show the Descrizione from the node.
                If mGlobalFunctions.LoadNum(XMLValueFromPath(xnEPElemento, "Destinazione_Uso|Codice")) = 1 Then
                    lblDestUso.Text = "E1 (1)bis - collegi, luoghi di ricovero, case di pena, caserme, conventi"
                Else
                    lblDestUso.Text = "E1 (1) - abitazioni adibite a residenza con carattere continuativo"
                End If
            Else
                ' For codes above 1 the label shows the Descrizione exactly as the results node
                ' holds it, with no code prefix added.
                lblDestUso.Text = XMLValueFromPath(xnEPElemento, "Destinazione_Uso|Descrizione")
            End If

            ' The numeric code is stored next to the text, including codes 0 and 1 whose text is
            ' fixed above.
            lblDestUsoIndex.Content = mGlobalFunctions.LoadNum(XMLValueFromPath(xnEPElemento, "Destinazione_Uso|Codice"))

            '*** FOTO DA AGGIORNARE
            caricaFotoEdificioDaAggiorna()
            ' Cleared before loading, so a project without an immagine node, or a failed write,
            ' shows no photo instead of the previous one.
            imgFoto.Source = Nothing
            ' The photo node comes from its own module-level document. The read does not depend on
            ' sezione, so building and zone views show the same photo.
            xnImmagineEdificio = XMLPointerToPath(xmlImmagineEdificio, "immagine")
            If xnImmagineEdificio IsNot Nothing Then
                ' GetTempFileName creates a unique empty .tmp file. Replacing the extension gives
                ' a .jpg path beside it, and the image is written there.
                strData = System.IO.Path.GetTempFileName
                ' strTmp keeps the original .tmp path so that the empty file GetTempFileName
                ' created can be deleted too.
                Dim strTmp As String = strData
                strData = strData.Replace(".tmp", ".jpg")
                ' SaveBinaryContent decodes the node content into the file with no unzip and no
                ' decryption. When it returns False the image stays empty.
                If xnImmagineEdificio.SaveBinaryContent(strData, False, False, "") = True Then
                    Dim cvt1 As New System.Windows.Media.ImageSourceConverter
                    imgFoto.Source = Nothing
                    ' ReadAllBytes loads the whole file into memory before conversion. The image
                    ' therefore no longer depends on the file, and the Delete calls below can
                    ' remove it straight away.
                    imgFoto.Source = cvt1.ConvertFrom(System.IO.File.ReadAllBytes(strData))
                End If
                ' File.Delete does not throw when the file is absent, so this line also runs when
                ' SaveBinaryContent returned False without creating the .jpg.
                System.IO.File.Delete(strData)
                System.IO.File.Delete(strTmp)
            End If

            ' The region is displayed exactly as stored. The Veneto test at the top reads this
            ' same value.
            lblRegione.Content = XMLValueFromPath(xmlProgetto, "Dati_Climatici|Regione")
            lblComune.Content = XMLValueFromPath(xmlProgetto, "Dati_Climatici|Comune")
            ' Six decimals of a degree is about 0.1 m of latitude, e.g. 45.43681239 becomes
            ' 45.436812. Assigning the Double to Text converts it with the current culture, so an
            ' Italian system shows a decimal comma.
            txtLatGis.Text = System.Math.Round(LoadNum(XMLValueFromPath(xmlProgetto, "Dati_Climatici|Latitudine")), 6)
            ' Longitude comes from Longitudine_Progetto, which is named differently from the
            ' latitude node, and is rounded the same way.
            txtLongGIS.Text = System.Math.Round(LoadNum(XMLValueFromPath(xmlProgetto, "Dati_Climatici|Longitudine_Progetto")), 6)
            lblProvincia.Content = XMLValueFromPath(xmlProgetto, "Dati_Climatici|Provincia")
            ' The ISTAT code, degree-days and climate zone are shown as read, with no numeric
            ' conversion, so leading zeros in the code are kept.
            lblIstat.Content = (XMLValueFromPath(xmlProgetto, "Dati_Climatici|Codice_Istat"))
            lblGG.Content = (XMLValueFromPath(xmlProgetto, "Dati_Climatici|Gradi_Giorno"))
            lblZona.Content = (XMLValueFromPath(xmlProgetto, "Dati_Climatici|Zona_Climatica"))

            ' The heated useful area is the service's own Superficie_Utile when above zero,
            ' otherwise Suh from the dimensional data of the building or zone. The label is
            ' written only when heating is present, and the area block near the end reads it back.
            If XMLValueFromPath(xnEPElemento, "Servizi_Energetici|Riscaldamento|Presente") = "True" Then
                ' LoadNum runs twice on the same value, once for the test and once for the label.
                ' A value of exactly 0, or a negative one, takes the Suh fallback.
                If mGlobalFunctions.LoadNum(XMLValueFromPath(xnEPElemento, "Servizi_Energetici|Riscaldamento|Superficie_Utile")) > 0 Then
                    lblSURisc.Content = System.Math.Round(LoadNum(XMLValueFromPath(xnEPElemento, "Servizi_Energetici|Riscaldamento|Superficie_Utile")), 2)
                Else
                    ' Example: a Superficie_Utile of 0 with Suh 120.456 shows 120.46.
                    lblSURisc.Content = System.Math.Round(LoadNum(XMLValueFromPath(xnSuh, "Suh")), 2)
                End If
            End If

            ' This reads Volume_Lordo directly under the EP node, at two decimals. lblVolume
            ' further down reads Riscaldamento|Volume_Lordo rounded to whole units.
            lblVRisc.Content = System.Math.Round(LoadNum(XMLValueFromPath(xnEPElemento, "Volume_Lordo")), 2)

            ' These six boxes are assigned on every call from the service Presente flags, so
            ' unlike lblSURisc they never depend on the previous call.
            chk1Risc.IsChecked = LoadBool(XMLValueFromPath(xnEPElemento, "Servizi_Energetici|Riscaldamento|Presente"))
            chk2Raff.IsChecked = LoadBool(XMLValueFromPath(xnEPElemento, "Servizi_Energetici|Raffrescamento|Presente"))
            chk3Vent.IsChecked = LoadBool(XMLValueFromPath(xnEPElemento, "Servizi_Energetici|Ventilazione|Presente"))
            chk4Acs.IsChecked = LoadBool(XMLValueFromPath(xnEPElemento, "Servizi_Energetici|Acqua_Calda_Sanitaria|Presente"))
            chk5Ill.IsChecked = LoadBool(XMLValueFromPath(xnEPElemento, "Servizi_Energetici|Illuminazione|Presente"))
            chk6Trasp.IsChecked = LoadBool(XMLValueFromPath(xnEPElemento, "Servizi_Energetici|Trasporto|Presente"))

            ' Exactly one of the three blanking images is hidden, which reveals the level that
            ' applies. A value other than Alta, Media or Bassa, including an empty one, matches no
            ' case and leaves the images as the previous call set them.
            Select Case XMLValueFromPath(xnEP, "Riscaldamento|Ep_invol|Qualita_Prestazionale")
                Case "Alta"
                    imgBlknInv1.Visibility = Visibility.Hidden
                    imgBlknInv2.Visibility = Visibility.Visible
                    imgBlknInv3.Visibility = Visibility.Visible
                Case "Media"
                    imgBlknInv1.Visibility = Visibility.Visible
                    imgBlknInv2.Visibility = Visibility.Hidden
                    imgBlknInv3.Visibility = Visibility.Visible
                Case "Bassa"
                    imgBlknInv1.Visibility = Visibility.Visible
                    imgBlknInv2.Visibility = Visibility.Visible
                    imgBlknInv3.Visibility = Visibility.Hidden
            End Select


            ' Same three-level scheme, read from Verifica_Prestazione_Est_Involucro, with the same
            ' rule for unmatched values.
            Select Case XMLValueFromPath(xnEP, "Globale|Altre_Verifiche|Verifica_Prestazione_Est_Involucro|Verifica")
                Case "Alta"
                    imgBlknEst1.Visibility = Visibility.Hidden
                    imgBlknEst2.Visibility = Visibility.Visible
                    imgBlknEst3.Visibility = Visibility.Visible
                Case "Media"
                    imgBlknEst1.Visibility = Visibility.Visible
                    imgBlknEst2.Visibility = Visibility.Hidden
                    imgBlknEst3.Visibility = Visibility.Visible
                Case "Bassa"
                    imgBlknEst1.Visibility = Visibility.Visible
                    imgBlknEst2.Visibility = Visibility.Visible
                    imgBlknEst3.Visibility = Visibility.Hidden
            End Select

            ' Only ever writes the mark. When Verifica is not True the box keeps its current text.
            If XMLValueFromPath(xnZeroEnergy, "Globale|Verifica") = "True" Then
                txtZero.Text = "X"
            End If

            ' The class comes from xnEP, the minimum-requirement entry for the building or zone,
            ' not from the actual EP node read into xnEPElemento.
            txtClasse.Text = XMLValueFromPath(xnEP, "Globale|Classe")
            ' txtEpgl shows EP|Valore from the minimum-requirement node. txtEpglnren further down
            ' shows EPgl from the actual building's or zone's EP node.
            txtEpgl.Text = System.Math.Round(LoadNum(XMLValueFromPath(xnEP, "Globale|EP|Valore")), 2)
            txtClasseSeNuovi.Text = XMLValueFromPath(xnEP, "Globale|Classe_ERif")
            ' Format "0.00" always shows two decimals (85.5 shows "85.50"). The Math.Round values
            ' around it drop trailing zeros (85.5 stays 85.5). Both use the current culture's
            ' decimal separator.
            txtEpSeNuovi.Text = Format(LoadNum(XMLValueFromPath(xnEP, "Globale|EP|Limite")), "0.00")

            ' Limite_2019 comes from the minimum-requirement node. The actual building's Epiinvol
            ' is read into lblEpHnd later.
            lblEphndlim.Content = System.Math.Round(LoadNum(XMLValueFromPath(xnEP, "Riscaldamento|Ep_invol|Limite_2019")), 2)
            ' This reference value is rounded to two decimals. The other reference figure,
            ' epglnrenrifStandard, is taken from xnEP near the end with no conversion.
            lblepglnrif.Content = System.Math.Round(LoadNum(XMLValueFromPath(xnEprinnokWhm2annoRIF, "Globale|EPgl")), 2)

            ' Every row is emptied first because the loop below fills only the rows for carriers
            ' that are present. Without this, carriers from the previously shown building or zone
            ' would stay ticked. A unit the loop does not recognise leaves the -1 set here.
            cmbFontiAltro.Items.Clear()
            ' The three free-text combos are disabled here. They are re-enabled only when a
            ' carrier with id 13 is found.
            cmbFontiAltro.IsEnabled = False
            cmbFontiUmAltro.Items.Clear()
            cmbFontiUmAltro.IsEnabled = False
            cmbFontiVal.Items.Clear()
            cmbFontiVal.IsEnabled = False
            lblFonti1.Content = ""
            chkFonti1.IsChecked = False
            ' -1 leaves the unit combo with no selection until the loop sets one for this row.
            cmbFontiUm1.SelectedIndex = -1
            lblFonti2.Content = ""
            chkFonti2.IsChecked = False
            cmbFontiUm2.SelectedIndex = -1
            lblFonti3.Content = ""
            chkFonti3.IsChecked = False
            cmbFontiUm3.SelectedIndex = -1
            lblFonti4.Content = ""
            chkFonti4.IsChecked = False
            cmbFontiUm4.SelectedIndex = -1
            lblFonti5.Content = ""
            chkFonti5.IsChecked = False
            cmbFontiUm5.SelectedIndex = -1
            lblFonti6.Content = ""
            chkFonti6.IsChecked = False
            cmbFontiUm6.SelectedIndex = -1
            lblFonti7.Content = ""
            chkFonti7.IsChecked = False
            cmbFontiUm7.SelectedIndex = -1
            lblFonti8.Content = ""
            chkFonti8.IsChecked = False
            cmbFontiUm8.SelectedIndex = -1
            lblFonti9.Content = ""
            chkFonti9.IsChecked = False
            cmbFontiUm9.SelectedIndex = -1
            lblFonti10.Content = ""
            chkFonti10.IsChecked = False
            cmbFontiUm10.SelectedIndex = -1
            lblFonti11.Content = ""
            chkFonti11.IsChecked = False
            cmbFontiUm11.SelectedIndex = -1
            lblFonti12.Content = ""
            chkFonti12.IsChecked = False
            cmbFontiUm12.SelectedIndex = -1
            lblFonti13.Content = ""
            chkFonti13.IsChecked = False
            cmbFontiUm13.SelectedIndex = -1
            ' Row 14 has only a check box. Its text, value and unit live in the three free-text
            ' combos cleared above.
            chkFonti14.IsChecked = False

            ' Starts at the first Vettore_Energetico and walks all following siblings until
            ' NextSibling returns Nothing. Siblings with another tag are visited too. When the
            ' node is missing, the loop does not run at all.
            xn = XMLPointerToPath(xnEPElemento, "Globale|Consumo_Combustibile_Totale|Vettore_Energetico")
            Do Until xn Is Nothing
                ' The id is kept as text and converted in the Select below. CInt rounds a
                ' fractional id half to even, so 7.5 selects row 9 (id 8) and 6.5 selects row 7
                ' (id 6).
                sIdCombustibile192 = (XMLValueFromPath(xn, "Combustibile_id192"))
                ' Combustibile_id192 values 0 to 12 map to rows 1 to 13 (row = id + 1). Value 13
                ' goes to the free-text row, and any other id is ignored. A repeated id overwrites
                ' the earlier values of the same row.
                Select Case CInt(LoadNum(sIdCombustibile192))
                    ' Each case ticks its box first, then writes the rounded consumption and sets
                    ' the unit index.
                    Case 0
                        chkFonti1.IsChecked = True
                        ' Consumption is shown in whole units, rounding ties to even (12.5 shows
                        ' 12, 13.5 shows 14).
                        lblFonti1.Content = System.Math.Round(LoadNum(XMLValueFromPath(xn, "Combustibile_Consumo")), 0)
                        ' Units map to fixed indices in every cmbFontiUm combo: Nm³ 0, l 1, kg 2,
                        ' kWh 3. The combos' item order must match this mapping. Any other unit
                        ' leaves the index at -1.
                        Select Case XMLValueFromPath(xn, "Combustibile_Unita_Misura")
                            Case "Nm³"
                                cmbFontiUm1.SelectedIndex = 0
                            ' Under Option Compare Text an upper-case "L" also matches here and
                            ' selects index 1.
                            Case "l"
                                cmbFontiUm1.SelectedIndex = 1
                            Case "kg"
                                cmbFontiUm1.SelectedIndex = 2
                            Case "kWh"
                                cmbFontiUm1.SelectedIndex = 3
                        End Select
                    Case 1
                        chkFonti2.IsChecked = True
                        lblFonti2.Content = System.Math.Round(LoadNum(XMLValueFromPath(xn, "Combustibile_Consumo")), 0)
                        Select Case XMLValueFromPath(xn, "Combustibile_Unita_Misura")
                            Case "Nm³"
                                cmbFontiUm2.SelectedIndex = 0
                            Case "l"
                                cmbFontiUm2.SelectedIndex = 1
                            Case "kg"
                                cmbFontiUm2.SelectedIndex = 2
                            Case "kWh"
                                cmbFontiUm2.SelectedIndex = 3
                        End Select
                    Case 2
                        chkFonti3.IsChecked = True
                        lblFonti3.Content = System.Math.Round(LoadNum(XMLValueFromPath(xn, "Combustibile_Consumo")), 0)
                        Select Case XMLValueFromPath(xn, "Combustibile_Unita_Misura")
                            Case "Nm³"
                                cmbFontiUm3.SelectedIndex = 0
                            Case "l"
                                cmbFontiUm3.SelectedIndex = 1
                            Case "kg"
                                cmbFontiUm3.SelectedIndex = 2
                            Case "kWh"
                                cmbFontiUm3.SelectedIndex = 3
                        End Select
                    Case 3
                        chkFonti4.IsChecked = True
                        lblFonti4.Content = System.Math.Round(LoadNum(XMLValueFromPath(xn, "Combustibile_Consumo")), 0)
                        Select Case XMLValueFromPath(xn, "Combustibile_Unita_Misura")
                            Case "Nm³"
                                cmbFontiUm4.SelectedIndex = 0
                            Case "l"
                                cmbFontiUm4.SelectedIndex = 1
                            Case "kg"
                                cmbFontiUm4.SelectedIndex = 2
                            Case "kWh"
                                cmbFontiUm4.SelectedIndex = 3
                        End Select

                    Case 4
                        chkFonti5.IsChecked = True
                        lblFonti5.Content = System.Math.Round(LoadNum(XMLValueFromPath(xn, "Combustibile_Consumo")), 0)
                        Select Case XMLValueFromPath(xn, "Combustibile_Unita_Misura")
                            Case "Nm³"
                                cmbFontiUm5.SelectedIndex = 0
                            Case "l"
                                cmbFontiUm5.SelectedIndex = 1
                            Case "kg"
                                cmbFontiUm5.SelectedIndex = 2
                            Case "kWh"
                                cmbFontiUm5.SelectedIndex = 3
                        End Select
                    Case 5
                        chkFonti6.IsChecked = True
                        lblFonti6.Content = System.Math.Round(LoadNum(XMLValueFromPath(xn, "Combustibile_Consumo")), 0)
                        Select Case XMLValueFromPath(xn, "Combustibile_Unita_Misura")
                            Case "Nm³"
                                cmbFontiUm6.SelectedIndex = 0
                            Case "l"
                                cmbFontiUm6.SelectedIndex = 1
                            Case "kg"
                                cmbFontiUm6.SelectedIndex = 2
                            Case "kWh"
                                cmbFontiUm6.SelectedIndex = 3
                        End Select
                    Case 6
                        chkFonti7.IsChecked = True
                        lblFonti7.Content = System.Math.Round(LoadNum(XMLValueFromPath(xn, "Combustibile_Consumo")), 0)
                        Select Case XMLValueFromPath(xn, "Combustibile_Unita_Misura")
                            Case "Nm³"
                                cmbFontiUm7.SelectedIndex = 0
                            Case "l"
                                cmbFontiUm7.SelectedIndex = 1
                            Case "kg"
                                cmbFontiUm7.SelectedIndex = 2
                            Case "kWh"
                                cmbFontiUm7.SelectedIndex = 3
                        End Select
                    Case 7
                        chkFonti8.IsChecked = True
                        lblFonti8.Content = System.Math.Round(LoadNum(XMLValueFromPath(xn, "Combustibile_Consumo")), 0)
                        Select Case XMLValueFromPath(xn, "Combustibile_Unita_Misura")
                            Case "Nm³"
                                cmbFontiUm8.SelectedIndex = 0
                            Case "l"
                                cmbFontiUm8.SelectedIndex = 1
                            Case "kg"
                                cmbFontiUm8.SelectedIndex = 2
                            Case "kWh"
                                cmbFontiUm8.SelectedIndex = 3
                        End Select
                    ' Row 9 is the row the photovoltaic block after the loop may overwrite. A
                    ' consumption written here for id 8 survives only when Eelpvout sums to zero
                    ' or less.
                    Case 8
                        chkFonti9.IsChecked = True
                        lblFonti9.Content = System.Math.Round(LoadNum(XMLValueFromPath(xn, "Combustibile_Consumo")), 0)
                        Select Case XMLValueFromPath(xn, "Combustibile_Unita_Misura")
                            Case "Nm³"
                                cmbFontiUm9.SelectedIndex = 0
                            Case "l"
                                cmbFontiUm9.SelectedIndex = 1
                            Case "kg"
                                cmbFontiUm9.SelectedIndex = 2
                            Case "kWh"
                                cmbFontiUm9.SelectedIndex = 3
                        End Select
                    Case 9
                        chkFonti10.IsChecked = True
                        lblFonti10.Content = System.Math.Round(LoadNum(XMLValueFromPath(xn, "Combustibile_Consumo")), 0)
                        Select Case XMLValueFromPath(xn, "Combustibile_Unita_Misura")
                            Case "Nm³"
                                cmbFontiUm10.SelectedIndex = 0
                            Case "l"
                                cmbFontiUm10.SelectedIndex = 1
                            Case "kg"
                                cmbFontiUm10.SelectedIndex = 2
                            Case "kWh"
                                cmbFontiUm10.SelectedIndex = 3
                        End Select
                    Case 10
                        chkFonti11.IsChecked = True
                        lblFonti11.Content = System.Math.Round(LoadNum(XMLValueFromPath(xn, "Combustibile_Consumo")), 0)
                        Select Case XMLValueFromPath(xn, "Combustibile_Unita_Misura")
                            Case "Nm³"
                                cmbFontiUm11.SelectedIndex = 0
                            Case "l"
                                cmbFontiUm11.SelectedIndex = 1
                            Case "kg"
                                cmbFontiUm11.SelectedIndex = 2
                            Case "kWh"
                                cmbFontiUm11.SelectedIndex = 3
                        End Select
                    Case 11
                        chkFonti12.IsChecked = True
                        lblFonti12.Content = System.Math.Round(LoadNum(XMLValueFromPath(xn, "Combustibile_Consumo")), 0)
                        Select Case XMLValueFromPath(xn, "Combustibile_Unita_Misura")
                            Case "Nm³"
                                cmbFontiUm12.SelectedIndex = 0
                            Case "l"
                                cmbFontiUm12.SelectedIndex = 1
                            Case "kg"
                                cmbFontiUm12.SelectedIndex = 2
                            Case "kWh"
                                cmbFontiUm12.SelectedIndex = 3
                        End Select
                    Case 12
                        chkFonti13.IsChecked = True
                        lblFonti13.Content = System.Math.Round(LoadNum(XMLValueFromPath(xn, "Combustibile_Consumo")), 0)
                        Select Case XMLValueFromPath(xn, "Combustibile_Unita_Misura")
                            Case "Nm³"
                                cmbFontiUm13.SelectedIndex = 0
                            Case "l"
                                cmbFontiUm13.SelectedIndex = 1
                            Case "kg"
                                cmbFontiUm13.SelectedIndex = 2
                            Case "kWh"
                                cmbFontiUm13.SelectedIndex = 3
                        End Select
                    ' Row 14 has no fixed unit mapping. The unit text is added as an item, so a
                    ' unit string the fixed rows would not recognise is still shown as read.
                    Case 13
                        chkFonti14.IsChecked = True
                        cmbFontiAltro.IsEnabled = True
                        ' Each carrier with id 13 appends to the three combos, so several such
                        ' carriers build parallel lists. Only the first, at index 0, is displayed.
                        cmbFontiAltro.Items.Add(XMLValueFromPath(xn, "Combustibile_Descrizione"))
                        cmbFontiVal.IsEnabled = True
                        ' Consumption is rounded to whole units, as in the fixed rows. One item is
                        ' added to each of the three combos per carrier, so index k in all three
                        ' belongs to the same carrier.
                        cmbFontiVal.Items.Add(System.Math.Round(LoadNum(XMLValueFromPath(xn, "Combustibile_Consumo")), 0))
                        cmbFontiUmAltro.IsEnabled = True
                        cmbFontiUmAltro.Items.Add(XMLValueFromPath(xn, "Combustibile_Unita_Misura"))
                        cmbFontiAltro.SelectedIndex = 0
                        cmbFontiUmAltro.SelectedIndex = 0
                        cmbFontiVal.SelectedIndex = 0
                End Select
                ' The pointer advances whatever the id was, so the walk continues past siblings
                ' that match no case.
                xn = xn.NextSibling()
            Loop


            ' Runs after the fuel loop on purpose. When Eelpvout sums above zero, row 9 is forced
            ' on, and any consumption the loop wrote there for Combustibile_id192 = 8 is replaced
            ' by the photovoltaic total built below. Moving this block above the loop would let
            ' the loop overwrite it.
            xnEsportataValore = XMLPointerToPath(xnEnEsportata, "Eelpvout")
            ' The Eelpvout test reads xnEnEsportata, which is the building-level Impianto node in
            ' both modes. In zone mode, row 9 is therefore forced on whenever the building as a
            ' whole has photovoltaic output, whichever zone is shown.
            If LoadNum(XMLSumArrayOfAttributes(xnEsportataValore)) > 0 Then
                ' Only the check box is forced here. The label and unit are set in the branches
                ' below.
                chkFonti9.IsChecked = True
                xnEsportataValore = XMLPointerToPath(xnEnEsportata, "Fotovoltaico|AC_QHelaux")
                ' vtt adds the six AC_…elaux sums and the three AC_…elgen sums from the
                ' Fotovoltaico node. Each XMLSumArrayOfAttributes result is added as it comes.
                vtt = XMLSumArrayOfAttributes(xnEsportataValore)
                xnEsportataValore = XMLPointerToPath(xnEnEsportata, "Fotovoltaico|AC_QWelaux")
                vtt = vtt + XMLSumArrayOfAttributes(xnEsportataValore)
                xnEsportataValore = XMLPointerToPath(xnEnEsportata, "Fotovoltaico|AC_QCelaux")
                vtt = vtt + XMLSumArrayOfAttributes(xnEsportataValore)
                xnEsportataValore = XMLPointerToPath(xnEnEsportata, "Fotovoltaico|AC_QLelaux")
                vtt = vtt + XMLSumArrayOfAttributes(xnEsportataValore)
                xnEsportataValore = XMLPointerToPath(xnEnEsportata, "Fotovoltaico|AC_QVelaux")
                vtt = vtt + XMLSumArrayOfAttributes(xnEsportataValore)
                xnEsportataValore = XMLPointerToPath(xnEnEsportata, "Fotovoltaico|AC_QTelaux")
                vtt = vtt + XMLSumArrayOfAttributes(xnEsportataValore)
                xnEsportataValore = XMLPointerToPath(xnEnEsportata, "Fotovoltaico|AC_QHelgen")
                vtt = vtt + XMLSumArrayOfAttributes(xnEsportataValore)
                xnEsportataValore = XMLPointerToPath(xnEnEsportata, "Fotovoltaico|AC_QWelgen")
                vtt = vtt + XMLSumArrayOfAttributes(xnEsportataValore)
                xnEsportataValore = XMLPointerToPath(xnEnEsportata, "Fotovoltaico|AC_QCelgen")
                vtt = vtt + XMLSumArrayOfAttributes(xnEsportataValore)
                If sezione = "Edificio" Then
                    ' The division by 1000 together with unit index 3 (kWh) treats the sums as Wh.
                    ' Math.Round rounds ties to even: 2 345 500 gives 2345.5 and shows 2346, while
                    ' 2 344 500 gives 2344.5 and shows 2344.
                    lblFonti9.Content = System.Math.Round(vtt / 1000, 0)
                    ' Index 3 is kWh in the unit mapping used by the fuel loop.
                    cmbFontiUm9.SelectedIndex = 3
                Else
                    ' Only the zone path reaches this line, and xnEprinnokWhm2anno is assigned
                    ' only in the zone branch. The building-wide vtt is scaled by the zone's
                    ' Quote_Millesimali attribute before the division: vtt 3 000 000 with a quota
                    ' of 0.2 gives 3 000 000 × 0.2 / 1000 = 600. iVtt is a Single, so the quota
                    ' keeps about seven significant digits.
                    iVtt = LoadNum(xnEprinnokWhm2anno.GetAttrValue("Quote_Millesimali"))
                    lblFonti9.Content = System.Math.Round(vtt * iVtt / 1000, 0)
                    cmbFontiUm9.SelectedIndex = 3
                End If
            End If


            ' For the building, xnEpGen is the project's Edificio node. For a zone it is the Zona
            ' entry, so each zone can mark heating as simulated on its own.
            xn = XMLPointerToPath(xnEpGen, "Dati_Generali|Servizi_Inclusi|Riscaldamento")
            ' A simulated heating system replaces the list just built with one placeholder, locks
            ' combo 1, and locks combo 2 while clearing its selection but keeping its items. The
            ' region block rebuilds all twelve lists at the start of every call, so the
            ' placeholder lasts only until the next call.
            If XMLValueFromPath(xn, "Impianto_Simulato") = "True" Then
                ' The placeholder replaces whatever index the region block has just restored, so a
                ' simulated heating system always shows index 0 in combo 1.
                cmbTipoImp1.IsEnabled = False
                cmbTipoImp1.Items.Clear()
                cmbTipoImp1.Items.Add("SIMULATO IN QUANTO ASSENTE")
                cmbTipoImp1.SelectedIndex = 0
                cmbTipoImp2.IsEnabled = False
                cmbTipoImp2.SelectedIndex = -1
            Else
                ' Both combos are re-enabled on every call without a simulated system, which
                ' undoes a lock left by an earlier call for a simulated building or zone.
                cmbTipoImp1.IsEnabled = True
                cmbTipoImp2.IsEnabled = True
                If cmbTipoImp1.Items.Count = 1 Then
                    cmbTipoImp1.Items.Clear()
                    cmbTipoImp1.Items.Add("Caldaia standard")
                    cmbTipoImp1.Items.Add("Caldaia a condensazione")
                    cmbTipoImp1.Items.Add("Stufa o caminetto")
                    cmbTipoImp1.Items.Add("Riscaldamento elettrico")
                    cmbTipoImp1.Items.Add("CHP elettrica aria-aria")
                    cmbTipoImp1.Items.Add("CHP elettrica aria-acqua")
                    cmbTipoImp1.Items.Add("CHP elettrica acqua-aria")
                    cmbTipoImp1.Items.Add("CHP elettrica acqua-acqua")
                    cmbTipoImp1.Items.Add("CHP ad assorbimento aria-aria")
                    cmbTipoImp1.Items.Add("CHP ad assorbimento aria-acqua")
                    cmbTipoImp1.Items.Add("CHP ad assorbimento acqua-aria")
                    cmbTipoImp1.Items.Add("CHP ad assorbimento acqua-acqua")
                    cmbTipoImp1.Items.Add("CHP a motore endotermico aria-aria")
                    cmbTipoImp1.Items.Add("CHP a motore endotermico aria-acqua")
                    cmbTipoImp1.Items.Add("CHP a motore endotermico acqua-aria")
                    cmbTipoImp1.Items.Add("CHP a motore endotermico acqua-acqua")
                    cmbTipoImp1.Items.Add("Impianto solare termico")
                    cmbTipoImp1.Items.Add("Impianto fotovoltaico")
                    cmbTipoImp1.Items.Add("Cogeneratore")
                    cmbTipoImp1.Items.Add("Teleriscaldamento")
                    cmbTipoImp1.Items.Add("Eolico")
                    cmbTipoImp1.Items.Add("Ventilatori")
                    cmbTipoImp1.Items.Add("Lampade ad incandescenza")
                    cmbTipoImp1.Items.Add("Lampade fluorescenti")
                    cmbTipoImp1.Items.Add("Lampade a led")
                    cmbTipoImp1.Items.Add("Lampade a scarica")
                    cmbTipoImp1.Items.Add("Ascensore a motore elettrico a fune con contrappeso")
                    cmbTipoImp1.Items.Add("Ascensore a motore elettrico a fune con argano agganciato")
                    cmbTipoImp1.Items.Add("Ascensore idraulico")
                    cmbTipoImp1.Items.Add("Scala mobile")
                    cmbTipoImp1.Items.Add("Marciapiede mobile")
                    cmbTipoImp1.Items.Add("Altro")
                    cmbTipoImp1.SelectedIndex = -1
                End If
            End If

            xn = XMLPointerToPath(xnEpGen, "Dati_Generali|Servizi_Inclusi|Acqua_Calda_Sanitaria")
            ' Same handling for Acqua_Calda_Sanitaria on combo 5, which has no paired combo to
            ' clear.
            If XMLValueFromPath(xn, "Impianto_Simulato") = "True" Then
                ' As with heating, the placeholder overrides the index restored on combo 5 earlier
                ' in this call.
                cmbTipoImp5.IsEnabled = False
                cmbTipoImp5.Items.Clear()
                cmbTipoImp5.Items.Add("SIMULATO IN QUANTO ASSENTE")
                cmbTipoImp5.SelectedIndex = 0
            Else
                ' Combo 5 is re-enabled on each call without a simulated system, so moving from a
                ' simulated zone to a normal one unlocks it.
                cmbTipoImp5.IsEnabled = True
                If cmbTipoImp5.Items.Count = 1 Then
                    cmbTipoImp5.Items.Clear()
                    cmbTipoImp5.Items.Add("Caldaia standard")
                    cmbTipoImp5.Items.Add("Caldaia a condensazione")
                    cmbTipoImp5.Items.Add("Stufa o caminetto")
                    cmbTipoImp5.Items.Add("Riscaldamento elettrico")
                    cmbTipoImp5.Items.Add("CHP elettrica aria-aria")
                    cmbTipoImp5.Items.Add("CHP elettrica aria-acqua")
                    cmbTipoImp5.Items.Add("CHP elettrica acqua-aria")
                    cmbTipoImp5.Items.Add("CHP elettrica acqua-acqua")
                    cmbTipoImp5.Items.Add("CHP ad assorbimento aria-aria")
                    cmbTipoImp5.Items.Add("CHP ad assorbimento aria-acqua")
                    cmbTipoImp5.Items.Add("CHP ad assorbimento acqua-aria")
                    cmbTipoImp5.Items.Add("CHP ad assorbimento acqua-acqua")
                    cmbTipoImp5.Items.Add("CHP a motore endotermico aria-aria")
                    cmbTipoImp5.Items.Add("CHP a motore endotermico aria-acqua")
                    cmbTipoImp5.Items.Add("CHP a motore endotermico acqua-aria")
                    cmbTipoImp5.Items.Add("CHP a motore endotermico acqua-acqua")
                    cmbTipoImp5.Items.Add("Impianto solare termico")
                    cmbTipoImp5.Items.Add("Impianto fotovoltaico")
                    cmbTipoImp5.Items.Add("Cogeneratore")
                    cmbTipoImp5.Items.Add("Teleriscaldamento")
                    cmbTipoImp5.Items.Add("Eolico")
                    cmbTipoImp5.Items.Add("Ventilatori")
                    cmbTipoImp5.Items.Add("Lampade ad incandescenza")
                    cmbTipoImp5.Items.Add("Lampade fluorescenti")
                    cmbTipoImp5.Items.Add("Lampade a led")
                    cmbTipoImp5.Items.Add("Lampade a scarica")
                    cmbTipoImp5.Items.Add("Ascensore a motore elettrico a fune con contrappeso")
                    cmbTipoImp5.Items.Add("Ascensore a motore elettrico a fune con argano agganciato")
                    cmbTipoImp5.Items.Add("Ascensore idraulico")
                    cmbTipoImp5.Items.Add("Scala mobile")
                    cmbTipoImp5.Items.Add("Marciapiede mobile")
                    cmbTipoImp5.Items.Add("Altro")
                    cmbTipoImp5.SelectedIndex = -1
                End If
            End If

            ' Eelpvexp is read from xnNewCombustibileEsterno, so zone mode uses the zone's own
            ' node and no quota. The sum is divided by 1000 and rounded half to even, e.g. 1 234
            ' 567 shows 1235.
            lblEnEspo.Content = System.Math.Round(LoadNum(XMLSumArrayOfAttributes(XMLPointerToPath(xnNewCombustibileEsterno, "Eelpvexp"))) / 1000, 0)
            ' The test reads back the rounded figure just put in the label. An export of 500 or
            ' less in the source unit rounds to 0 (0.5 goes to the even 0) and leaves the carrier
            ' name empty, while ee_esportata below still receives the raw sum.
            If LoadNum(lblEnEspo.Content) > 0 Then
                ' The carrier name is set for a positive rounded export and cleared to Nothing
                ' otherwise, so it never carries over from an earlier call.
                lblVettoreEspo.Content = "Energia_Elettrica"
            Else
                lblVettoreEspo.Content = Nothing
            End If

            ' The volume is rounded to whole units with ties going to the even neighbour: 1234.5
            ' shows 1234 and 1235.5 shows 1236.
            lblVolume.Content = System.Math.Round(LoadNum(XMLValueFromPath(xnEPElemento, "Riscaldamento|Volume_Lordo")), 0)
            ' The dispersing surface is rounded the same way as the volume.
            lblSd.Content = System.Math.Round(LoadNum(XMLValueFromPath(xnEPElemento, "Riscaldamento|Superficie_Disperdente")), 0)
            ' Three decimals for the S/V ratio, e.g. 0.45678 shows 0.457.
            lblSV.Content = System.Math.Round(LoadNum(XMLValueFromPath(xnEPElemento, "Riscaldamento|Rapporto_SV")), 3)
            lblEpHnd.Content = System.Math.Round(LoadNum(XMLValueFromPath(xnEPElemento, "Riscaldamento|Epiinvol")), 2)
            ' ASol and YIE are shown unrounded, unlike the neighbouring values.
            lblASol.Content = LoadNum(XMLValueFromPath(xnEP, "Globale|Altre_Verifiche|Verifica_ASolEst|Valore"))
            lblYIE.Content = LoadNum(XMLValueFromPath(xnEP, "Globale|Altre_Verifiche|Verifica_YIE|Valore"))

            ' The three efficiencies use different child names: Etagms for heating and cooling,
            ' and Etagacs for hot water. The lighting efficiency, Etagill, is stored unrounded in
            ' etaIlluminazione near the end instead of being shown here.
            lblEtaH.Content = System.Math.Round(LoadNum(XMLValueFromPath(xnEPElemento, "Riscaldamento|Etagms")), 2)
            lblEtaC.Content = System.Math.Round(LoadNum(XMLValueFromPath(xnEPElemento, "Raffrescamento|Etagms")), 2)
            lblEtaACS.Content = System.Math.Round(LoadNum(XMLValueFromPath(xnEPElemento, "Acqua_Calda_Sanitaria|Etagacs")), 2)

            ' Non-renewable figures read each service's EP child and renewable ones its EPren
            ' child, all at two decimals. The global pair appears further down in txtEpglnren and
            ' txtEpglren.
            lblEPnRenC.Content = System.Math.Round(LoadNum(XMLValueFromPath(xnEPElemento, "Raffrescamento|EP")), 2)
            lblEPnRenH.Content = System.Math.Round(LoadNum(XMLValueFromPath(xnEPElemento, "Riscaldamento|EP")), 2)
            lblEPnRenW.Content = System.Math.Round(LoadNum(XMLValueFromPath(xnEPElemento, "Acqua_Calda_Sanitaria|EP")), 2)
            lblEPnRenVent.Content = System.Math.Round(LoadNum(XMLValueFromPath(xnEPElemento, "Ventilazione|EP")), 2)
            lblEPnRenIll.Content = System.Math.Round(LoadNum(XMLValueFromPath(xnEPElemento, "Illuminazione|EP")), 2)
            lblEPnRenT.Content = System.Math.Round(LoadNum(XMLValueFromPath(xnEPElemento, "Trasporto|EP")), 2)

            lblEPRenH.Content = System.Math.Round(LoadNum(XMLValueFromPath(xnEPElemento, "Riscaldamento|EPren")), 2)
            lblEPRenC.Content = System.Math.Round(LoadNum(XMLValueFromPath(xnEPElemento, "Raffrescamento|EPren")), 2)
            lblEpRenW.Content = System.Math.Round(LoadNum(XMLValueFromPath(xnEPElemento, "Acqua_Calda_Sanitaria|EPren")), 2)
            lblEpRenVent.Content = System.Math.Round(LoadNum(XMLValueFromPath(xnEPElemento, "Ventilazione|EPren")), 2)
            lblEpRenIll.Content = System.Math.Round(LoadNum(XMLValueFromPath(xnEPElemento, "Illuminazione|EPren")), 2)
            lblEPRenT.Content = System.Math.Round(LoadNum(XMLValueFromPath(xnEPElemento, "Trasporto|EPren")), 2)

            ' Certifier category codes 1, 2 and 3 each tick exactly one of the three boxes. Any
            ' other code matches no case and leaves the boxes unchanged. ss is a Double, so 2.0
            ' matches Case 2 but 2.4 matches nothing.
            ss = LoadNum(XMLValueFromPath(xmlProgetto, "Dati_Progettista|Soggetto_Certificatore|Categoria|Codice"))
            Select Case ss
                Case 1
                    chkEnte.IsChecked = True
                    chkTecnico.IsChecked = False
                    chksocieta.IsChecked = False

                Case 2
                    chkEnte.IsChecked = False
                    chkTecnico.IsChecked = True
                    chksocieta.IsChecked = False

                Case 3
                    chkEnte.IsChecked = False
                    chkTecnico.IsChecked = False
                    chksocieta.IsChecked = True
            End Select

            ' Certifier details come from the project document, so every zone shows the same
            ' values as the building.
            lblNome.Content = XMLValueFromPath(xmlProgetto, "Dati_Progettista|Soggetto_Certificatore|Nome")
            lblCognome.Content = XMLValueFromPath(xmlProgetto, "Dati_Progettista|Soggetto_Certificatore|Cognome")
            lblDenominazione.Content = XMLValueFromPath(xmlProgetto, "Dati_Progettista|Soggetto_Certificatore|Denominazione")
            lblIndirizzo.Content = XMLValueFromPath(xmlProgetto, "Dati_Progettista|Soggetto_Certificatore|Indirizzo")
            lblEmail.Content = XMLValueFromPath(xmlProgetto, "Dati_Progettista|Soggetto_Certificatore|Email")
            lbltelefono.Content = XMLValueFromPath(xmlProgetto, "Dati_Progettista|Soggetto_Certificatore|Telefono_Email")
            lblTitolo.Content = XMLValueFromPath(xmlProgetto, "Dati_Progettista|Soggetto_Certificatore|Titolo")
            lblOrdine.Content = XMLValueFromPath(xmlProgetto, "Dati_Progettista|Soggetto_Certificatore|Ordine_Iscrizione")
            ' The independence statement's description and code are read separately. The code goes
            ' through LoadNum so that it shows as a number.
            lblDichiarazione.Text = XMLValueFromPath(xmlProgetto, "Dati_Progettista|Soggetto_Certificatore|Dichiarazione_Indipendenza|Descrizione")
            lblDichiarazioneCodice.Content = LoadNum(XMLValueFromPath(xmlProgetto, "Dati_Progettista|Soggetto_Certificatore|Dichiarazione_Indipendenza|Codice"))
            lblInfoagg.Text = XMLValueFromPath(xmlProgetto, "Dati_Progettista|Soggetto_Certificatore|Informazioni_Aggiuntive")
            ' These global figures come from xnEPElemento, the actual building or zone. txtEpgl
            ' above comes from the minimum-requirement node.
            txtEpglnren.Text = System.Math.Round(LoadNum(XMLValueFromPath(xnEPElemento, "Globale|EPgl")), 2)
            txtEpglren.Text = System.Math.Round(LoadNum(XMLValueFromPath(xnEPElemento, "Globale|EPglren")), 2)
            txtCO2.Text = System.Math.Round(LoadNum(XMLValueFromPath(xnEPElemento, "Globale|CO2eq")), 2)
            ee_esportata = 0
            xn = XMLPointerToPath(xnEPElemento, "Servizi_Energetici")
            If xn IsNot Nothing Then
                ' Must stay after the heated-area label is filled. Each service area uses its own
                ' Superficie_Utile when above zero and otherwise falls back to the rounded heated
                ' area. For example, an ACS area of 0 and a heated area of 120.46 give suACS =
                ' 120.46. If Servizi_Energetici is missing, the four area fields keep their
                ' previous values.
                suRisc = LoadNum(lblSURisc.Content)
                suOld = LoadNum(XMLValueFromPath(xn, "Acqua_Calda_Sanitaria|Superficie_Utile"))
                ' IIf evaluates both arguments. Both are plain Doubles here, so the only effect is
                ' the choice of value.
                suACS = IIf(suOld > 0, suOld, suRisc)
                suOld = LoadNum(XMLValueFromPath(xn, "Illuminazione|Superficie_Utile"))
                suIlluminazione = IIf(suOld > 0, suOld, suRisc)
                suOld = LoadNum(XMLValueFromPath(xn, "Ventilazione|Superficie_Utile"))
                suVentilazione = IIf(suOld > 0, suOld, suRisc)
                suOld = LoadNum(XMLValueFromPath(xn, "Trasporto|Superficie_Utile"))
                suTrasporto = IIf(suOld > 0, suOld, suRisc)
            End If
            ' etaIlluminazione is stored unrounded, unlike the efficiencies shown in the labels.
            etaIlluminazione = LoadNum(XMLValueFromPath(xnEPElemento, "Illuminazione|Etagill"))
            ' ee_esportata holds the unrounded sum in the source unit, e.g. 1 234 567, while
            ' lblEnEspo shows 1235 after the division by 1000. Code that compares the two must
            ' convert first.
            ee_esportata = LoadNum(XMLSumArrayOfAttributes(XMLPointerToPath(xnNewCombustibileEsterno, "Eelpvexp")))
            ' EpRif is assigned as XMLValueFromPath returns it, with no LoadNum conversion.
            epglnrenrifStandard = XMLValueFromPath(xnEP, "Globale|EpRif")
            ' xn is reused once more, now starting from xmlAPEStampa.
            xn = xmlAPEStampa
            ' Looks for the APE_Stampa entry whose guid matches SguidZ, which requires
            ' xmlAPEStampa to be loaded. chkCombinatoER changes only when both that entry and its
            ' Combinato child exist, and the "True" test is case-insensitive.
            xn = xn.SearchForAttribute(xn, "APE_Stampa", "guid", SguidZ)
            If xn IsNot Nothing Then
                xn = XMLPointerToPath(xn, "Dati_Aggiuntivi|Combinato")
                If xn IsNot Nothing Then
                    chkCombinatoER = (xn.Content = "True")
                End If
            End If
            ' Setting the locals to Nothing changes no control and no module-level field. Each
            ' call looks the nodes up afresh at the top.
            xnSuh = Nothing
            xnImmagineEdificio = Nothing
            xnEpGen = Nothing
            xnNewCombustibileEsterno = Nothing
            xnEprinnokWhm2anno = Nothing
            xnEnEsportata = Nothing
            xnEprinnokWhm2annoRIF = Nothing
            xnEP = Nothing
            xnEPElemento = Nothing
            xnZeroEnergy = Nothing
            xn = Nothing
            xnFabEnv = Nothing
        End If
    End Sub

End Class
