Imports Ionic.Zip
Imports System.Data.OleDb
Imports System.Net.Mail
Imports Chilkat
Imports C1.WPF.FlexGrid
Imports IXDEZA.Proprieta.Indirizzo
Imports IXDEZA.Proprieta.IntestatariCatastali
Imports IXDEZA.Sopralluogo.Sopralluoghi
Imports IXDEZA.DatiCatastali.Catastali

Partial Public Class ucAPE
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Fills every choice list on the form and sets the few defaults it has. Each list is cleared
    ''' before it is filled, so calling this again rebuilds the lists instead of appending duplicate
    ''' entries. Lists given no SelectedIndex here start with nothing selected.
    ''' </summary>
    Private Sub inizializza()

        ' New String(13) sets the upper bound, not the count, so the array holds 14 carriers at
        ' indices 0 to 13. The initializer must list exactly 14 values or the declaration does not
        ' compile. Every carrier loop below hard-codes the same bound 13.
        Dim vett As String() = New String(13) {"Energia elettrica", "Gas naturale", "GPL", "Carbone", "Gasolio e Olio combustibile", "Biomasse solide", "Biomasse liquide",
            "Biomasse gassose", "Solare fotovoltaico", "Solare termico", "Eolico", "Teleriscaldamento", "Teleraffrescamento", "altro"}

        ' The free-text field starts disabled. This method never enables it again.
        txtAltro.IsEnabled = False
        '*********** Proprietà

        cmbProprieta.Items.Clear()
        ' Entries take their positions from the order they are added: "Privato" 0, "Pubblico" 1
        ' and "Uso Pubblico" 2. Code that reads cmbProprieta.SelectedIndex instead of its text
        ' depends on this order. Inserting an entry before "Uso Pubblico" would move it to index
        ' 3.
        cmbProprieta.Items.Add("Privato")
        cmbProprieta.Items.Add("Pubblico")
        ' "Uso Pubblico" is the last entry, at index 2. The Clear above keeps it there on a
        ' repeated call. Without the Clear, a second call would append a second set at indices 3
        ' to 5.
        cmbProprieta.Items.Add("Uso Pubblico")
        ' The default ownership is "Privato", the first entry.
        cmbProprieta.SelectedIndex = 0

        ' The three land registry types are added in the same order in each of the three lists
        ' that follow. None of them gets a SelectedIndex, so all three start with no type chosen.
        cmbTipoCatasto.Items.Clear()
        ' Positions follow the Add order: "Cat. Terreni" 0, "Cat. Fabbricati" 1 and "Cat.
        ' Tavolare" 2. Every text carries the "Cat. " prefix, so code that matches the selected
        ' text must include it.
        cmbTipoCatasto.Items.Add("Cat. Terreni")
        cmbTipoCatasto.Items.Add("Cat. Fabbricati")
        ' "Cat. Tavolare" is added last, so the highest valid index in this list is 2.
        cmbTipoCatasto.Items.Add("Cat. Tavolare")

        ' Same entries and order as cmbTipoCatasto. Keep the three lists aligned when one is
        ' edited, so an index means the same type in each.
        cmbTipoCatastoCat1.Items.Clear()
        ' The same three strings are added here, so index 1, for example, is "Cat. Fabbricati" in
        ' this list just as in cmbTipoCatasto.
        cmbTipoCatastoCat1.Items.Add("Cat. Terreni")
        cmbTipoCatastoCat1.Items.Add("Cat. Fabbricati")
        cmbTipoCatastoCat1.Items.Add("Cat. Tavolare")

        ' This is the third aligned list. Like the other two it is cleared first, so after any
        ' number of calls it holds exactly three entries.
        cmbTipoCatastoCat2.Items.Clear()
        cmbTipoCatastoCat2.Items.Add("Cat. Terreni")
        cmbTipoCatastoCat2.Items.Add("Cat. Fabbricati")
        ' After this Add all three land registry lists end with "Cat. Tavolare" at index 2.
        cmbTipoCatastoCat2.Items.Add("Cat. Tavolare")


        '*********** Sopralluoghi

        cmbSopralluoghi.Items.Clear()
        ' Yes/No lists in this form always put "Si" at index 0 and "No" at index 1. This one gets
        ' no default, so it starts with neither chosen.
        cmbSopralluoghi.Items.Add("Si")
        ' Adding "No" after "Si" gives the list two entries, so SelectedIndex can only be -1, 0 or
        ' 1 here.
        cmbSopralluoghi.Items.Add("No")

        ' cmbSoftware uses the same two-entry layout, so the default set below picks its text by
        ' position: index 0 reads back as "Si".
        cmbSoftware.Items.Clear()
        cmbSoftware.Items.Add("Si")
        ' The default is assigned only after both entries are added, so index 0 points at an entry
        ' that already exists in the list.
        cmbSoftware.Items.Add("No")
        ' Defaults to "Si", index 0.
        cmbSoftware.SelectedIndex = 0

        ' This list has the same "Si"/"No" layout as the two lists above, so index 1 here means
        ' "No".
        cmbSemplificato.Items.Clear()
        cmbSemplificato.Items.Add("Si")
        ' Both entries must be in place before the default is set, because the default chooses the
        ' second entry and that entry exists only after this Add.
        cmbSemplificato.Items.Add("No")
        ' Defaults to "No", index 1, unlike cmbSoftware just above.
        cmbSemplificato.SelectedIndex = 1

        ' Twelve carrier lists, cmbVettore1 to cmbVettore12, each get the full list of 14
        ' carriers. Each is cleared first, so repeated calls do not stack copies. None gets a
        ' default selection.
        cmbVettore1.Items.Clear()
        ' The bound 13 must match the upper bound of vett. A larger bound throws
        ' IndexOutOfRangeException at run time. A smaller one silently drops the last entries,
        ' starting with "altro". Each of the twelve carrier loops repeats this bound, so a change
        ' to vett means editing all twelve.
        For i As Integer = 0 To 13
            ' The loop copies vett in array order, so each carrier keeps its array index in the
            ' list: "Gas naturale" at 1, "Solare termico" at 9 and "altro" at 13. The last entry
            ' is spelled in lower case, unlike "Altro" in the plant type lists, so a lookup by
            ' exact text finds it only with this spelling.
            cmbVettore1.Items.Add(vett(i))
        Next

        ' cmbVettore2 gets the same 14 entries from vett, so a carrier has the same index in every
        ' carrier list. For example, index 11 is "Teleriscaldamento" in each.
        cmbVettore2.Items.Clear()
        For i As Integer = 0 To 13
            ' These loops only read vett and never change it, so every carrier list receives
            ' identical text from the one shared array.
            cmbVettore2.Items.Add(vett(i))
        Next

        ' Clearing before the loop keeps this third carrier list at 14 entries. Without the Clear,
        ' a second call to inizializza would leave 28 entries, with each carrier listed twice, at
        ' i and at i + 14.
        cmbVettore3.Items.Clear()
        For i As Integer = 0 To 13
            cmbVettore3.Items.Add(vett(i))
        Next

        ' In this fourth list, "Biomasse solide" sits at index 5, as it does in cmbVettore1.
        cmbVettore4.Items.Clear()
        For i As Integer = 0 To 13
            cmbVettore4.Items.Add(vett(i))
        Next

        ' In this fifth list, index 4 is "Gasolio e Olio combustibile", a single entry that names
        ' two fuels.
        cmbVettore5.Items.Clear()
        For i As Integer = 0 To 13
            cmbVettore5.Items.Add(vett(i))
        Next

        ' The sixth carrier list is filled from the same array with the same bound as the lists
        ' before it.
        cmbVettore6.Items.Clear()
        For i As Integer = 0 To 13
            cmbVettore6.Items.Add(vett(i))
        Next

        ' In this seventh list, "Solare fotovoltaico" is at index 8, directly before "Solare
        ' termico" at 9.
        cmbVettore7.Items.Clear()
        For i As Integer = 0 To 13
            cmbVettore7.Items.Add(vett(i))
        Next

        ' Each carrier list keeps its own selection, so picking a carrier in this eighth list
        ' leaves the other eleven unchanged.
        cmbVettore8.Items.Clear()
        For i As Integer = 0 To 13
            cmbVettore8.Items.Add(vett(i))
        Next

        ' In this ninth list, "Eolico" is at index 10, while the plant type lists put "Eolico" at
        ' index 20. An index read from a carrier list therefore cannot be reused on a plant type
        ' list.
        cmbVettore9.Items.Clear()
        For i As Integer = 0 To 13
            cmbVettore9.Items.Add(vett(i))
        Next

        ' The tenth list holds the same 14 entries, from "Energia elettrica" at 0 to "altro" at
        ' 13.
        cmbVettore10.Items.Clear()
        For i As Integer = 0 To 13
            cmbVettore10.Items.Add(vett(i))
        Next

        ' In this eleventh list, "Teleraffrescamento" is at index 12, right after
        ' "Teleriscaldamento" at 11.
        cmbVettore11.Items.Clear()
        For i As Integer = 0 To 13
            cmbVettore11.Items.Add(vett(i))
        Next

        ' cmbVettore12 is the last carrier list filled here. This method fills no list named
        ' cmbVettore13, although a thirteenth unit list follows.
        cmbVettore12.Items.Clear()
        For i As Integer = 0 To 13
            ' After this loop all twelve carrier lists hold the same 14 entries in the same order,
            ' with nothing selected.
            cmbVettore12.Items.Add(vett(i))
        Next

        ' Units always come in this order: "Nm³" at 0, "l" at 1, "kg" at 2 and "kWh" at 3. There
        ' are thirteen unit lists, cmbFontiUm1 to cmbFontiUm13, against twelve carrier lists. The
        ' superscript ³ is a single non-ASCII character, so it survives only if the file is saved
        ' in an encoding that keeps it.
        cmbFontiUm1.Items.Clear()
        ' Units are added as plain text, and nothing in this method links a unit list to a carrier
        ' list. For example, "Energia elettrica" could be paired with "Nm³" as far as these lists
        ' are concerned.
        cmbFontiUm1.Items.Add("Nm³")
        cmbFontiUm1.Items.Add("l")
        cmbFontiUm1.Items.Add("kg")
        ' "kWh" is added last, at index 3, so each unit list has four entries and valid selections
        ' run from 0 to 3.
        cmbFontiUm1.Items.Add("kWh")

        ' The second unit list has the same four entries, with "l" at index 1.
        cmbFontiUm2.Items.Clear()
        cmbFontiUm2.Items.Add("Nm³")
        cmbFontiUm2.Items.Add("l")
        cmbFontiUm2.Items.Add("kg")
        cmbFontiUm2.Items.Add("kWh")

        ' The third unit list has the same four entries, with "kg" at index 2.
        cmbFontiUm3.Items.Clear()
        cmbFontiUm3.Items.Add("Nm³")
        cmbFontiUm3.Items.Add("l")
        cmbFontiUm3.Items.Add("kg")
        cmbFontiUm3.Items.Add("kWh")

        ' The fourth unit list is cleared and refilled in the same order as the others.
        cmbFontiUm4.Items.Clear()
        cmbFontiUm4.Items.Add("Nm³")
        cmbFontiUm4.Items.Add("l")
        cmbFontiUm4.Items.Add("kg")
        cmbFontiUm4.Items.Add("kWh")

        ' The fifth unit list again puts "Nm³" first, at index 0.
        cmbFontiUm5.Items.Clear()
        cmbFontiUm5.Items.Add("Nm³")
        cmbFontiUm5.Items.Add("l")
        cmbFontiUm5.Items.Add("kg")
        cmbFontiUm5.Items.Add("kWh")


        ' This is the sixth unit list. No unit list is given a default, so each starts with
        ' nothing selected.
        cmbFontiUm6.Items.Clear()
        cmbFontiUm6.Items.Add("Nm³")
        cmbFontiUm6.Items.Add("l")
        cmbFontiUm6.Items.Add("kg")
        cmbFontiUm6.Items.Add("kWh")

        ' The seventh unit list repeats the same four entries.
        cmbFontiUm7.Items.Clear()
        cmbFontiUm7.Items.Add("Nm³")
        cmbFontiUm7.Items.Add("l")
        cmbFontiUm7.Items.Add("kg")
        cmbFontiUm7.Items.Add("kWh")

        ' The eighth unit list is cleared first, so repeated calls keep it at four entries.
        cmbFontiUm8.Items.Clear()
        cmbFontiUm8.Items.Add("Nm³")
        cmbFontiUm8.Items.Add("l")
        cmbFontiUm8.Items.Add("kg")
        cmbFontiUm8.Items.Add("kWh")

        ' The ninth unit list follows the same order: Nm³, l, kg, kWh.
        cmbFontiUm9.Items.Clear()
        cmbFontiUm9.Items.Add("Nm³")
        cmbFontiUm9.Items.Add("l")
        cmbFontiUm9.Items.Add("kg")
        cmbFontiUm9.Items.Add("kWh")

        ' The tenth unit list is identical to the first.
        cmbFontiUm10.Items.Clear()
        cmbFontiUm10.Items.Add("Nm³")
        cmbFontiUm10.Items.Add("l")
        cmbFontiUm10.Items.Add("kg")
        cmbFontiUm10.Items.Add("kWh")

        ' The eleventh unit list is identical to the first.
        cmbFontiUm11.Items.Clear()
        cmbFontiUm11.Items.Add("Nm³")
        cmbFontiUm11.Items.Add("l")
        cmbFontiUm11.Items.Add("kg")
        cmbFontiUm11.Items.Add("kWh")

        ' The twelfth unit list is the last one with a carrier list of the same number filled in
        ' this method.
        cmbFontiUm12.Items.Clear()
        cmbFontiUm12.Items.Add("Nm³")
        cmbFontiUm12.Items.Add("l")
        cmbFontiUm12.Items.Add("kg")
        cmbFontiUm12.Items.Add("kWh")

        ' cmbFontiUm13 has no cmbVettore13 filled in this method, so no carrier list shares its
        ' number.
        cmbFontiUm13.Items.Clear()
        cmbFontiUm13.Items.Add("Nm³")
        cmbFontiUm13.Items.Add("l")
        cmbFontiUm13.Items.Add("kg")
        ' After this Add every unit list, from 1 to 13, has "kWh" at index 3.
        cmbFontiUm13.Items.Add("kWh")

        ' Plant types number 32 entries, from "Caldaia standard" at index 0 to "Altro" at index
        ' 31. The heat pump entries run from 4 to 15: four drive types per family (electric,
        ' absorption, combustion engine), each as air-air, air-water, water-air and water-water.
        ' cmbTipoImp2 to cmbTipoImp12 repeat this exact list. An entry added or moved here must be
        ' changed the same way in all twelve lists to keep indices consistent.
        cmbTipoImp1.Items.Clear()
        ' No SelectedIndex is set for the plant type lists, so each starts empty.
        cmbTipoImp1.Items.Add("Caldaia standard")
        ' "Caldaia a condensazione" is at index 1, right after the standard boiler at 0. "Stufa o
        ' caminetto" is at 2 and "Riscaldamento elettrico" at 3, the last entry before the heat
        ' pumps.
        cmbTipoImp1.Items.Add("Caldaia a condensazione")
        cmbTipoImp1.Items.Add("Stufa o caminetto")
        cmbTipoImp1.Items.Add("Riscaldamento elettrico")
        ' A heat pump's index is 4 + 4 × drive + mode. Drive is 0 for electric, 1 for absorption
        ' and 2 for combustion engine. Mode is 0 for air-air, 1 for air-water, 2 for water-air and
        ' 3 for water-water. For example, an absorption water-air unit is at 4 + 4 + 2 = 10, the
        ' entry added as "HP ad assorbimento acqua-aria".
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
        ' The generators follow the heat pumps: "Impianto solare termico" at 16, "Impianto
        ' fotovoltaico" at 17, "Cogeneratore" at 18, "Teleriscaldamento" at 19 and "Eolico" at 20.
        cmbTipoImp1.Items.Add("Impianto solare termico")
        cmbTipoImp1.Items.Add("Impianto fotovoltaico")
        cmbTipoImp1.Items.Add("Cogeneratore")
        ' "Teleriscaldamento" also appears in the carrier lists, at index 11 there. The two lists
        ' share the text but not the position.
        cmbTipoImp1.Items.Add("Teleriscaldamento")
        cmbTipoImp1.Items.Add("Eolico")
        ' "Ventilatori" is at index 21. The four lamp types follow at 22 to 25, from incandescent
        ' to discharge.
        cmbTipoImp1.Items.Add("Ventilatori")
        cmbTipoImp1.Items.Add("Lampade ad incandescenza")
        cmbTipoImp1.Items.Add("Lampade fluorescenti")
        cmbTipoImp1.Items.Add("Lampade a led")
        cmbTipoImp1.Items.Add("Lampade a scarica")
        ' Lifts and moving walkways take indices 26 to 30: the two rope lifts at 26 and 27, the
        ' hydraulic lift at 28, "Scala mobile" at 29 and "Marciapiede mobile" at 30. That leaves
        ' "Altro" at 31.
        cmbTipoImp1.Items.Add("Ascensore a motore elettrico a fune con contrappeso")
        cmbTipoImp1.Items.Add("Ascensore a motore elettrico a fune con argano agganciato")
        cmbTipoImp1.Items.Add("Ascensore idraulico")
        cmbTipoImp1.Items.Add("Scala mobile")
        cmbTipoImp1.Items.Add("Marciapiede mobile")
        ' "Altro" is capitalised here, while the carrier lists end with a lower-case "altro".
        cmbTipoImp1.Items.Add("Altro")

        ' The second plant type list is filled with the same 32 strings, added one by one instead
        ' of from a shared array. The order stays consistent only because the same lines are
        ' repeated for each list.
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

        ' In the third plant type list, "Cogeneratore" is at 18, as in the others.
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

        ' The fourth plant type list has the same 32 entries, from 0 to 31.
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

        ' In the fifth plant type list, "Lampade a led" is at 24.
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

        ' In the sixth plant type list, "Impianto fotovoltaico" is at 17.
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

        ' In the seventh plant type list, the combustion engine heat pumps take 12 to 15.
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

        ' In the eighth plant type list, the electric heat pumps take 4 to 7.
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

        ' In the ninth plant type list, "Ascensore idraulico" is at 28.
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

        ' The tenth plant type list is cleared first, so it never grows past 32 entries.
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

        ' In the eleventh plant type list, "Scala mobile" is at 29.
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

        ' cmbTipoImp12 is the last plant type list. It matches the twelve carrier lists in number,
        ' but not the thirteen unit lists.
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
        ' After this Add each plant type list holds 32 entries, at indices 0 to 31, with nothing
        ' selected.
        cmbTipoImp12.Items.Add("Altro")

        ' The six recommendation lists, cmbRacc1 to cmbRacc6, use the same Yes/No order, with "Si"
        ' at 0 and "No" at 1. None gets a default.
        cmbRacc1.Items.Clear()
        ' "Si" comes first and "No" second, so in every recommendation list index 0 means yes and
        ' index 1 means no.
        cmbRacc1.Items.Add("Si")
        cmbRacc1.Items.Add("No")

        ' The second recommendation list has the same two entries.
        cmbRacc2.Items.Clear()
        cmbRacc2.Items.Add("Si")
        cmbRacc2.Items.Add("No")

        ' The third recommendation list is cleared first, so it always holds exactly two entries.
        cmbRacc3.Items.Clear()
        cmbRacc3.Items.Add("Si")
        cmbRacc3.Items.Add("No")


        ' Unlike cmbSoftware and cmbSemplificato, none of the six recommendation lists is given a
        ' default.
        cmbRacc4.Items.Clear()
        cmbRacc4.Items.Add("Si")
        cmbRacc4.Items.Add("No")

        ' The fifth recommendation list has the same Yes/No layout.
        cmbRacc5.Items.Clear()
        cmbRacc5.Items.Add("Si")
        cmbRacc5.Items.Add("No")

        ' cmbRacc6 is the last of the six recommendation lists.
        cmbRacc6.Items.Clear()
        cmbRacc6.Items.Add("Si")
        cmbRacc6.Items.Add("No")

        ' The six codes sit at index code number minus one. For example, REN3 is at index 2 and
        ' REN6 at index 5. The same six codes, in the same order, are repeated for cmbRen2 to
        ' cmbRen6.
        cmbRen1.Items.Clear()
        ' The codes are added in numeric order, which is what keeps the position rule true.
        ' Inserting a code out of order would break the mapping of index to number minus one for
        ' every later code.
        cmbRen1.Items.Add("REN1")
        cmbRen1.Items.Add("REN2")
        cmbRen1.Items.Add("REN3")
        cmbRen1.Items.Add("REN4")
        cmbRen1.Items.Add("REN5")
        ' REN6 closes the list at index 5, giving six entries.
        cmbRen1.Items.Add("REN6")

        ' Energy classes run from best to worst: A4 is at index 0, A1 at 3, B at 4 and G at 9,
        ' giving ten entries. Code that reads a class by position depends on this exact order. All
        ' class lists below repeat it.
        cmbClasseRen1.Items.Clear()
        ' Each class list is filled right after its REN list, and the two are paired by number, as
        ' cmbRen1 is with cmbClasseRen1. Their indices are independent: choosing REN4, at index 3,
        ' does not select A1, which is also at index 3.
        cmbClasseRen1.Items.Add("A4")
        cmbClasseRen1.Items.Add("A3")
        cmbClasseRen1.Items.Add("A2")
        cmbClasseRen1.Items.Add("A1")
        cmbClasseRen1.Items.Add("B")
        cmbClasseRen1.Items.Add("C")
        cmbClasseRen1.Items.Add("D")
        cmbClasseRen1.Items.Add("E")
        cmbClasseRen1.Items.Add("F")
        ' "G" at index 9 is the worst class. A higher index always means a worse class, so E at 7
        ' is two classes below C at 5.
        cmbClasseRen1.Items.Add("G")
        ' Forces an empty selection, so no energy class is shown until the user picks one.
        cmbClasseRen1.SelectedIndex = -1

        ' The second pair begins here, with cmbRen2 repeating the six codes of cmbRen1.
        cmbRen2.Items.Clear()
        cmbRen2.Items.Add("REN1")
        cmbRen2.Items.Add("REN2")
        cmbRen2.Items.Add("REN3")
        cmbRen2.Items.Add("REN4")
        cmbRen2.Items.Add("REN5")
        cmbRen2.Items.Add("REN6")

        ' This class list is paired with cmbRen2.
        cmbClasseRen2.Items.Clear()
        cmbClasseRen2.Items.Add("A4")
        cmbClasseRen2.Items.Add("A3")
        cmbClasseRen2.Items.Add("A2")
        cmbClasseRen2.Items.Add("A1")
        cmbClasseRen2.Items.Add("B")
        cmbClasseRen2.Items.Add("C")
        cmbClasseRen2.Items.Add("D")
        cmbClasseRen2.Items.Add("E")
        cmbClasseRen2.Items.Add("F")
        cmbClasseRen2.Items.Add("G")
        ' The empty selection is forced after all ten classes are added, as for cmbClasseRen1.
        cmbClasseRen2.SelectedIndex = -1


        ' The third pair follows the same pattern: six codes, then ten classes.
        cmbRen3.Items.Clear()
        cmbRen3.Items.Add("REN1")
        cmbRen3.Items.Add("REN2")
        cmbRen3.Items.Add("REN3")
        cmbRen3.Items.Add("REN4")
        cmbRen3.Items.Add("REN5")
        cmbRen3.Items.Add("REN6")

        ' This class list is paired with cmbRen3.
        cmbClasseRen3.Items.Clear()
        cmbClasseRen3.Items.Add("A4")
        cmbClasseRen3.Items.Add("A3")
        cmbClasseRen3.Items.Add("A2")
        cmbClasseRen3.Items.Add("A1")
        cmbClasseRen3.Items.Add("B")
        cmbClasseRen3.Items.Add("C")
        cmbClasseRen3.Items.Add("D")
        cmbClasseRen3.Items.Add("E")
        cmbClasseRen3.Items.Add("F")
        cmbClasseRen3.Items.Add("G")
        cmbClasseRen3.SelectedIndex = -1

        ' cmbRen4 starts the fourth pair, with REN4 at index 3.
        cmbRen4.Items.Clear()
        cmbRen4.Items.Add("REN1")
        cmbRen4.Items.Add("REN2")
        cmbRen4.Items.Add("REN3")
        cmbRen4.Items.Add("REN4")
        cmbRen4.Items.Add("REN5")
        cmbRen4.Items.Add("REN6")

        ' This class list is paired with cmbRen4.
        cmbClasseRen4.Items.Clear()
        cmbClasseRen4.Items.Add("A4")
        cmbClasseRen4.Items.Add("A3")
        cmbClasseRen4.Items.Add("A2")
        cmbClasseRen4.Items.Add("A1")
        cmbClasseRen4.Items.Add("B")
        cmbClasseRen4.Items.Add("C")
        cmbClasseRen4.Items.Add("D")
        cmbClasseRen4.Items.Add("E")
        cmbClasseRen4.Items.Add("F")
        cmbClasseRen4.Items.Add("G")
        cmbClasseRen4.SelectedIndex = -1

        ' cmbRen5 starts the fifth pair, with REN5 at index 4.
        cmbRen5.Items.Clear()
        cmbRen5.Items.Add("REN1")
        cmbRen5.Items.Add("REN2")
        cmbRen5.Items.Add("REN3")
        cmbRen5.Items.Add("REN4")
        cmbRen5.Items.Add("REN5")
        cmbRen5.Items.Add("REN6")

        ' This class list is paired with cmbRen5.
        cmbClasseRen5.Items.Clear()
        cmbClasseRen5.Items.Add("A4")
        cmbClasseRen5.Items.Add("A3")
        cmbClasseRen5.Items.Add("A2")
        cmbClasseRen5.Items.Add("A1")
        cmbClasseRen5.Items.Add("B")
        cmbClasseRen5.Items.Add("C")
        cmbClasseRen5.Items.Add("D")
        cmbClasseRen5.Items.Add("E")
        cmbClasseRen5.Items.Add("F")
        cmbClasseRen5.Items.Add("G")
        cmbClasseRen5.SelectedIndex = -1

        ' cmbRen6 starts the last pair, with REN6 at index 5.
        cmbRen6.Items.Clear()
        cmbRen6.Items.Add("REN1")
        cmbRen6.Items.Add("REN2")
        cmbRen6.Items.Add("REN3")
        cmbRen6.Items.Add("REN4")
        cmbRen6.Items.Add("REN5")
        cmbRen6.Items.Add("REN6")

        ' This class list is paired with cmbRen6.
        cmbClasseRen6.Items.Clear()
        cmbClasseRen6.Items.Add("A4")
        cmbClasseRen6.Items.Add("A3")
        cmbClasseRen6.Items.Add("A2")
        cmbClasseRen6.Items.Add("A1")
        cmbClasseRen6.Items.Add("B")
        cmbClasseRen6.Items.Add("C")
        cmbClasseRen6.Items.Add("D")
        cmbClasseRen6.Items.Add("E")
        cmbClasseRen6.Items.Add("F")
        cmbClasseRen6.Items.Add("G")
        ' After this line every class list from 1 to 6 holds ten entries and has no selection.
        cmbClasseRen6.SelectedIndex = -1

        ' A seventh class list is filled here, while REN code lists are filled only up to cmbRen6
        ' above. It is also forced to an empty selection.
        cmbClasseRen7.Items.Clear()
        ' The same ten classes are added, A4 to G. "A1" at index 3 is the last A class before "B"
        ' at 4.
        cmbClasseRen7.Items.Add("A4")
        cmbClasseRen7.Items.Add("A3")
        cmbClasseRen7.Items.Add("A2")
        cmbClasseRen7.Items.Add("A1")
        cmbClasseRen7.Items.Add("B")
        cmbClasseRen7.Items.Add("C")
        cmbClasseRen7.Items.Add("D")
        cmbClasseRen7.Items.Add("E")
        cmbClasseRen7.Items.Add("F")
        cmbClasseRen7.Items.Add("G")
        cmbClasseRen7.SelectedIndex = -1


        ' Same ten classes and order, from A4 at 0 to G at 9. No SelectedIndex is assigned after
        ' the clear, so this list also starts with no class chosen.
        cmbClasseSeEsistenti.Items.Clear()
        ' The four A classes come first, so any index below 4 is an A class. Comparing two indices
        ' gives their relative rank: B at 4 ranks ahead of D at 6.
        cmbClasseSeEsistenti.Items.Add("A4")
        cmbClasseSeEsistenti.Items.Add("A3")
        cmbClasseSeEsistenti.Items.Add("A2")
        cmbClasseSeEsistenti.Items.Add("A1")
        cmbClasseSeEsistenti.Items.Add("B")
        cmbClasseSeEsistenti.Items.Add("C")
        cmbClasseSeEsistenti.Items.Add("D")
        cmbClasseSeEsistenti.Items.Add("E")
        cmbClasseSeEsistenti.Items.Add("F")
        ' "G" at index 9 is the last entry added, which completes the last list that inizializza
        ' fills.
        cmbClasseSeEsistenti.Items.Add("G")

    End Sub

End Class
