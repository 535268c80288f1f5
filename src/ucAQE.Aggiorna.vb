Option Compare Text

Imports Chilkat
Imports C1.WPF
Imports C1.WPF.FlexGrid


Partial Public Class ucAQE
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Fills the page from one calculation result. With sezione "Edificio" the whole-building nodes
    ''' are read and SguidZ is not used. Any other value reads the Zona elements whose guid
    ''' attribute equals SguidZ. Controls keep their values between calls, and several fields below
    ''' are filled only while they are still zero.
    ''' </summary>
    Private Sub Aggiorna(sezione As String, xnRes As Chilkat.Xml, SguidZ As String)
        ' Reference-building and minimum-requirement data come from the shared xmlResPEr, not from
        ' xnRes, so both must be loaded before this runs.
        Dim xP As Chilkat.Xml = XMLPointerToPath(mFunctionXml.xmlResPEr, "Edificio_Riferimento")
        ' Requisiti_Minimi is read from the same shared tree as the reference building. In
        ' building mode its Edificio child is used, and in zone mode the Zona whose guid matches.
        ' That node is read only by the two additional-check labels near the end, so a
        ' requirements tree without the expected child affects just those two values.
        Dim xRMP As Chilkat.Xml = XMLPointerToPath(mFunctionXml.xmlResPEr, "Requisiti_Minimi")
        ' The four nodes declared after this one are chosen per section by the branch below, then
        ' read by the rest of the method. xnGP supplies nearly every label. xnRMP feeds only the
        ' two requirement checks. xnEE feeds only the exported-energy total. xnImp feeds only the
        ' fallback heating area.
        Dim xnGRES As Chilkat.Xml
        Dim xnRMP As Chilkat.Xml
        Dim xnGP As Chilkat.Xml
        Dim xnEE As Chilkat.Xml
        Dim xnImp As Chilkat.Xml

        ' Assigning the argument copies the reference, not the tree. xnGRES and xnRes are the same
        ' Chilkat.Xml object, so the Nothing test below is really a test of the argument itself.
        xnGRES = xnRes
        ' Without a result, nothing on the page changes, including the plant lists and the photo.
        If xnGRES Is Nothing Then Exit Sub
        ' Under Option Compare Text this test ignores case, so "edificio" or "EDIFICIO" also
        ' selects the whole-building branch. Every other value is treated as a zone request and
        ' resolved through SguidZ.
        If sezione = "Edificio" Then
            ' In building mode the performance node is the Edificio child under EP. Every label
            ' filled from xnGP therefore shows whole-building figures rather than those of a
            ' single zone.
            xnGP = XMLPointerToPath(xnGRES, "EP|Edificio")
            xnRMP = XMLPointerToPath(xRMP, "Edificio")
            XMLPointerToPath(xP, "Edifici|Edificio|EP|Edificio")
            ' In building mode the electric-energy node is Impianto under Energia_Elettrica. Its
            ' Eelpvexp child is what the export total later in the method adds up.
            xnEE = XMLPointerToPath(xnGRES, "Energia_Elettrica|Impianto")
            XMLPointerToPath(mFunctionXml.xmlProgetto, "Edifici|Edificio")
            ' The building-level useful-area plant node is kept only for its Suh value. The
            ' heating-area label falls back to Suh when the performance node has no positive
            ' heating area.
            xnImp = XMLPointerToPath(xnGRES, "Dati_Dimensionali|Superficie_Utile|Impianto")
        Else
            ' In zone mode EP, Energia_Elettrica and Dati_Dimensionali|Superficie_Utile must
            ' exist, because the search is called on each node directly. A missing one raises
            ' NullReferenceException.
            Dim xnEPZone As Chilkat.Xml = XMLPointerToPath(xnGRES, "EP")
            ' SearchForAttribute returns Nothing when no Zona carries the guid, and every value
            ' below is then read through Nothing.
            xnGP = xnEPZone.SearchForAttribute(xnEPZone, "Zona", "guid", SguidZ)
            ' The requirement zone is looked up by the same guid, so the results tree and the
            ' requirements tree must use matching guid values.
            xnRMP = xRMP.SearchForAttribute(xRMP, "Zona", "guid", SguidZ)
            Dim xnEdificioEP As Chilkat.Xml = XMLPointerToPath(xP, "Edifici|Edificio|EP|Edificio")
            xnEdificioEP.SearchForAttribute(xnEdificioEP, "Zona", "guid", SguidZ)
            Dim xnEEZone As Chilkat.Xml = XMLPointerToPath(xnGRES, "Energia_Elettrica")
            ' Each zone lookup starts from its own parent and matches both the Zona element name
            ' and its guid attribute. The searches are independent, so a zone found under EP can
            ' still leave xnEE as Nothing if the same guid is absent under Energia_Elettrica.
            xnEE = xnEEZone.SearchForAttribute(xnEEZone, "Zona", "guid", SguidZ)
            Dim xnSUZone As Chilkat.Xml = XMLPointerToPath(xnGRES, "Dati_Dimensionali|Superficie_Utile")
            ' This is the zone counterpart of the Impianto path used in building mode, matched by
            ' the same SguidZ. It feeds only the Suh fallback for the heating area.
            xnImp = xnSUZone.SearchForAttribute(xnSUZone, "Zona", "guid", SguidZ)
            Dim xnEdifici As Chilkat.Xml = XMLPointerToPath(mFunctionXml.xmlProgetto, "Edifici|Edificio")
            xnEdifici.SearchForAttribute(xnEdifici, "Zona", "guid", SguidZ)
        End If


        ' Only the region name picks the list, and with Option Compare Text the test also ignores
        ' case. The two lists differ in both wording and length: 31 entries here and 32 in the
        ' other branch, so the same index names different entries.
        If LCase(XMLValueFromPath(mFunctionXml.xmlProgetto, "Dati_Climatici|Regione")) = "veneto" Then
            ' i is declared separately in each branch because a Dim inside an If block is scoped
            ' to that block. It holds one box's saved index at a time and is overwritten before
            ' each box is refilled.
            Dim i As Integer
            ' The selection is saved before Clear, which drops it, and is put back by position. An
            ' index therefore points at the same place even when the region, and with it the
            ' labels, changes. All twelve boxes must be filled in the same order, or saved choices
            ' move to other entries.
            i = cmbTipoImp1.SelectedIndex
            cmbTipoImp1.Items.Clear()
            ' Position in this list is what a saved index refers to. For example, index 8 here is
            ' TELERISCALDAMENTO, while index 8 in the national list is HP ad assorbimento
            ' aria-aria. A box restored to 8 after the region changes shows the other label.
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
            cmbTipoImp1.Items.Add("CENTRALIZZATO - COLONNE MONTANTI")
            cmbTipoImp1.Items.Add("CENTRALIZZATO - ZONE")
            cmbTipoImp1.Items.Add("CENTRALIZZATO - AEROTERMI")
            cmbTipoImp1.Items.Add("CENTRALIZZATO - VENTILCONVETTORI")
            cmbTipoImp1.Items.Add("CENTRALIZZATO - ALTRO")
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
            ' ALTRO is entry 30, the last index this list accepts. The national list ends one
            ' position later, at 31, so the highest index that list can produce has no counterpart
            ' here.
            cmbTipoImp1.Items.Add("ALTRO")
            ' Restoring after the refill keeps the user's choice across repeated calls. After a
            ' call where the box held only the simulated placeholder, the saved index is 0, so it
            ' lands on the first entry of the list.
            cmbTipoImp1.SelectedIndex = i


            ' Box 2 is refilled exactly like box 1. Later in this method it is also the box that
            ' loses its selection while heating is simulated, so an index restored here can be
            ' cleared again before the call returns.
            i = cmbTipoImp2.SelectedIndex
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
            ' A saved index of -1, meaning nothing chosen, is written back as -1 and leaves the
            ' box empty. Boxes the user never set therefore stay blank across refreshes and region
            ' changes.
            cmbTipoImp2.SelectedIndex = i


            ' Boxes 3, 4 and 6 to 12 are touched only by these region refills. Whatever index they
            ' hold is carried unchanged from call to call and from zone to zone, since nothing
            ' else in this method resets them.
            i = cmbTipoImp3.SelectedIndex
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
            cmbTipoImp3.SelectedIndex = i


            ' For box 4, as for the others, a saved index keeps its slot but not its wording.
            ' Index 19 shows EOLICO in this list, while the national list shows Teleriscaldamento
            ' at 19.
            i = cmbTipoImp4.SelectedIndex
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
            cmbTipoImp4.SelectedIndex = i


            ' Box 5 is refilled here like the rest. Further down it may be emptied again and given
            ' the single placeholder entry when the project's hot-water plant is marked as
            ' simulated.
            i = cmbTipoImp5.SelectedIndex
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
            cmbTipoImp5.SelectedIndex = i


            ' For box 6, index 21 reads VMC SENZA RECUPERO TERMICO here and Ventilatori in the
            ' national list. A stored choice in that slot changes meaning when the region changes.
            i = cmbTipoImp6.SelectedIndex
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
            cmbTipoImp6.SelectedIndex = i


            ' For box 7 the lighting entries sit at indexes 22 to 25 in both lists, in the same
            ' order: incandescent, fluorescent, LED and discharge. A lamp choice therefore keeps
            ' the same kind of lamp when the region changes.
            i = cmbTipoImp7.SelectedIndex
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
            cmbTipoImp7.SelectedIndex = i


            i = cmbTipoImp8.SelectedIndex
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
            cmbTipoImp8.SelectedIndex = i


            ' For box 9, index 26 is a rope lift in both lists. The national list then has a
            ' second rope-lift entry, so from index 27 on its entries sit one slot later. Index 27
            ' is ASCENSORE IDRAULICO here, while the national list places its hydraulic lift at
            ' 28.
            i = cmbTipoImp9.SelectedIndex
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
            cmbTipoImp9.SelectedIndex = i


            i = cmbTipoImp10.SelectedIndex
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
            cmbTipoImp10.SelectedIndex = i


            ' For box 11, index 0 is the first label of whichever list is shown: INDIVIDUALE -
            ' RADIATORI here, Caldaia standard in the national list. A box restored to 0 shows the
            ' current region's first entry.
            i = cmbTipoImp11.SelectedIndex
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
            cmbTipoImp11.SelectedIndex = i

            i = cmbTipoImp12.SelectedIndex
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
            cmbTipoImp12.SelectedIndex = i

        Else

            ' Same save, clear, refill and restore pattern as the Veneto lists, here with the
            ' national labels.
            Dim i As Integer
            ' For box 1 in this branch, an index saved while the Veneto list was shown keeps its
            ' number. For example, 30, which was ALTRO there, lands on Marciapiede mobile here
            ' because this list has one more entry.
            i = cmbTipoImp1.SelectedIndex
            cmbTipoImp1.Items.Clear()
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
            ' Altro sits at index 31, a position the Veneto list does not have. This is the only
            ' slot that exists in one list and not the other.
            cmbTipoImp1.Items.Add("Altro")
            cmbTipoImp1.SelectedIndex = i

            i = cmbTipoImp2.SelectedIndex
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
            cmbTipoImp2.SelectedIndex = i

            ' Heat pumps fill indexes 4 to 15 in three groups of four: electric, absorption and
            ' engine-driven. Each group lists aria-aria, aria-acqua, acqua-aria and acqua-acqua in
            ' that order, so index 9 is the absorption aria-acqua pump and index 14 the
            ' engine-driven acqua-aria pump.
            i = cmbTipoImp3.SelectedIndex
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
            cmbTipoImp3.SelectedIndex = i

            i = cmbTipoImp4.SelectedIndex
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
            cmbTipoImp4.SelectedIndex = i

            ' The index restored for box 5 here lasts only when the project's hot-water plant is
            ' not simulated. Otherwise the placeholder replaces this whole list before the method
            ' ends.
            i = cmbTipoImp5.SelectedIndex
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
            cmbTipoImp5.SelectedIndex = i

            i = cmbTipoImp6.SelectedIndex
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
            cmbTipoImp6.SelectedIndex = i

            ' Entries 16 to 21 here cover solar thermal, photovoltaic, cogeneration, district
            ' heating, wind and fans. In the Veneto list the same positions hold SCALDA ACQUA GAS
            ' through VMC SENZA RECUPERO TERMICO, so those slots differ in meaning between
            ' regions.
            i = cmbTipoImp7.SelectedIndex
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
            cmbTipoImp7.SelectedIndex = i

            i = cmbTipoImp8.SelectedIndex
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
            cmbTipoImp8.SelectedIndex = i

            i = cmbTipoImp9.SelectedIndex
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
            cmbTipoImp9.SelectedIndex = i

            i = cmbTipoImp10.SelectedIndex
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
            cmbTipoImp10.SelectedIndex = i

            i = cmbTipoImp11.SelectedIndex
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
            cmbTipoImp11.SelectedIndex = i

            i = cmbTipoImp12.SelectedIndex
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
            cmbTipoImp12.SelectedIndex = i
        End If
        ' Codes not above 1 get fixed residential labels, with exactly 1 giving the bis variant.
        ' Codes above 1 show the stored description. Example: Codice 1 gives the bis text, 0 gives
        ' the plain E1(1) text, and 3 shows whatever Descrizione holds.
        If LoadNum(XMLValueFromPath(xnGP, "Destinazione_Uso|Codice")) <= 1 Then
            If LoadNum(XMLValueFromPath(xnGP, "Destinazione_Uso|Codice")) = 1 Then
                lblDestUso.Text = "E1(1)bis collegi, luoghi di ricovero, case di pena, caserme, conventi"
            Else
                lblDestUso.Text = "E1(1) abitazioni adibite a residenza con carattere continuativo"
            End If
        Else
            ' For any code above 1 the label takes the Descrizione text of the section's
            ' performance node exactly as stored, with no fixed wording added.
            lblDestUso.Text = XMLValueFromPath(xnGP, "Destinazione_Uso|Descrizione")
        End If
        ' The code is shown as LoadNum parses it, so what appears here matches the value the test
        ' above used.
        lblDestUsoCodice.Content = LoadNum(XMLValueFromPath(xnGP, "Destinazione_Uso|Codice"))
        ' This is called before imgFoto is reset and before the picture node is read from
        ' mFunctionXml.xmlImmagineEdificio. Any image left on imgFoto before the reset is replaced
        ' by the steps that follow.
        caricaFotoEdificioDaAggiorna()
        ' Clearing first means a project without a photo, or one whose save fails, shows no image
        ' instead of the previous one.
        imgFoto.Source = Nothing
        Dim xnFoto As Chilkat.Xml
        ' The picture comes from the project image tree, not from the calculation result. The
        ' building and every zone therefore show the same photo.
        xnFoto = XMLPointerToPath(mFunctionXml.xmlImmagineEdificio, "immagine")
        If xnFoto IsNot Nothing Then
            Dim spath As String
            ' GetTempFileName creates an empty .tmp file, and swapping the extension gives a
            ' second path that SaveBinaryContent writes. Replace acts on every ".tmp" in the full
            ' path, not only the extension. Both files are deleted once the image is loaded.
            spath = System.IO.Path.GetTempFileName
            ' The original .tmp path is kept so that the file created by GetTempFileName can be
            ' removed at the end, separately from the .jpg written under the derived name.
            Dim sTmpPath As String = spath
            ' For example, tmpA1B2.tmp becomes tmpA1B2.jpg in the same folder. The empty .tmp file
            ' stays on disk until the first delete below.
            spath = spath.Replace(".tmp", ".jpg")
            ' Chilkat decodes the node's binary content into the file and returns False on
            ' failure. It is called with no unzip, no decryption and no password.
            If xnFoto.SaveBinaryContent(spath, False, False, "") Then
                Dim converterD As System.Windows.Media.ImageSourceConverter
                ' The whole file is read into a byte array before conversion, so the image is
                ' decoded from memory. No handle stays open on the .jpg when the deletes below
                ' run.
                converterD = New System.Windows.Media.ImageSourceConverter()
                imgFoto.Source = Nothing
                ' The converter loads the image from the bytes of the file just written.
                imgFoto.Source = converterD.ConvertFrom(System.IO.File.ReadAllBytes(spath))
            End If
            ' File.Delete does not throw for a missing file. When SaveBinaryContent writes
            ' nothing, the second delete finds no .jpg and does nothing, while the .tmp file is
            ' still removed.
            System.IO.File.Delete(sTmpPath)
            System.IO.File.Delete(spath)
        End If
        ' Region, municipality, coordinates and climate zone come from the project's climate data,
        ' so they are the same for the building and every zone. The same Regione text chose the
        ' plant lists above, so this label and the lists agree.
        lblRegione.Content = XMLValueFromPath(mFunctionXml.xmlProgetto, "Dati_Climatici|Regione")
        lblComune.Content = XMLValueFromPath(mFunctionXml.xmlProgetto, "Dati_Climatici|Comune")
        ' Rounded to six decimals before display, so 45.43845678 becomes 45.438457. The implicit
        ' conversion to text uses the current culture's decimal separator.
        txtLatGis.Text = Math.Round(LoadNum(XMLValueFromPath(mFunctionXml.xmlProgetto, "Dati_Climatici|Latitudine")), 6)
        ' Longitude is read from Longitudine_Progetto, a different node name from the Latitudine
        ' used just above, and gets the same six-decimal rounding.
        txtLongGIS.Text = Math.Round(LoadNum(XMLValueFromPath(mFunctionXml.xmlProgetto, "Dati_Climatici|Longitudine_Progetto")), 6)
        ' The climate zone is shown as stored text, with no numeric conversion.
        lblZona.Content = XMLValueFromPath(mFunctionXml.xmlProgetto, "Dati_Climatici|Zona_Climatica")
        ' The heating area label is reset to zero on every call and then written, so each zone
        ' or the whole building shows its own value, and the label stays zero when heating is
        ' absent.
        lblSURisc.Content = 0
        ' Option Compare Text makes this also match "true" or "TRUE".
        If XMLValueFromPath(xnGP, "Servizi_Energetici|Riscaldamento|Presente") = "True" Then
            ' A stored heating area of zero or less counts as absent and sends the label to the
            ' Suh fallback. Only a positive value is shown in the N02 format.
            If LoadNum(XMLValueFromPath(xnGP, "Servizi_Energetici|Riscaldamento|Superficie_Utile")) > 0 Then
                ' Two formats reach the same label. N02 adds group separators, so 1234.5
                ' becomes "1,234.50" in an English culture, while the fallback below gives
                ' 1234.5. Anything reading the label back must accept both.
                lblSURisc.Content = LoadNum(XMLValueFromPath(xnGP, "Servizi_Energetici|Riscaldamento|Superficie_Utile")).ToString("N02")
            Else
                ' With no stored heating area, the value falls back to Suh from the
                ' useful-area plant node of the section.
                lblSURisc.Content = Math.Round(LoadNum(XMLValueFromPath(xnImp, "Suh")), 2)
            End If
        End If


        ' Like the heating area, the volume is overwritten on every call.
        lblVRisc.Content = Math.Round(LoadNum(XMLValueFromPath(xnGP, "Volume_Lordo")), 2)
        ' Cooling area and volume are only defaulted when empty or zero, so edits in these boxes
        ' survive refreshes. The area copies the heating label, so it must be set after that
        ' label.
        If XMLValueFromPath(xnGP, "Servizi_Energetici|Raffrescamento|Presente") = "True" Then
            If LoadNum(txtSuRaff.Text) = 0 Then
                ' The heating label's Content is converted to text on assignment. An N02 value
                ' such as "120.50", or one with a group separator, is copied exactly as the label
                ' shows it.
                txtSuRaff.Text = lblSURisc.Content
            End If
            If LoadNum(txtVolumeRaff.Text) = 0 Then
                ' The default volume is the same rounded Volume_Lordo that lblVRisc shows. For
                ' example, 350.456 becomes 350.46 in both places.
                txtVolumeRaff.Text = Math.Round(LoadNum(XMLValueFromPath(xnGP, "Volume_Lordo")), 2)
            End If
        End If
        ' The service checkboxes are always overwritten from the results, unlike the defaulted
        ' area and volume fields.
        chk1Risc.IsChecked = LoadBool(XMLValueFromPath(xnGP, "Servizi_Energetici|Riscaldamento|Presente"))
        ' Each checkbox follows its own Presente flag through LoadBool. The heating and cooling
        ' tests above instead compare the same text against "True".
        chk2Raff.IsChecked = LoadBool(XMLValueFromPath(xnGP, "Servizi_Energetici|Raffrescamento|Presente"))
        chk3Vent.IsChecked = LoadBool(XMLValueFromPath(xnGP, "Servizi_Energetici|Ventilazione|Presente"))
        chk4Acs.IsChecked = LoadBool(XMLValueFromPath(xnGP, "Servizi_Energetici|Acqua_Calda_Sanitaria|Presente"))
        chk5Ill.IsChecked = LoadBool(XMLValueFromPath(xnGP, "Servizi_Energetici|Illuminazione|Presente"))
        chk6Trasp.IsChecked = LoadBool(XMLValueFromPath(xnGP, "Servizi_Energetici|Trasporto|Presente"))
        ' These summary fields copy the values settled above, so they must stay after the
        ' defaulting steps.
        TxtSUH.Content = lblSURisc.Content
        ' txtSuRaff is never cleared in this method. When the current section has no cooling it
        ' still holds the last value it was given, by default or by the user, and TxtSUC repeats
        ' that value.
        TxtSUC.Content = txtSuRaff.Text
        ' txtVolH always shows the current section's rounded gross volume, matching lblVRisc.
        ' txtVolC below follows the default-only-when-zero rule instead.
        txtVolH.Content = Math.Round(LoadNum(XMLValueFromPath(xnGP, "Volume_Lordo")), 2)
        If XMLValueFromPath(xnGP, "Servizi_Energetici|Raffrescamento|Presente") = "True" Then
            ' txtVolC is a second cooling-volume box, defaulted independently of txtVolumeRaff. A
            ' value typed into one is not copied to the other.
            If LoadNum(txtVolC.Text) = 0 Then
                txtVolC.Text = Math.Round(LoadNum(XMLValueFromPath(xnGP, "Volume_Lordo")), 2)
            End If
        End If
        ' Dispersing surface and S/V are shown unrounded, unlike the values around them.
        txtSD.Content = LoadNum(XMLValueFromPath(xnGP, "Riscaldamento|Superficie_Disperdente"))
        ' S/V is shown as stored in the heating node. It is not recomputed from the dispersing
        ' surface and volume shown beside it.
        txtSV.Content = LoadNum(XMLValueFromPath(xnGP, "Riscaldamento|Rapporto_SV"))
        txtEPHnd.Content = Math.Round(LoadNum(XMLValueFromPath(xnGP, "Riscaldamento|Epiinvol")), 2)
        ' These two checks come from the minimum-requirements tree, not from the performance
        ' results.
        txtAsol.Content = LoadNum(XMLValueFromPath(xnRMP, "Globale|Altre_Verifiche|Verifica_ASolEst|Valore"))
        txtYIE.Content = LoadNum(XMLValueFromPath(xnRMP, "Globale|Altre_Verifiche|Verifica_YIE|Valore"))
        ' The three global indicators come from the Globale node of the section's performance
        ' data. EPglTot is read as stored and is not computed here from the non-renewable and
        ' renewable values shown next to it.
        txtEpglnren.Content = Math.Round(LoadNum(XMLValueFromPath(xnGP, "Globale|EPgl")), 2)
        txtEpglRen.Content = Math.Round(LoadNum(XMLValueFromPath(xnGP, "Globale|EPglren")), 2)
        txtEpglTot.Content = Math.Round(LoadNum(XMLValueFromPath(xnGP, "Globale|EPglTot")), 2)
        ' Sums the Eelpvexp attribute values, divides by 1000 and rounds to two decimals.
        ' Attributes summing to 2500 show 2.5.
        txtENEspo.Content = Math.Round(LoadNum(XMLSumArrayOfAttributes(XMLPointerToPath(xnEE, "Eelpvexp"))) / 1000, 2)
        ' The carrier name is shown only when some energy is exported. Zero leaves it empty.
        If LoadNum(txtENEspo.Content) > 0 Then
            ' The carrier text is the fixed node name Energia_Elettrica, not a value read from the
            ' results.
            txtVettoreEspo.Content = "Energia_Elettrica"
        Else
            ' Writing Nothing empties the label. A section without export does not keep a carrier
            ' name from a previous call.
            txtVettoreEspo.Content = Nothing
        End If


        ' xnSI is reused: first for the heating services of the project's building, then for its
        ' hot-water services.
        Dim xnSI As Chilkat.Xml
        ' The simulated-plant flags are read at building level from the project, so they also
        ' apply in zone mode.
        xnSI = XMLPointerToPath(mFunctionXml.xmlProgetto, "Edifici|Edificio|Dati_Generali|Servizi_Inclusi|Riscaldamento")
        ' This runs after the region lists are filled and replaces cmbTipoImp1's list for this
        ' call. Moving it before the refill would let the refill undo the placeholder.
        If XMLValueFromPath(xnSI, "Impianto_Simulato") = "True" Then
            cmbTipoImp1.IsEnabled = False
            cmbTipoImp1.Items.Clear()
            cmbTipoImp1.Items.Add("SIMULATO IN QUANTO ASSENTE")
            ' Index 0 selects the single placeholder entry, and the disabled box cannot be
            ' changed.
            cmbTipoImp1.SelectedIndex = 0

            cmbTipoImp2.IsEnabled = False
            ' While heating is simulated, the second box keeps its items but loses its selection.
            cmbTipoImp2.SelectedIndex = -1
        Else
            ' Enabled state persists on the control, so after a simulated case both boxes must be
            ' re-enabled here explicitly.
            cmbTipoImp1.IsEnabled = True
            cmbTipoImp2.IsEnabled = True
            ' Exactly one item is the size of the placeholder list set in the simulated branch.
            ' The region lists hold 31 or 32 entries.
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
                ' This refill leaves no entry selected, unlike the region refills, which restore
                ' the saved index.
                cmbTipoImp1.SelectedIndex = -1
            End If
        End If


        xnSI = XMLPointerToPath(mFunctionXml.xmlProgetto, "Edifici|Edificio|Dati_Generali|Servizi_Inclusi|Acqua_Calda_Sanitaria")
        ' Same handling for Acqua_Calda_Sanitaria, which drives cmbTipoImp5 only.
        If XMLValueFromPath(xnSI, "Impianto_Simulato") = "True" Then
            ' Unlike the heating case, no second box is disabled or deselected for hot water. Only
            ' cmbTipoImp5 changes.
            cmbTipoImp5.IsEnabled = False
            cmbTipoImp5.Items.Clear()
            cmbTipoImp5.Items.Add("SIMULATO IN QUANTO ASSENTE")
            cmbTipoImp5.SelectedIndex = 0
        Else
            ' Re-enabled for the same reason as the heating boxes.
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


        ' Efficiency and EP indicators are rounded to two decimals. Math.Round defaults to
        ' round-half-to-even, so 1.125 shows as 1.12.
        lblEtaH.Content = Math.Round(LoadNum(XMLValueFromPath(xnGP, "Riscaldamento|Etagms")), 2)
        ' Cooling reads Etagms, the same node name as heating, under its own service node. Hot
        ' water reads Etagacs instead.
        lblEtaC.Content = Math.Round(LoadNum(XMLValueFromPath(xnGP, "Raffrescamento|Etagms")), 2)
        lblEtaACS.Content = Math.Round(LoadNum(XMLValueFromPath(xnGP, "Acqua_Calda_Sanitaria|Etagacs")), 2)
        lblEPnRenC.Content = Math.Round(LoadNum(XMLValueFromPath(xnGP, "Raffrescamento|EP")), 2)
        ' Each non-renewable label reads the EP node of its own service. Ventilation, lighting and
        ' transport have EP labels but no efficiency label.
        lblEPnRenH.Content = Math.Round(LoadNum(XMLValueFromPath(xnGP, "Riscaldamento|EP")), 2)
        lblEPnRenW.Content = Math.Round(LoadNum(XMLValueFromPath(xnGP, "Acqua_Calda_Sanitaria|EP")), 2)
        lblEPnRenVent.Content = Math.Round(LoadNum(XMLValueFromPath(xnGP, "Ventilazione|EP")), 2)
        lblEPnRenIll.Content = Math.Round(LoadNum(XMLValueFromPath(xnGP, "Illuminazione|EP")), 2)
        lblEPnRenT.Content = Math.Round(LoadNum(XMLValueFromPath(xnGP, "Trasporto|EP")), 2)

        ' The renewable parts come from the EPren nodes of the same services.
        lblEPRenH.Content = Math.Round(LoadNum(XMLValueFromPath(xnGP, "Riscaldamento|EPren")), 2)
        lblEPRenC.Content = Math.Round(LoadNum(XMLValueFromPath(xnGP, "Raffrescamento|EPren")), 2)
        lblEpRenW.Content = Math.Round(LoadNum(XMLValueFromPath(xnGP, "Acqua_Calda_Sanitaria|EPren")), 2)
        lblEpRenVent.Content = Math.Round(LoadNum(XMLValueFromPath(xnGP, "Ventilazione|EPren")), 2)
        lblEpRenIll.Content = Math.Round(LoadNum(XMLValueFromPath(xnGP, "Illuminazione|EPren")), 2)
        lblEPRenT.Content = Math.Round(LoadNum(XMLValueFromPath(xnGP, "Trasporto|EPren")), 2)
        ' Designer details come from the project, so they are the same for every zone.
        txtNomeP.Content = XMLValueFromPath(mFunctionXml.xmlProgetto, "Dati_Progettista|Tecnico_Abilitato|Nome")
        txtIndirizzoP.Content = XMLValueFromPath(mFunctionXml.xmlProgetto, "Dati_Progettista|Tecnico_Abilitato|Indirizzo")
        txtEmailP.Content = XMLValueFromPath(mFunctionXml.xmlProgetto, "Dati_Progettista|Tecnico_Abilitato|Email")
        ' The telephone label reads the Telefono_Email node, a different node from the Email read
        ' just above.
        txtTelefonoP.Content = XMLValueFromPath(mFunctionXml.xmlProgetto, "Dati_Progettista|Tecnico_Abilitato|Telefono_Email")
        txtTitoloP.Content = XMLValueFromPath(mFunctionXml.xmlProgetto, "Dati_Progettista|Tecnico_Abilitato|Titolo")
        txtOrdineP.Content = XMLValueFromPath(mFunctionXml.xmlProgetto, "Dati_Progettista|Tecnico_Abilitato|Ordine_Iscrizione")
        ' Unlike the other designer fields, the role is written to a Text property rather than to
        ' Content.
        txtInfoP.Text = XMLValueFromPath(mFunctionXml.xmlProgetto, "Dati_Progettista|Tecnico_Abilitato|Ruolo_Rispetto_Edificio")

        ' Only these locals are reset. xP, xRMP and the nodes local to the zone branch go out of
        ' scope when the method returns. Resetting xnGRES does not touch the caller's xnRes, which
        ' it only referenced.
        xnImp = Nothing

        xnFoto = Nothing
        xnEE = Nothing
        xnRMP = Nothing
        xnGP = Nothing
        xnSI = Nothing
        xnGRES = Nothing

    End Sub

End Class
