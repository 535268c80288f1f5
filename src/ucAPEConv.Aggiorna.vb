Option Compare Text

Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading
Imports C1.WPF.FlexGrid
Imports IXDEZA.CTAB
Imports System.Windows.Controls


Partial Public Class ucAPEConv
    Inherits UserControl

    ''' <summary>
    ''' Fills the whole screen from xnRes plus the project and result documents. It writes only to
    ''' controls and to epglnrenrifStandard.
    ''' </summary>
    Private Sub Aggiorna(sezione As String, xnRes As Chilkat.Xml, SguidZ As String)


        'selezione a seconda della sezione su cui voglio estrarre i dati
        Dim xnResP As Chilkat.Xml = XMLPointerToPath(xmlResPEr, "Requisiti_Minimi")
        ' Edificio_Zero is read from the same xmlResPEr document as Requisiti_Minimi on the line
        ' above. Its Edificio child becomes xnTempAP, and that node is the only source of the
        ' txtZero mark further down.
        Dim xnEdifZero As Chilkat.Xml = XMLPointerToPath(xmlResPEr, "Edificio_Zero")
        ' This node comes from xmlResP, a different member from the xmlResPEr used by the two
        ' lines above.
        Dim xnEdifRif As Chilkat.Xml = XMLPointerToPath(xmlResP, "Edificio_Riferimento")

        ' xnRisA is the caller's node. The xnEP, xnsol, xnNewCombustibileEsterno and xnCom nodes
        ' are found under it, so they are the only reads of xnRes. xnAP and xnTempAP come from
        ' xmlResPEr instead.
        Dim xnRisA As Chilkat.Xml
        Dim xnEP As Chilkat.Xml
        Dim xnAP As Chilkat.Xml
        Dim xnTempAP As Chilkat.Xml
        Dim xnCom As Chilkat.Xml
        Dim xnsol As Chilkat.Xml
        ' Points at Energia_Elettrica|Impianto of the result. It is read only once, near the end,
        ' to fill ee_esportata.
        Dim xnNewCombustibileEsterno As Chilkat.Xml
        ' Holds the fuel id of the current Vettore_Energetico node inside the loop. If LoadNum
        ' gives a fractional value, the implicit conversion to Integer rounds it to a whole number
        ' before the Select Case sees it.
        Dim intChecked As Integer

        ' Assignment copies the reference, so xnRisA and xnRes are the same node. Setting xnRisA
        ' to Nothing at the end therefore leaves the caller's xnRes untouched.
        xnRisA = xnRes
        ' Single keeps about seven significant digits. That is enough here, since the value is
        ' only ever shown rounded to whole units.
        Dim Volume As Single


        ' With no result node nothing on the screen is touched, so all controls keep whatever the
        ' previous call left in them.
        If Not xnRisA Is Nothing Then

            ' Only a "Edificio" section assigns xnEP, xnAP, xnsol and xnTempAP. For any other
            ' section they stay Nothing, and every later read through them gets no node. Option
            ' Compare Text makes this and every other string comparison in the file
            ' case-insensitive.
            If sezione = "Edificio" Then

                ' The result's EP|Edificio node supplies the gross volume, the fuel consumption
                ' list, the service areas and etaIlluminazione read further down.
                xnEP = XMLPointerToPath(xnRisA, "EP|Edificio")
                ' xnAP comes from the Requisiti_Minimi node of xmlResPEr, not from xnRes. The
                ' class, the EP indices, the check states, the photovoltaic figures and
                ' epglnrenrifStandard are therefore all read from that document.
                xnAP = XMLPointerToPath(xnResP, "Edificio")

                XMLPointerToPath(xnEdifRif, "Edifici|Edificio|EP|Edificio")

                XMLPointerToPath(xnRisA, "Energia_Elettrica|Impianto")

                ' Only this branch assigns it. For any other section the local keeps Nothing, the
                ' VB default for an unassigned reference, when it is passed to XMLPointerToPath
                ' near the end.
                xnNewCombustibileEsterno = XMLPointerToPath(xnRisA, "Energia_Elettrica|Impianto")
                XMLPointerToPath(xmlProgetto, "Edifici|Edificio")
                ' Source of the useful surface shown in lblSURisc. That label is in turn the
                ' fallback for the four service areas computed at the end.
                xnsol = XMLPointerToPath(xnRisA, "Dati_Dimensionali|Superficie_Utile|Impianto")
                ' xnTempAP is used for nothing but the txtZero mark.
                xnTempAP = XMLPointerToPath(xnEdifZero, "Edificio")

            End If


            '****caricamento impianti per edificio
            Dim index As Integer
            ' Call discards any return value, so these four lines run only for their effect on
            ' cImpiantoConv. They run before any control on this screen is filled.
            Call cImpiantoConv.GetServizioH()
            Call cImpiantoConv.GetServizioC()
            Call cImpiantoConv.GetServizioW()
            Call cImpiantoConv.GetImpianto()

            'Altre fonti e prodotti rinnovabili
            index = cmbTipoImp6.SelectedIndex
            ' Clearing Items resets SelectedIndex to -1, so the current selection is saved first
            ' and restored after the rebuild. The restore is by position: inserting, removing or
            ' reordering an entry shifts the meaning of every saved index after it. A saved -1
            ' restores no selection.
            cmbTipoImp6.Items.Clear()
            ' The list holds 32 entries, so a restored index runs from 0 (Caldaia standard) to 31
            ' (Altro). Example: a saved 17 reselects Impianto fotovoltaico after the rebuild.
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
            ' Clearing a list that has a selection changes the selection to -1, and this line
            ' changes it again to the restored index. Any SelectionChanged handler on the combo
            ' therefore runs for both steps.
            cmbTipoImp6.SelectedIndex = index

            ' Same rebuild and restore as cmbTipoImp6. Each combo restores its own index against
            ' its own list, so a change to the entries must be repeated in every list to keep the
            ' same positions meaning the same plant type.
            index = cmbTipoImp7.SelectedIndex
            ' Only cmbTipoImp6 to cmbTipoImp12 are rebuilt in this method, each with the same 32
            ' entries in the same order.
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
            cmbTipoImp7.SelectedIndex = index

            ' Same save, rebuild and restore for cmbTipoImp8.
            index = cmbTipoImp8.SelectedIndex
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
            cmbTipoImp8.SelectedIndex = index

            index = cmbTipoImp9.SelectedIndex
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
            cmbTipoImp9.SelectedIndex = index

            index = cmbTipoImp10.SelectedIndex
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
            cmbTipoImp10.SelectedIndex = index

            index = cmbTipoImp11.SelectedIndex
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
            cmbTipoImp11.SelectedIndex = index

            ' Last of the rebuilt combos. After it, cmbTipoImp6 to cmbTipoImp12 each again hold 32
            ' entries, with their previous positions selected.
            index = cmbTipoImp12.SelectedIndex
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
            cmbTipoImp12.SelectedIndex = index

            ' Built from xnRisA for every section, because it needs neither xnAP nor xnEP.
            lblDestUso.Text = CaricaDestinazioniUso(xnRisA)
            ' Starts at the first entry of the list built from xnRisA.
            lblDestUsoIndex.Content = 1

            ' It runs before the lookup in xmlImmagineEdificio below, so the photo code sees
            ' whatever that document holds after this call.
            caricaFotoEdificioDaAggiorna()
            ' Cleared first, so a missing "immagine" node or a failed save leaves no image instead
            ' of the previous building's photo.
            imgFoto.Source = Nothing

            ' With no immagine node, the control stays empty from the clear above.
            Dim xnFoto As Chilkat.Xml = XMLPointerToPath(xmlImmagineEdificio, "immagine")
            If xnFoto IsNot Nothing Then
                ' GetTempFileName creates an empty file with a unique name in the temp folder. The
                ' file is deleted at once so that only its name is reused, with the extension
                ' swapped. Example: tmpA1B2.tmp becomes tmpA1B2.jpg.
                Dim FTmp As String = IO.Path.GetTempFileName()
                IO.File.Delete(FTmp)
                FTmp = FTmp.Replace(".tmp", ".jpg")
                ' The node content is saved with no decompression and no decryption. Only a
                ' successful save loads the file into the control.
                If xnFoto.SaveBinaryContent(FTmp, False, False, "") Then
                    ' The bytes are read into memory before ConvertFrom decodes them, so the image
                    ' holds no handle on the file and the Delete below can remove it.
                    Dim imgsc As ImageSourceConverter = New ImageSourceConverter()
                    imgFoto.Source = Nothing : imgFoto.Source = imgsc.ConvertFrom(IO.File.ReadAllBytes(FTmp))
                End If
                ' Runs whether or not the save succeeded. File.Delete raises no error when the
                ' file does not exist.
                IO.File.Delete(FTmp)
            End If

            ' Climate data come from the project, not from xnRes, so they are filled for every
            ' section.
            lblRegione.Content = XMLValueFromPath(xmlProgetto, "Dati_Climatici|Regione")

            ' The climate labels show the raw strings from xmlProgetto with no conversion. Only
            ' the two coordinates are parsed and rounded.
            lblComune.Content = XMLValueFromPath(xmlProgetto, "Dati_Climatici|Comune")

            ' Coordinates keep six decimals. Example: 12.34567891 → 12.345679.
            txtLatGis.Text = Math.Round(LoadNum(XMLValueFromPath(xmlProgetto, "Dati_Climatici|Latitudine")), 6)


            ' The rounded Double becomes text through VB's implicit conversion, which uses the
            ' current culture. The decimal separator therefore follows the system settings, so
            ' 9.123457 may show as 9,123457.
            txtLongGIS.Text = Math.Round(LoadNum(XMLValueFromPath(xmlProgetto, "Dati_Climatici|Longitudine_Progetto")), 6)


            lblProvincia.Content = XMLValueFromPath(xmlProgetto, "Dati_Climatici|Provincia")

            lblIstat.Content = XMLValueFromPath(xmlProgetto, "Dati_Climatici|Codice_Istat")

            ' Degree days and zone are shown exactly as stored, even though they are numbers or
            ' codes.
            lblGG.Content = XMLValueFromPath(xmlProgetto, "Dati_Climatici|Gradi_Giorno")

            lblZona.Content = XMLValueFromPath(xmlProgetto, "Dati_Climatici|Zona_Climatica")


            ' All six boxes are cleared first, so a service whose APEC flag is off always ends
            ' unchecked.
            chk1Risc.IsChecked = False
            chk2Raff.IsChecked = False
            chk3Vent.IsChecked = False
            chk4Acs.IsChecked = False
            chk5Ill.IsChecked = False
            chk6Trasp.IsChecked = False

            ' The same APEC flags decide below whether each service's EP values are read or forced
            ' to 0, so an unchecked service always shows zero indices.
            If APECH Then
                chk1Risc.IsChecked = True
            End If

            If APECC Then
                chk2Raff.IsChecked = True
            End If

            If APECV Then
                chk3Vent.IsChecked = True
            End If

            If APECW Then
                chk4Acs.IsChecked = True
            End If

            If APECL Then
                chk5Ill.IsChecked = True
            End If


            If APECT Then
                chk6Trasp.IsChecked = True
            End If


            ' A volume of 0 is the signal for the test further down to read the volume back from
            ' lblVRisc.
            Volume = 0

            ' Two decimals. xnsol is set only for the "Edificio" section.
            lblSURisc.Content = Math.Round(LoadNum(XMLValueFromPath(xnsol, "ApeConvenzionale")), 2)

            ' An existing volume text wins over the XML. Volume_Lordo is read only when the box is
            ' empty, so a value already shown, or typed by the user, survives every later call.
            If lblVRisc.Text = "" Then

                ' The unrounded figure stays in Volume for the S/V ratio, while the box shows it
                ' rounded. Example: Volume_Lordo 1234.6 gives 1235 in the box and 1234.6 in the
                ' ratio.
                Volume = LoadNum(XMLValueFromPath(xnEP, "Volume_Lordo"))

                lblVRisc.Text = Math.Round(Volume, 0)

            End If


            ' Reached when the box already had text or when Volume_Lordo was 0. The volume is then
            ' read back from the box, so the S/V ratio below always uses the figure on screen.
            If Volume = 0 Then
                ' Whatever LoadNum returns for the box text becomes the volume. If that is also 0,
                ' the S/V ratio is not computed.
                Volume = LoadNum(lblVRisc.Text)

            End If


            Dim StatoVerifica As String

            ' The winter check state chooses which of the three imgBlknInv markers is hidden.
            StatoVerifica = XMLValueFromPath(xnAP, "ApeConvenzionale|Riscaldamento|Verifica")

            ' Only "Alta", "Media" and "Bassa" are recognised, and each hides exactly one of the
            ' three marker images (1, 2, 3 in that order). Any other value, including a missing
            ' node, leaves the visibilities from the previous call.
            If StatoVerifica = "Alta" Then

                ' Hidden keeps the image's place in the layout, unlike Collapsed, so hiding one
                ' marker does not shift the other two.
                imgBlknInv1.Visibility = Windows.Visibility.Hidden
                imgBlknInv2.Visibility = Windows.Visibility.Visible
                imgBlknInv3.Visibility = Windows.Visibility.Visible

            ElseIf StatoVerifica = "Media" Then

                imgBlknInv1.Visibility = Windows.Visibility.Visible
                imgBlknInv2.Visibility = Windows.Visibility.Hidden
                imgBlknInv3.Visibility = Windows.Visibility.Visible

            ElseIf StatoVerifica = "Bassa" Then

                imgBlknInv1.Visibility = Windows.Visibility.Visible
                imgBlknInv2.Visibility = Windows.Visibility.Visible
                imgBlknInv3.Visibility = Windows.Visibility.Hidden

            End If


            ' Same three-state rule for the summer check images.
            StatoVerifica = XMLValueFromPath(xnAP, "ApeConvenzionale|Raffrescamento|Verifica")

            If StatoVerifica = "Alta" Then

                imgBlknEst1.Visibility = Windows.Visibility.Hidden
                imgBlknEst2.Visibility = Windows.Visibility.Visible
                imgBlknEst3.Visibility = Windows.Visibility.Visible

            ElseIf StatoVerifica = "Media" Then

                imgBlknEst1.Visibility = Windows.Visibility.Visible
                imgBlknEst2.Visibility = Windows.Visibility.Hidden
                imgBlknEst3.Visibility = Windows.Visibility.Visible

            ElseIf StatoVerifica = "Bassa" Then

                imgBlknEst1.Visibility = Windows.Visibility.Visible
                imgBlknEst2.Visibility = Windows.Visibility.Visible
                imgBlknEst3.Visibility = Windows.Visibility.Hidden

            End If

            txtZero.Text = ""
            ' Only the text "True" marks the box; with Option Compare Text "true" matches as well.
            ' Any other value, or a missing node, leaves it empty.
            If XMLValueFromPath(xnTempAP, "Globale|Verifica") = "True" Then
                txtZero.Text = "X"
            End If

            ' The class is shown exactly as stored, with no mapping or validation.
            txtClasse.Text = XMLValueFromPath(xnAP, "ApeConvenzionale|Classe")

            ' The limit comes from the Requisiti_Minimi node, not xnAP, so it is read whatever the
            ' section.
            lblEphndlim.Content = Math.Round(LoadNum(XMLValueFromPath(xnResP, "Globale|EP|Limite")), 2)

            ' Reads the same path as txtEpglnren further down; both show the same value.
            txtEpgl.Text = Math.Round(LoadNum(XMLValueFromPath(xnAP, "ApeConvenzionale|EP")), 2)

            ' Every consumption row and the three "Altro" lists are reset before the loop. A fuel
            ' missing from this result therefore shows unchecked and empty, not the value from the
            ' last call.
            cmbFontiAltro.Items.Clear()
            ' The three Altro combos stay disabled unless the loop meets at least one node with id
            ' 13. Such a node enables all three again.
            cmbFontiAltro.IsEnabled = False
            cmbFontiUmAltro.Items.Clear()
            cmbFontiUmAltro.IsEnabled = False
            cmbFontiVal.Items.Clear()
            cmbFontiVal.IsEnabled = False

            lblFonti1.Content = ""
            chkFonti1.IsChecked = False
            ' -1 clears the unit selection. The loop sets an index only for a recognised unit, so
            ' an unknown unit shows as blank.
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

            ' Row 14 has no label or unit combo of its own to reset. Its values live in the three
            ' Altro lists cleared above.
            chkFonti14.IsChecked = False

            ' The walk starts at this node and continues across every following sibling. If the
            ' lookup gives no node, the loop body never runs and every row stays as reset.
            xnCom = XMLPointerToPath(xnEP, "Globale|Consumo_Combustibile_Totale|Vettore_Energetico")

            While Not xnCom Is Nothing
                ' Ids 0 to 12 fill rows 1 to 13, and id 13 fills the "Altro" row. Any other id is
                ' skipped. If two nodes carry the same id 0 to 12, the later node overwrites the
                ' earlier one.
                intChecked = LoadNum(XMLValueFromPath(xnCom, "Combustibile_id192"))

                Select Case (intChecked)

                    Case 0
                        ' Row 1: tick the box, show the rounded consumption, then map the unit.
                        chkFonti1.IsChecked = True
                        ' Consumption is shown to whole units. Math.Round uses round-half-to-even,
                        ' so 1234.5 shows as 1234 and 1235.5 as 1236.
                        lblFonti1.Content = Math.Round(LoadNum(XMLValueFromPath(xnCom, "Combustibile_Consumo")), 0)

                        ' Each Case is its own block in VB, so every branch can declare its own
                        ' combustibile without a name clash.
                        Dim combustibile As String

                        combustibile = XMLValueFromPath(xnCom, "Combustibile_Unita_Misura")

                        ' Unit codes map to fixed positions in every cmbFontiUm list: Nm³ = 0, l =
                        ' 1, kg = 2, kWh = 3. Any other unit leaves the -1 set during the reset,
                        ' so nothing is selected.
                        If combustibile = "Nm³" Then
                            cmbFontiUm1.SelectedIndex = 0
                        ElseIf combustibile = "l" Then
                            ' With Option Compare Text the match ignores case, so "L" and "KG"
                            ' select the same positions as "l" and "kg".
                            cmbFontiUm1.SelectedIndex = 1
                        ElseIf combustibile = "kg" Then
                            cmbFontiUm1.SelectedIndex = 2
                        ElseIf combustibile = "kWh" Then
                            cmbFontiUm1.SelectedIndex = 3
                        End If

                    ' Rows 2 to 13 repeat the row 1 steps with their own check box, label and unit
                    ' combo. Id n always lands in row n + 1.
                    Case 1
                        chkFonti2.IsChecked = True
                        lblFonti2.Content = Math.Round(LoadNum(XMLValueFromPath(xnCom, "Combustibile_Consumo")), 0)

                        Dim combustibile As String

                        combustibile = XMLValueFromPath(xnCom, "Combustibile_Unita_Misura")

                        If combustibile = "Nm³" Then
                            cmbFontiUm2.SelectedIndex = 0
                        ElseIf combustibile = "l" Then
                            cmbFontiUm2.SelectedIndex = 1
                        ElseIf combustibile = "kg" Then
                            cmbFontiUm2.SelectedIndex = 2
                        ElseIf combustibile = "kWh" Then
                            cmbFontiUm2.SelectedIndex = 3
                        End If

                    Case 2
                        chkFonti3.IsChecked = True
                        lblFonti3.Content = Math.Round(LoadNum(XMLValueFromPath(xnCom, "Combustibile_Consumo")), 0)

                        Dim combustibile As String

                        combustibile = XMLValueFromPath(xnCom, "Combustibile_Unita_Misura")

                        If combustibile = "Nm³" Then
                            cmbFontiUm3.SelectedIndex = 0
                        ElseIf combustibile = "l" Then
                            cmbFontiUm3.SelectedIndex = 1
                        ElseIf combustibile = "kg" Then
                            cmbFontiUm3.SelectedIndex = 2
                        ElseIf combustibile = "kWh" Then
                            cmbFontiUm3.SelectedIndex = 3
                        End If

                    Case 3
                        chkFonti4.IsChecked = True
                        lblFonti4.Content = Math.Round(LoadNum(XMLValueFromPath(xnCom, "Combustibile_Consumo")), 0)

                        Dim combustibile As String

                        combustibile = XMLValueFromPath(xnCom, "Combustibile_Unita_Misura")

                        If combustibile = "Nm³" Then
                            cmbFontiUm4.SelectedIndex = 0
                        ElseIf combustibile = "l" Then
                            cmbFontiUm4.SelectedIndex = 1
                        ElseIf combustibile = "kg" Then
                            cmbFontiUm4.SelectedIndex = 2
                        ElseIf combustibile = "kWh" Then
                            cmbFontiUm4.SelectedIndex = 3
                        End If


                    Case 4
                        chkFonti5.IsChecked = True
                        lblFonti5.Content = Math.Round(LoadNum(XMLValueFromPath(xnCom, "Combustibile_Consumo")), 0)

                        Dim combustibile As String

                        combustibile = XMLValueFromPath(xnCom, "Combustibile_Unita_Misura")

                        If combustibile = "Nm³" Then
                            cmbFontiUm5.SelectedIndex = 0
                        ElseIf combustibile = "l" Then
                            cmbFontiUm5.SelectedIndex = 1
                        ElseIf combustibile = "kg" Then
                            cmbFontiUm5.SelectedIndex = 2
                        ElseIf combustibile = "kWh" Then
                            cmbFontiUm5.SelectedIndex = 3
                        End If

                    Case 5
                        chkFonti6.IsChecked = True
                        lblFonti6.Content = Math.Round(LoadNum(XMLValueFromPath(xnCom, "Combustibile_Consumo")), 0)

                        Dim combustibile As String

                        combustibile = XMLValueFromPath(xnCom, "Combustibile_Unita_Misura")

                        If combustibile = "Nm³" Then
                            cmbFontiUm6.SelectedIndex = 0
                        ElseIf combustibile = "l" Then
                            cmbFontiUm6.SelectedIndex = 1
                        ElseIf combustibile = "kg" Then
                            cmbFontiUm6.SelectedIndex = 2
                        ElseIf combustibile = "kWh" Then
                            cmbFontiUm6.SelectedIndex = 3
                        End If

                    Case 6
                        chkFonti7.IsChecked = True
                        lblFonti7.Content = Math.Round(LoadNum(XMLValueFromPath(xnCom, "Combustibile_Consumo")), 0)

                        Dim combustibile As String

                        combustibile = XMLValueFromPath(xnCom, "Combustibile_Unita_Misura")

                        If combustibile = "Nm³" Then
                            cmbFontiUm7.SelectedIndex = 0
                        ElseIf combustibile = "l" Then
                            cmbFontiUm7.SelectedIndex = 1
                        ElseIf combustibile = "kg" Then
                            cmbFontiUm7.SelectedIndex = 2
                        ElseIf combustibile = "kWh" Then
                            cmbFontiUm7.SelectedIndex = 3
                        End If

                    Case 7

                        chkFonti8.IsChecked = True
                        lblFonti8.Content = Math.Round(LoadNum(XMLValueFromPath(xnCom, "Combustibile_Consumo")), 0)

                        Dim combustibile As String

                        combustibile = XMLValueFromPath(xnCom, "Combustibile_Unita_Misura")

                        If combustibile = "Nm³" Then
                            cmbFontiUm8.SelectedIndex = 0
                        ElseIf combustibile = "l" Then
                            cmbFontiUm8.SelectedIndex = 1
                        ElseIf combustibile = "kg" Then
                            cmbFontiUm8.SelectedIndex = 2
                        ElseIf combustibile = "kWh" Then
                            cmbFontiUm8.SelectedIndex = 3
                        End If

                    ' In the Edificio section, this row can be replaced after the loop by the
                    ' photovoltaic self-consumption.
                    Case 8
                        chkFonti9.IsChecked = True
                        lblFonti9.Content = Math.Round(LoadNum(XMLValueFromPath(xnCom, "Combustibile_Consumo")), 0)

                        Dim combustibile As String

                        combustibile = XMLValueFromPath(xnCom, "Combustibile_Unita_Misura")

                        If combustibile = "Nm³" Then
                            cmbFontiUm9.SelectedIndex = 0
                        ElseIf combustibile = "l" Then
                            cmbFontiUm9.SelectedIndex = 1
                        ElseIf combustibile = "kg" Then
                            cmbFontiUm9.SelectedIndex = 2
                        ElseIf combustibile = "kWh" Then
                            cmbFontiUm9.SelectedIndex = 3
                        End If

                    Case 9
                        chkFonti10.IsChecked = True
                        lblFonti10.Content = Math.Round(LoadNum(XMLValueFromPath(xnCom, "Combustibile_Consumo")), 0)

                        Dim combustibile As String


                        combustibile = XMLValueFromPath(xnCom, "Combustibile_Unita_Misura")

                        If combustibile = "Nm³" Then
                            cmbFontiUm10.SelectedIndex = 0
                        ElseIf combustibile = "l" Then
                            cmbFontiUm10.SelectedIndex = 1
                        ElseIf combustibile = "kg" Then
                            cmbFontiUm10.SelectedIndex = 2
                        ElseIf combustibile = "kWh" Then
                            cmbFontiUm10.SelectedIndex = 3
                        End If

                    Case 10
                        chkFonti11.IsChecked = True
                        lblFonti11.Content = Math.Round(LoadNum(XMLValueFromPath(xnCom, "Combustibile_Consumo")), 0)

                        Dim combustibile As String

                        combustibile = XMLValueFromPath(xnCom, "Combustibile_Unita_Misura")

                        If combustibile = "Nm³" Then
                            cmbFontiUm11.SelectedIndex = 0
                        ElseIf combustibile = "l" Then
                            cmbFontiUm11.SelectedIndex = 1
                        ElseIf combustibile = "kg" Then
                            cmbFontiUm11.SelectedIndex = 2
                        ElseIf combustibile = "kWh" Then
                            cmbFontiUm11.SelectedIndex = 3
                        End If

                    Case 11
                        chkFonti12.IsChecked = True
                        lblFonti12.Content = Math.Round(LoadNum(XMLValueFromPath(xnCom, "Combustibile_Consumo")), 0)

                        Dim combustibile As String

                        combustibile = XMLValueFromPath(xnCom, "Combustibile_Unita_Misura")

                        If combustibile = "Nm³" Then
                            cmbFontiUm12.SelectedIndex = 0
                        ElseIf combustibile = "l" Then
                            cmbFontiUm12.SelectedIndex = 1
                        ElseIf combustibile = "kg" Then
                            cmbFontiUm12.SelectedIndex = 2
                        ElseIf combustibile = "kWh" Then
                            cmbFontiUm12.SelectedIndex = 3
                        End If

                    Case 12
                        chkFonti13.IsChecked = True
                        lblFonti13.Content = Math.Round(LoadNum(XMLValueFromPath(xnCom, "Combustibile_Consumo")), 0)

                        Dim combustibile As String

                        combustibile = XMLValueFromPath(xnCom, "Combustibile_Unita_Misura")

                        If combustibile = "Nm³" Then
                            cmbFontiUm13.SelectedIndex = 0
                        ElseIf combustibile = "l" Then
                            cmbFontiUm13.SelectedIndex = 1
                        ElseIf combustibile = "kg" Then
                            cmbFontiUm13.SelectedIndex = 2
                        ElseIf combustibile = "kWh" Then
                            cmbFontiUm13.SelectedIndex = 3
                        End If

                    ' Each "Altro" node appends one entry to each of the three lists instead of
                    ' replacing it. With several such nodes, index 0 keeps the first one on show.
                    Case 13

                        ' Like rows 1 to 13, the Altro check box was cleared before the loop, so
                        ' it ends ticked only if at least one id 13 node is present.
                        chkFonti14.IsChecked = True
                        cmbFontiAltro.IsEnabled = True
                        cmbFontiAltro.Items.Add(XMLValueFromPath(xnCom, "Combustibile_Descrizione"))
                        cmbFontiVal.IsEnabled = True
                        ' The three lists stay aligned by position: entry k of each belongs to the
                        ' k-th Altro node met in the walk. The consumption goes in as a rounded
                        ' number, not as text.
                        cmbFontiVal.Items.Add(Math.Round(LoadNum(XMLValueFromPath(xnCom, "Combustibile_Consumo")), 0))
                        cmbFontiUmAltro.IsEnabled = True
                        cmbFontiUmAltro.Items.Add(XMLValueFromPath(xnCom, "Combustibile_Unita_Misura"))
                        ' Setting index 0 on every pass keeps the first Altro node selected in all
                        ' three lists. With two such nodes, the second can be seen only by opening
                        ' the lists.
                        cmbFontiAltro.SelectedIndex = 0
                        cmbFontiUmAltro.SelectedIndex = 0
                        cmbFontiVal.SelectedIndex = 0

                End Select

                ' NextSibling returns any following sibling whatever its tag, and Nothing after
                ' the last one, which ends the loop.
                xnCom = xnCom.NextSibling()

            End While

            '+++++++++++++++++++ VERIFICO SE HO FOTOVOLTAICO PER AGGIUNGERE ALTRE FONTI

            Dim EnEosolare As Double
            Dim EnEsolare As Double

            If sezione = "Edificio" Then

                EnEsolare = LoadNum(XMLValueFromPath(xnAP, "ApeConvenzionale|Eelpvout"))
                EnEosolare = Math.Round(LoadNum(XMLValueFromPath(xnAP, "ApeConvenzionale|Eelpvexp")), 0)


                ' This runs after the loop, so a photovoltaic output above 0 replaces whatever
                ' fuel id 8 put in row 9. It shows the self-consumed share in kWh (index 3). Only
                ' the exported part is rounded before the subtraction. Example: 4200.6 produced,
                ' 1500.4 exported → 4200.6 - 1500 = 2700.6 → 2701.
                If EnEsolare > 0 Then
                    ' The check box and the value depend on the same test, so row 9 is either
                    ' fully replaced or left as the loop filled it.
                    chkFonti9.IsChecked = True
                End If
                If EnEsolare > 0 Then
                    lblFonti9.Content = Math.Round(EnEsolare - EnEosolare, 0)
                    ' Index 3 is the kWh position in the unit mapping used by the loop.
                    cmbFontiUm9.SelectedIndex = 3
                End If
            End If

            ' Outside "Edificio" EnEosolare keeps the Double default of 0. The exported energy
            ' then shows 0 and the carrier label is cleared.
            lblEnEspo.Content = EnEosolare

            ' The carrier is named only when some energy is exported.
            If (LoadNum(lblEnEspo.Content) > 0) Then
                ' The carrier is this fixed text, not a value read from the XML.
                lblVettoreEspo.Content = "Energia_Elettrica"
            Else
                ' Nothing empties the label, so the carrier shown by an earlier call does not
                ' remain.
                lblVettoreEspo.Content = Nothing
            End If


            ' The volume text is rewritten rounded to whole units. A typed 1234.6 becomes 1235.
            lblVRisc.Text = Math.Round(Volume, 0)

            ' lblVolume mirrors lblVRisc, so both show the same whole-unit volume after each call.
            lblVolume.Text = Math.Round(Volume, 0)

            ' As with Volume, 0 means the surface has not been read yet.
            Dim SD As Double = 0

            ' The test differs from the volume one. The surface is refilled from the XML when the
            ' box reads as 0, not only when it is empty, so a typed 0 is replaced.
            If LoadNum(lblSd.Text) = 0 Then
                ' The dispersing surface is read from the caller's node for every section. The
                ' useful surface, by contrast, depends on xnsol.
                SD = LoadNum(XMLValueFromPath(xnRisA, "Dati_Dimensionali|Superficie_Disperdente|Impianto|ApeConvenzionale"))
                ' Example: 350.456 shows as 350.46, while SD keeps 350.456 for the ratio.
                lblSd.Text = Math.Round(SD, 2)

            End If

            If SD = 0 Then
                ' Reached when the box already held a non-zero figure or when the XML gave 0. SD
                ' then takes the value on screen.
                SD = LoadNum(lblSd.Text)
            End If


            ' S/V is skipped when the volume is 0, which avoids a division by zero; lblSV then
            ' keeps its previous text. Example: 350.5 / 1000 = 0.3505.
            If Volume > 0 Then
                ' Values taken from the XML enter the ratio unrounded. Values read back from the
                ' boxes enter it as the text shown, which is rounded or typed.
                lblSV.Text = Math.Round(SD / Volume, 4)

            End If

            'EpiNren
            lblEpHnd.Content = Math.Round(LoadNum(XMLValueFromPath(xnAP, "ApeConvenzionale|Riscaldamento|Epiinvol")), 1)

            ' Four decimals, as for YIE below.
            lblASol.Content = Math.Round(LoadNum(XMLValueFromPath(xnAP, "ApeConvenzionale|Asol_Est")), 4)

            ' Four decimals, so 0.031249 shows as 0.0312.
            lblYIE.Content = Math.Round(LoadNum(XMLValueFromPath(xnAP, "Globale|Altre_Verifiche|Verifica_YIE|ApeConvenzionale")), 4)



            ' With the cooling flag off, both indices show 0 whatever the XML holds. The same
            ' pattern repeats for each service below.
            If APECC = True Then

                'EpfNren
                lblEPnRenC.Content = Math.Round(LoadNum(XMLValueFromPath(xnAP, "ApeConvenzionale|Raffrescamento|EP")), 2)
                'EpfRen
                lblEPRenC.Content = Math.Round(LoadNum(XMLValueFromPath(xnAP, "ApeConvenzionale|Raffrescamento|EPren")), 2)

            Else
                ' An Integer 0 is stored, so the labels read 0 with no decimals.
                lblEPnRenC.Content = 0
                lblEPRenC.Content = 0

            End If

            If APECH Then

                'EpfNren
                lblEPnRenH.Content = Math.Round(LoadNum(XMLValueFromPath(xnAP, "ApeConvenzionale|Riscaldamento|EP")), 2)
                'EpfRen
                lblEPRenH.Content = Math.Round(LoadNum(XMLValueFromPath(xnAP, "ApeConvenzionale|Riscaldamento|EPren")), 2)

            Else
                lblEPnRenH.Content = 0
                lblEPRenH.Content = 0
            End If

            If APECW Then

                'EpfNren
                lblEPnRenW.Content = Math.Round(LoadNum(XMLValueFromPath(xnAP, "ApeConvenzionale|Acqua_Calda_Sanitaria|EP")), 2)
                'EpfRen
                lblEpRenW.Content = Math.Round(LoadNum(XMLValueFromPath(xnAP, "ApeConvenzionale|Acqua_Calda_Sanitaria|EPren")), 2)


            Else
                lblEPnRenW.Content = 0
                lblEpRenW.Content = 0
            End If


            If APECV = True Then

                'EpfNren
                lblEPnRenVent.Content = Math.Round(LoadNum(XMLValueFromPath(xnAP, "ApeConvenzionale|Ventilazione|EP")), 2)
                'EpfRen
                lblEpRenVent.Content = Math.Round(LoadNum(XMLValueFromPath(xnAP, "ApeConvenzionale|Ventilazione|EPren")), 2)

            Else
                lblEPnRenVent.Content = 0
                lblEpRenVent.Content = 0
            End If

            If APECL = True Then
                'EpfNren
                lblEPnRenIll.Content = Math.Round(LoadNum(XMLValueFromPath(xnAP, "ApeConvenzionale|Illuminazione|EP")), 2)
                'EpfRen
                lblEpRenIll.Content = Math.Round(LoadNum(XMLValueFromPath(xnAP, "ApeConvenzionale|Illuminazione|EPren")), 2)
            Else
                lblEPnRenIll.Content = 0
                lblEpRenIll.Content = 0
            End If


            If APECT = True Then

                'EpfNren

                lblEPnRenT.Content = Math.Round(LoadNum(XMLValueFromPath(xnAP, "ApeConvenzionale|Trasporto|EP")), 2)

                lblEPRenT.Content = Math.Round(LoadNum(XMLValueFromPath(xnAP, "ApeConvenzionale|Trasporto|EPren")), 2)

            Else
                lblEPnRenT.Content = 0
                lblEPRenT.Content = 0
            End If

            Dim catCert As Double


            ' Read from xmlProgetto, not from the result, so the certifier block is filled for
            ' every section.
            catCert = LoadNum(XMLValueFromPath(xmlProgetto, "Dati_Progettista|Soggetto_Certificatore|Categoria|Codice"))


            ' Codes 1, 2 and 3 select exactly one certifier type. Any other code leaves the three
            ' boxes as they were.
            If catCert = 1 Then
                ' Every branch writes all three boxes. That is what clears a box ticked by an
                ' earlier call with a different code.
                chkEnte.IsChecked = True
                chkTecnico.IsChecked = False
                chksocieta.IsChecked = False
            ElseIf catCert = 2 Then
                chkEnte.IsChecked = False
                chkTecnico.IsChecked = True
                chksocieta.IsChecked = False
            ElseIf catCert = 3 Then
                chkEnte.IsChecked = False
                chkTecnico.IsChecked = False
                chksocieta.IsChecked = True
            End If

            ' The certifier fields are shown as the raw strings from xmlProgetto, with no trimming
            ' or formatting.
            lblNome.Content = XMLValueFromPath(xmlProgetto, "Dati_Progettista|Soggetto_Certificatore|Nome")

            lblCognome.Content = XMLValueFromPath(xmlProgetto, "Dati_Progettista|Soggetto_Certificatore|Cognome")

            lblDenominazione.Content = XMLValueFromPath(xmlProgetto, "Dati_Progettista|Soggetto_Certificatore|Denominazione")

            lblIndirizzo.Content = XMLValueFromPath(xmlProgetto, "Dati_Progettista|Soggetto_Certificatore|Indirizzo")

            lblEmail.Content = XMLValueFromPath(xmlProgetto, "Dati_Progettista|Soggetto_Certificatore|Email")

            lbltelefono.Content = XMLValueFromPath(xmlProgetto, "Dati_Progettista|Soggetto_Certificatore|Telefono_Email")

            lblTitolo.Content = XMLValueFromPath(xmlProgetto, "Dati_Progettista|Soggetto_Certificatore|Titolo")

            lblOrdine.Content = XMLValueFromPath(xmlProgetto, "Dati_Progettista|Soggetto_Certificatore|Ordine_Iscrizione")

            lblInfoagg.Text = XMLValueFromPath(xmlProgetto, "Dati_Progettista|Soggetto_Certificatore|Informazioni_Aggiuntive")

            ' Same source as txtEpgl, rounded the same way.
            txtEpglnren.Text = Math.Round(LoadNum(XMLValueFromPath(xnAP, "ApeConvenzionale|EP")), 2)
            ' The renewable index and CO2 use the same two-decimal rounding as the non-renewable
            ' index.
            txtEpglren.Text = Math.Round(LoadNum(XMLValueFromPath(xnAP, "ApeConvenzionale|EPren")), 2)
            txtCO2.Text = Math.Round(LoadNum(XMLValueFromPath(xnAP, "ApeConvenzionale|CO2eq")), 2)


            ' Extra data of Dati_Aggiuntivi, computed as ucAPE does: each service area falls back to
            ' the heated area.
            Dim suRisc As Double = LoadNum(lblSURisc.Content)
            ' suOld is reused for each of the four lookups. Any stored value not above 0, a
            ' negative one included, falls back to suRisc.
            Dim suOld As Double
            ' This is the Servizi_Energetici node under the result's EP|Edificio node. Without it,
            ' the four area members are not written and keep the values from the previous call.
            Dim xn As Chilkat.Xml = XMLPointerToPath(xnEP, "Servizi_Energetici")
            If xn IsNot Nothing Then
                suOld = LoadNum(XMLValueFromPath(xn, "Acqua_Calda_Sanitaria|Superficie_Utile"))
                ' suACS and the other three areas are not declared in this method, so these values
                ' outlive the call. IIf evaluates both branches and returns Object, which is
                ' converted on assignment. Example: a stored 0 with suRisc 120.5 gives 120.5,
                ' while a stored 80 keeps 80.
                suACS = IIf(suOld > 0, suOld, suRisc)
                suOld = LoadNum(XMLValueFromPath(xn, "Illuminazione|Superficie_Utile"))
                suIlluminazione = IIf(suOld > 0, suOld, suRisc)
                suOld = LoadNum(XMLValueFromPath(xn, "Ventilazione|Superficie_Utile"))
                suVentilazione = IIf(suOld > 0, suOld, suRisc)
                suOld = LoadNum(XMLValueFromPath(xn, "Trasporto|Superficie_Utile"))
                suTrasporto = IIf(suOld > 0, suOld, suRisc)
            End If
            ' Written for every section, outside the Servizi_Energetici test, so it is refreshed
            ' even when the areas are not.
            etaIlluminazione = LoadNum(XMLValueFromPath(xnEP, "Illuminazione|Etagill"))
            ' xnNewCombustibileEsterno is assigned only in the Edificio branch. The figure
            ' returned by XMLSumArrayOfAttributes is passed through LoadNum before it is stored.
            ee_esportata = LoadNum(XMLSumArrayOfAttributes(XMLPointerToPath(xnNewCombustibileEsterno, "Eelpvexp")))

            ' Stored as the raw string, with no number conversion or rounding.
            epglnrenrifStandard = XMLValueFromPath(xnAP, "Globale|EpRif")

            ' Only the local variables are cleared. The caller's xnRes keeps its reference,
            ' because the parameter is passed ByVal by default.
            xnsol = Nothing
            xnFoto = Nothing
            xnAP = Nothing
            xnEP = Nothing
            xnTempAP = Nothing
            xnCom = Nothing
            xnRisA = Nothing

        End If


    End Sub

End Class
