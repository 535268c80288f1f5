' Fills the control's pick lists and grid sources with fixed Italian option text, and gives each
' of the three plant grids a new collection holding one blank row. Every list is rebuilt from
' empty, so a combo's selected index is the position of its text in the order added here. Any code
' that reads SelectedIndex therefore depends on that order. Energy-source text is shared through a
' local fonti array, while plant types, units and cadastre kinds are repeated inline for each
' numbered combo. Two defaults are set: cmbSoftware on "Si", and cmbSemplificato on "No" with the
' user unable to change it.
Imports System.Collections.ObjectModel
Imports System.Windows.Controls
Imports C1.WPF.FlexGrid

Partial Public Class ucAPEConv
    Inherits UserControl


#Region "METODI"
    ''' <summary>
    ''' Resets the input state of the control. After it runs, each grid shows exactly one empty
    ''' cImpiantoConv row and every combo named here holds only the entries below, whatever it held
    ''' before. Because the three collections are new objects, rows entered earlier are dropped from
    ''' the grids, and any other reference to an old collection stops matching what the grids show.
    ''' It must run only after the named controls exist, since it uses each one directly and would
    ''' throw NullReferenceException on a missing one.
    ''' </summary>
    Private Sub inizializza()
        ' Declared with upper bound 13, so the array holds 14 entries, indices 0 through 13. The
        ' loops below use the same literal 13 as their last index, so adding a source means
        ' raising both this bound and every loop limit. Raising only the bound leaves the new text
        ' out of the combos; raising only a loop limit throws IndexOutOfRangeException.
        Dim fonti(13) As String
        ' Position in this array becomes the item index in every cmbVettore combo, for example
        ' index 0 is "Energia elettrica" and index 11 is "Teleriscaldamento".
        fonti(0) = "Energia elettrica"
        fonti(1) = "Gas naturale"
        fonti(2) = "GPL"
        fonti(3) = "Carbone"
        fonti(4) = "Gasolio e Olio combustibile"
        fonti(5) = "Biomasse solide"
        fonti(6) = "Biomasse liquide"
        fonti(7) = "Biomasse gassose"
        fonti(8) = "Solare fotovoltaico"
        fonti(9) = "Solare termico"
        fonti(10) = "Eolico"
        fonti(11) = "Teleriscaldamento"
        fonti(12) = "Teleraffrescamento"
        fonti(13) = "altro"

        ' Each list is a new ObservableCollection rather than a cleared one, so the grids bound
        ' below point at fresh objects. ObservableCollection raises change notifications on Add
        ' and Remove, so rows added later through these fields appear in the grids without
        ' rebinding.
        lstRiscaldamento = New ObservableCollection(Of cImpiantoConv)
        lstRaffrescamento = New ObservableCollection(Of cImpiantoConv)
        lstAcs = New ObservableCollection(Of cImpiantoConv)

        ' Seeds one default-constructed cImpiantoConv per list, so each grid opens with a single
        ' row ready for input instead of an empty table.
        lstRiscaldamento.Add(New cImpiantoConv)
        lstRaffrescamento.Add(New cImpiantoConv)
        lstAcs.Add(New cImpiantoConv)

        ' Binding happens after seeding, so each grid receives a collection that already contains
        ' its starting row, and it displays the same item objects the fields hold.
        grdRiscaldamento.ItemsSource = lstRiscaldamento
        grdRaffrescamento.ItemsSource = lstRaffrescamento
        grdAcs.ItemsSource = lstAcs

        ' Gets two entries: index 0 for the ante-intervento case and index 1 for the
        ' post-intervento case. No entry is selected here.
        txtAltro.Items.Clear()
        txtAltro.Items.Add("Superbonus Ante-intervento")
        txtAltro.Items.Add("Superbonus Post-intervento")

        ' The three cadastre combos get the same three entries in the same order, so index 0, 1
        ' and 2 mean the same register in cmbTipoCatasto, cmbTipoCatastoCat1 and
        ' cmbTipoCatastoCat2. Edit all three lists together to keep the indices aligned.
        cmbTipoCatasto.Items.Clear()
        cmbTipoCatasto.Items.Add("Cat. Terreni")
        cmbTipoCatasto.Items.Add("Cat. Fabbricati")
        cmbTipoCatasto.Items.Add("Cat. Tavolare")

        ' Second copy of the cadastre list; Clear first, so a repeated call does not double the
        ' three entries.
        cmbTipoCatastoCat1.Items.Clear()
        cmbTipoCatastoCat1.Items.Add("Cat. Terreni")
        cmbTipoCatastoCat1.Items.Add("Cat. Fabbricati")
        cmbTipoCatastoCat1.Items.Add("Cat. Tavolare")

        ' Last of the three identical cadastre lists. No selection is made for any of them, and
        ' clearing the items drops any earlier selection, so each starts with SelectedIndex -1
        ' until the user chooses.
        cmbTipoCatastoCat2.Items.Clear()
        cmbTipoCatastoCat2.Items.Add("Cat. Terreni")
        cmbTipoCatastoCat2.Items.Add("Cat. Fabbricati")
        cmbTipoCatastoCat2.Items.Add("Cat. Tavolare")

        ' "Si" sits at index 0 and "No" at index 1, the same order used by cmbSoftware and
        ' cmbSemplificato; this combo is left without a default.
        cmbSopralluoghi.Items.Clear()
        cmbSopralluoghi.Items.Add("Si")
        cmbSopralluoghi.Items.Add("No")

        cmbSoftware.Items.Clear()
        cmbSoftware.Items.Add("Si")
        cmbSoftware.Items.Add("No")
        ' Set after both items are added, so index 0 selects "Si". In WPF, changing SelectedIndex
        ' raises SelectionChanged, so any handler attached to this combo runs during
        ' initialization.
        cmbSoftware.SelectedIndex = 0

        cmbSemplificato.Items.Clear()
        cmbSemplificato.Items.Add("Si")
        cmbSemplificato.Items.Add("No")
        ' Index 1 selects "No", following the order of the two Add calls above.
        cmbSemplificato.SelectedIndex = 1

        ' Disabled only after the default is set, so the combo shows "No" and the user cannot
        ' change it through the UI, though code can still set SelectedIndex.
        cmbSemplificato.IsEnabled = False

        ' Seven source combos, cmbVettore6 through cmbVettore12, receive the fonti entries in
        ' array order. Clearing first keeps a repeated call from doubling the list.
        cmbVettore6.Items.Clear()
        ' Runs 14 times, i from 0 to 13, matching the array bounds exactly. A SelectedIndex of 5
        ' in any of these combos therefore reads back as "Biomasse solide".
        For i = 0 To 13
            cmbVettore6.Items.Add(fonti(i))
        Next

        ' Same fill as cmbVettore6, so equal indices mean the same source in both combos.
        cmbVettore7.Items.Clear()
        For i = 0 To 13
            cmbVettore7.Items.Add(fonti(i))
        Next

        cmbVettore8.Items.Clear()
        For i = 0 To 13
            cmbVettore8.Items.Add(fonti(i))
        Next

        cmbVettore9.Items.Clear()
        For i = 0 To 13
            cmbVettore9.Items.Add(fonti(i))
        Next

        ' Same 14 entries again; an index taken from one source combo can be applied to any other
        ' of the seven.
        cmbVettore10.Items.Clear()
        For i = 0 To 13
            cmbVettore10.Items.Add(fonti(i))
        Next

        cmbVettore11.Items.Clear()
        For i = 0 To 13
            cmbVettore11.Items.Add(fonti(i))
        Next

        ' Last source combo, with the same order and the same hard-coded limit of 13 as the six
        ' before it.
        cmbVettore12.Items.Clear()
        For i = 0 To 13
            cmbVettore12.Items.Add(fonti(i))
        Next

        ' Plant-type list of 32 entries, from index 0 "Caldaia standard" to index 31 "Altro". The
        ' same sequence is repeated verbatim for cmbTipoImp7 through cmbTipoImp12. Any insertion
        ' must go at the same position in all seven blocks, or equal indices will name different
        ' plant types.
        cmbTipoImp6.Items.Clear()
        cmbTipoImp6.Items.Add("Caldaia standard")
        cmbTipoImp6.Items.Add("Caldaia a condensazione")
        cmbTipoImp6.Items.Add("Stufa o caminetto")
        cmbTipoImp6.Items.Add("Riscaldamento elettrico")
        ' Heat-pump entries fill indices 4 through 15 in groups of four per drive type, each group
        ' in the order aria-aria, aria-acqua, acqua-aria, acqua-acqua.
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
        ' This text sits at index 19 here but at index 11 in fonti, so an index from a cmbTipoImp
        ' combo cannot be used to look up a cmbVettore entry; only the text matches.
        cmbTipoImp6.Items.Add("Teleriscaldamento")
        cmbTipoImp6.Items.Add("Eolico")
        cmbTipoImp6.Items.Add("Ventilatori")
        cmbTipoImp6.Items.Add("Lampade ad incandescenza")
        cmbTipoImp6.Items.Add("Lampade fluorescenti")
        cmbTipoImp6.Items.Add("Lampade a led")
        cmbTipoImp6.Items.Add("Lampade a scarica")
        ' Indices 26 through 30 are the lift, escalator and moving-walkway entries, with 31
        ' "Altro" closing the list.
        cmbTipoImp6.Items.Add("Ascensore a motore elettrico a fune con contrappeso")
        cmbTipoImp6.Items.Add("Ascensore a motore elettrico a fune con argano agganciato")
        cmbTipoImp6.Items.Add("Ascensore idraulico")
        cmbTipoImp6.Items.Add("Scala mobile")
        cmbTipoImp6.Items.Add("Marciapiede mobile")
        cmbTipoImp6.Items.Add("Altro")


        ' Second copy of the 32 plant types, in the same order as cmbTipoImp6.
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

        ' Third copy; each block clears its combo first, so rerunning the method leaves exactly 32
        ' items.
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

        ' Fourth copy, index-aligned with the other plant-type combos.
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

        ' Fifth copy, identical to the block for cmbTipoImp6.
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

        ' Sixth copy; a change made to one block and not this one would shift the meaning of its
        ' indices.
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

        ' Seventh and last plant-type copy; as with all of them, no entry is preselected.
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

        ' Unit combos cmbFontiUm1 through cmbFontiUm13 each get four units in the order Nm³, l,
        ' kg, kWh, so SelectedIndex 3 means kWh in any of them. No unit is preselected.
        cmbFontiUm1.Items.Clear()
        ' The superscript three is a different character from the digit 3, so any text comparison
        ' against this entry must use the same character.
        cmbFontiUm1.Items.Add("Nm³")
        cmbFontiUm1.Items.Add("l")
        cmbFontiUm1.Items.Add("kg")
        cmbFontiUm1.Items.Add("kWh")

        ' Same four units in the same order; keep all thirteen blocks identical so an index means
        ' the same unit everywhere.
        cmbFontiUm2.Items.Clear()
        cmbFontiUm2.Items.Add("Nm³")
        cmbFontiUm2.Items.Add("l")
        cmbFontiUm2.Items.Add("kg")
        cmbFontiUm2.Items.Add("kWh")

        cmbFontiUm3.Items.Clear()
        cmbFontiUm3.Items.Add("Nm³")
        cmbFontiUm3.Items.Add("l")
        cmbFontiUm3.Items.Add("kg")
        cmbFontiUm3.Items.Add("kWh")

        cmbFontiUm4.Items.Clear()
        cmbFontiUm4.Items.Add("Nm³")
        cmbFontiUm4.Items.Add("l")
        cmbFontiUm4.Items.Add("kg")
        cmbFontiUm4.Items.Add("kWh")

        cmbFontiUm5.Items.Clear()
        cmbFontiUm5.Items.Add("Nm³")
        cmbFontiUm5.Items.Add("l")
        cmbFontiUm5.Items.Add("kg")
        cmbFontiUm5.Items.Add("kWh")

        ' Sixth unit combo; the unit combos are numbered 1 to 13, unlike the source and plant-type
        ' combos, which are numbered 6 to 12.
        cmbFontiUm6.Items.Clear()
        cmbFontiUm6.Items.Add("Nm³")
        cmbFontiUm6.Items.Add("l")
        cmbFontiUm6.Items.Add("kg")
        cmbFontiUm6.Items.Add("kWh")

        cmbFontiUm7.Items.Clear()
        cmbFontiUm7.Items.Add("Nm³")
        cmbFontiUm7.Items.Add("l")
        cmbFontiUm7.Items.Add("kg")
        cmbFontiUm7.Items.Add("kWh")

        cmbFontiUm8.Items.Clear()
        cmbFontiUm8.Items.Add("Nm³")
        cmbFontiUm8.Items.Add("l")
        cmbFontiUm8.Items.Add("kg")
        cmbFontiUm8.Items.Add("kWh")

        cmbFontiUm9.Items.Clear()
        cmbFontiUm9.Items.Add("Nm³")
        cmbFontiUm9.Items.Add("l")
        cmbFontiUm9.Items.Add("kg")
        cmbFontiUm9.Items.Add("kWh")

        ' Tenth unit combo, filled exactly like the first.
        cmbFontiUm10.Items.Clear()
        cmbFontiUm10.Items.Add("Nm³")
        cmbFontiUm10.Items.Add("l")
        cmbFontiUm10.Items.Add("kg")
        cmbFontiUm10.Items.Add("kWh")

        cmbFontiUm11.Items.Clear()
        cmbFontiUm11.Items.Add("Nm³")
        cmbFontiUm11.Items.Add("l")
        cmbFontiUm11.Items.Add("kg")
        cmbFontiUm11.Items.Add("kWh")

        cmbFontiUm12.Items.Clear()
        cmbFontiUm12.Items.Add("Nm³")
        cmbFontiUm12.Items.Add("l")
        cmbFontiUm12.Items.Add("kg")
        cmbFontiUm12.Items.Add("kWh")

        ' Last unit combo. Thirteen unit combos are filled against seven source and seven
        ' plant-type combos, so unit combos 1 to 5 and 13 have no source or plant-type combo with
        ' the same number in this method.
        cmbFontiUm13.Items.Clear()
        cmbFontiUm13.Items.Add("Nm³")
        cmbFontiUm13.Items.Add("l")
        cmbFontiUm13.Items.Add("kg")
        cmbFontiUm13.Items.Add("kWh")

    End Sub

#End Region

End Class
