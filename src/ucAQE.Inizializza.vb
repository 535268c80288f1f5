Imports C1.WPF.FlexGrid
Imports System.Windows.Media.Animation
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Windows.Xps.Packaging

Partial Public Class ucAQE
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Fills the twelve energy-source lists and the twelve plant-type lists, resets the free-text
    ''' box and writes the software identity labels. Every list is cleared before it is filled, so
    ''' calling this again rebuilds the lists instead of appending duplicates; each call also drops
    ''' whatever the user had selected.
    ''' </summary>
    Private Sub inizializza()

        ' Dim elenco(13) gives fourteen slots, indices 0 to 13. Each energy-source list shows them
        ' in this order, so a choice's SelectedIndex equals its position here; for example "Solare
        ' termico" is index 9. Reordering or inserting an entry changes the index of every entry
        ' after it.
        Dim elenco(13) As String
        ' Index 0 is electricity, at the top of every energy-source list. A SelectedIndex of 0
        ' therefore means a real choice, while -1 means nothing is selected.
        elenco(0) = "Energia elettrica"
        ' Indices 1 to 4 hold the fossil fuels in this order: natural gas, GPL, coal, then oil. A
        ' list showing "Carbone" reports SelectedIndex 3.
        elenco(1) = "Gas naturale"
        ' "GPL" is index 2. It is the only energy source written as an abbreviation, so a text
        ' comparison has to use exactly these three capital letters.
        elenco(2) = "GPL"
        elenco(3) = "Carbone"
        ' Gas oil and fuel oil share one entry at index 4. Choosing it gives no way to tell the
        ' two fuels apart by index or by text.
        elenco(4) = "Gasolio e Olio combustibile"
        ' The three biomass forms are adjacent at indices 5, 6 and 7: solid, liquid and gaseous.
        ' Any range check from 5 to 7 depends on this order staying as written.
        elenco(5) = "Biomasse solide"
        elenco(6) = "Biomasse liquide"
        elenco(7) = "Biomasse gassose"
        ' Photovoltaic is index 8, just before solar thermal at 9. The plant-type lists reverse
        ' this pair, with thermal at 16 and photovoltaic at 17, so the two index sets cannot be
        ' mapped onto each other by a fixed offset.
        elenco(8) = "Solare fotovoltaico"
        elenco(9) = "Solare termico"
        ' "Eolico" is index 10 here but index 20 in the plant-type lists. The same label sits at
        ' different positions in the two sets.
        elenco(10) = "Eolico"
        ' "Teleriscaldamento" is index 11 here and 19 in the plant-type lists. A match on the text
        ' finds it in both sets, but a match on the index does not.
        elenco(11) = "Teleriscaldamento"
        ' "Teleraffrescamento" at index 12 has no entry with the same text among the plant types.
        ' Only the energy-source lists offer it.
        elenco(12) = "Teleraffrescamento"
        ' "altro" is the last entry, index 13, and is written in lower case, unlike "Altro" in the
        ' plant-type lists. Any comparison against the selected text has to match this exact
        ' spelling.
        elenco(13) = "altro"
        ' Disabled before any list is filled, so the free-text box always starts disabled after
        ' this runs, whatever state it was left in.
        txtAltro.IsEnabled = False


        ' Clearing Items also clears the current selection, so SelectedIndex returns to -1 until
        ' the user picks again.
        cmbVettore1.Items.Clear()
        ' The bound 13 is the upper index of elenco and appears again in all twelve loops. If an
        ' energy source is added to the Dim without raising each bound, the new entry never
        ' reaches the lists. If a bound is raised above the Dim, the loop indexes past the array
        ' and throws IndexOutOfRangeException.
        For i = 0 To 13
            ' Each Add appends at the end, so the visible order follows i from 0 up to 13. After
            ' the loop, cmbVettore1.Items.Count is 14.
            cmbVettore1.Items.Add(elenco(i))
        Next

        ' All twelve energy-source lists receive the same fourteen strings in the same order, so
        ' an index read from any one of them means the same source. Changing one loop alone breaks
        ' that.
        cmbVettore2.Items.Clear()
        ' The loop runs from the same 0 to 13 as row 1, so the entry at index 13 in this list is
        ' also "altro".
        For i = 0 To 13
            ' Items are added one at a time and only after the Clear above. A second call to
            ' inizializza therefore leaves 14 items, not 28.
            cmbVettore2.Items.Add(elenco(i))
        Next

        ' Without this Clear, a repeated call would append a second copy. Indices 14 to 27 would
        ' then repeat 0 to 13, and the same source would have two indices.
        cmbVettore3.Items.Clear()
        ' The third row reads the same elenco array, so any change to its contents shows up in
        ' this list too.
        For i = 0 To 13
            cmbVettore3.Items.Add(elenco(i))
        Next


        ' The blank line above is only layout. This block follows the same clear-then-fill pattern
        ' as rows 1 to 3.
        cmbVettore4.Items.Clear()
        ' After this loop, cmbVettore4 holds 14 entries, and SelectedIndex 9 here is solar
        ' thermal, as in every other row.
        For i = 0 To 13
            cmbVettore4.Items.Add(elenco(i))
        Next

        ' Row 5 is cleared first, so any earlier selection in it is lost whenever inizializza
        ' runs.
        cmbVettore5.Items.Clear()
        ' The upper bound 13 has to stay equal to the last index of elenco, as in the loops above
        ' and below.
        For i = 0 To 13
            cmbVettore5.Items.Add(elenco(i))
        Next

        ' Row 6 repeats the pattern. Its item count after the loop is 14, and index 0 is
        ' electricity.
        cmbVettore6.Items.Clear()
        ' Reading elenco(i) with i from 0 to 13 touches every slot of the array exactly once.
        For i = 0 To 13
            cmbVettore6.Items.Add(elenco(i))
        Next

        ' Row 7 is rebuilt from empty, like the others, so its contents do not depend on how often
        ' this method has run.
        cmbVettore7.Items.Clear()
        ' The same fourteen strings in the same order keep index 5 meaning solid biomass in this
        ' row too.
        For i = 0 To 13
            cmbVettore7.Items.Add(elenco(i))
        Next

        ' Row 8 is cleared before filling, so a selection made before the call does not survive
        ' it.
        cmbVettore8.Items.Clear()
        ' After this loop the last entry, index 13, is the lower-case "altro", matching rows 1 to
        ' 7.
        For i = 0 To 13
            cmbVettore8.Items.Add(elenco(i))
        Next

        ' Row 9 follows the same two steps: Clear, then fourteen Adds in array order.
        cmbVettore9.Items.Clear()
        ' Index 12 in this list is district cooling, the same as in every other energy-source row.
        For i = 0 To 13
            cmbVettore9.Items.Add(elenco(i))
        Next

        ' Row 10 is rebuilt from empty on each call.
        cmbVettore10.Items.Clear()
        ' The bound 13 here has to match both the Dim of elenco and the other eleven loops, or
        ' this row will differ in length from the rest.
        For i = 0 To 13
            cmbVettore10.Items.Add(elenco(i))
        Next

        ' Row 11 is cleared and then filled the same way, leaving 14 items.
        cmbVettore11.Items.Clear()
        ' SelectedIndex 1 in this row means natural gas, as in every other row.
        For i = 0 To 13
            cmbVettore11.Items.Add(elenco(i))
        Next

        ' Row 12 is the last energy-source list, and it too is cleared before filling.
        cmbVettore12.Items.Clear()
        ' When this loop ends, all twelve energy-source lists hold 14 items in identical order.
        ' Every list is now empty of selection.
        For i = 0 To 13
            cmbVettore12.Items.Add(elenco(i))
        Next


        ' Each plant-type list gets thirty-two string entries, index 0 "Caldaia standard" to index
        ' 31 "Altro". The items are plain strings, so SelectedItem is the label text and
        ' SelectedIndex is the position in this sequence.
        cmbTipoImp1.Items.Clear()
        ' "Caldaia standard" is index 0 and "Caldaia a condensazione" is index 1. Both are
        ' boilers, kept together at the start of the list.
        cmbTipoImp1.Items.Add("Caldaia standard")
        cmbTipoImp1.Items.Add("Caldaia a condensazione")
        ' "Stufa o caminetto" is index 2.
        cmbTipoImp1.Items.Add("Stufa o caminetto")
        ' "Riscaldamento elettrico" is index 3, the last entry before the heat-pump families begin
        ' at 4.
        cmbTipoImp1.Items.Add("Riscaldamento elettrico")
        ' Heat pumps come in three families of four, grouped by drive. Electric ones are indices 4
        ' to 7, absorption ones 8 to 11 and combustion-engine ones 12 to 15. Within each family
        ' the order is air-air, air-water, water-air, water-water. For example, the absorption
        ' water-air pump is 8 + 2 = 10.
        cmbTipoImp1.Items.Add("HP elettrica aria-aria")
        ' Within the electric family, air-water is 5, water-air is 6 and water-water is 7, which
        ' is 4 plus the position 1, 2 or 3.
        cmbTipoImp1.Items.Add("HP elettrica aria-acqua")
        cmbTipoImp1.Items.Add("HP elettrica acqua-aria")
        cmbTipoImp1.Items.Add("HP elettrica acqua-acqua")
        ' The absorption family starts at 8, which is 4 plus one family of four. Its air-air pump
        ' is therefore 8.
        cmbTipoImp1.Items.Add("HP ad assorbimento aria-aria")
        cmbTipoImp1.Items.Add("HP ad assorbimento aria-acqua")
        cmbTipoImp1.Items.Add("HP ad assorbimento acqua-aria")
        cmbTipoImp1.Items.Add("HP ad assorbimento acqua-acqua")
        ' The combustion-engine family starts at 12, which is 4 plus two families of four. For
        ' example, its water-water pump is 12 + 3 = 15.
        cmbTipoImp1.Items.Add("HP a motore endotermico aria-aria")
        cmbTipoImp1.Items.Add("HP a motore endotermico aria-acqua")
        cmbTipoImp1.Items.Add("HP a motore endotermico acqua-aria")
        ' This is index 15, the last heat pump. Inserting a heat pump anywhere above shifts every
        ' entry from here down to "Altro" by one.
        cmbTipoImp1.Items.Add("HP a motore endotermico acqua-acqua")
        ' After the heat pumps: solar thermal is 16, photovoltaic 17, cogeneration 18, district
        ' heating 19, wind 20 and fans 21.
        cmbTipoImp1.Items.Add("Impianto solare termico")
        ' "Impianto fotovoltaico" is index 17. It is the plant-type counterpart of energy source
        ' 8, not of 17, since the energy-source lists stop at 13.
        cmbTipoImp1.Items.Add("Impianto fotovoltaico")
        ' "Cogeneratore" is index 18. It has no entry with the same text among the energy sources.
        cmbTipoImp1.Items.Add("Cogeneratore")
        ' "Teleriscaldamento" here is index 19. The energy-source entry with this text is index
        ' 11.
        cmbTipoImp1.Items.Add("Teleriscaldamento")
        cmbTipoImp1.Items.Add("Eolico")
        ' "Ventilatori" is index 21, the last entry before the lamp group that starts at 22.
        cmbTipoImp1.Items.Add("Ventilatori")
        ' The four lamp types take indices 22 to 25.
        cmbTipoImp1.Items.Add("Lampade ad incandescenza")
        ' Fluorescent lamps are 23, LED lamps 24 and discharge lamps 25, following incandescent at
        ' 22.
        cmbTipoImp1.Items.Add("Lampade fluorescenti")
        cmbTipoImp1.Items.Add("Lampade a led")
        cmbTipoImp1.Items.Add("Lampade a scarica")
        ' Lifts take indices 26 to 28, the escalator 29, the moving walkway 30 and "Altro" 31.
        ' Adding an entry before "Altro" moves it to 32.
        cmbTipoImp1.Items.Add("Ascensore a motore elettrico a fune con contrappeso")
        ' The lift with a hooked winch is index 27, one after the counterweighted rope lift at 26.
        cmbTipoImp1.Items.Add("Ascensore a motore elettrico a fune con argano agganciato")
        ' "Ascensore idraulico" is index 28, closing the lift group.
        cmbTipoImp1.Items.Add("Ascensore idraulico")
        ' "Scala mobile" is index 29 and "Marciapiede mobile" is 30, just before "Altro".
        cmbTipoImp1.Items.Add("Scala mobile")
        cmbTipoImp1.Items.Add("Marciapiede mobile")
        ' The plant-type "Altro" starts with a capital letter, while the energy-source "altro" is
        ' lower case. The two spellings must be kept apart in any text comparison.
        cmbTipoImp1.Items.Add("Altro")

        ' This list and the ten after it repeat the same thirty-two entries in the same order as
        ' cmbTipoImp1, so an index means the same plant type in every row. Any change to the
        ' plant-type list has to be made identically in all twelve blocks.
        cmbTipoImp2.Items.Clear()
        ' Row 2 starts again from index 0 after its Clear. After this block,
        ' cmbTipoImp2.Items.Count is 32.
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
        ' "Altro" ends row 2 at index 31, the same position as in row 1.
        cmbTipoImp2.Items.Add("Altro")

        ' Row 3 is cleared first, so repeated calls keep it at 32 entries rather than growing to
        ' 64.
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
        ' Solar thermal is index 16 in this row as well, matching row 1.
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
        ' Row 3 ends with "Altro" at index 31.
        cmbTipoImp3.Items.Add("Altro")

        ' Row 4 follows the same clear-then-add sequence, so its indices match rows 1 to 3.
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
        ' Index 16 in row 4 is again the solar thermal plant.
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
        ' "Altro" closes row 4 at index 31.
        cmbTipoImp4.Items.Add("Altro")

        ' Row 5 is rebuilt from empty, so any selection in it is lost on each call.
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
        ' Solar thermal stays at index 16 here, because the heat-pump entries above it are
        ' unchanged.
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
        ' Row 5 ends at index 31 with "Altro".
        cmbTipoImp5.Items.Add("Altro")

        ' Row 6 is cleared and filled with the same 32 labels.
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
        ' Index 16 in row 6 is also solar thermal.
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
        ' "Altro" is index 31 in row 6.
        cmbTipoImp6.Items.Add("Altro")

        ' Row 7 repeats the block. Its selection resets whenever this method runs.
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
        ' Row 7 keeps solar thermal at index 16.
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
        ' Row 7 ends with "Altro" at 31.
        cmbTipoImp7.Items.Add("Altro")

        ' Row 8 is cleared, then receives the 32 entries in the same order.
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
        ' Solar thermal is index 16 in row 8.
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
        ' Row 8 closes at index 31.
        cmbTipoImp8.Items.Add("Altro")

        ' Row 9 is rebuilt from empty, like the others.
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
        ' Index 16 in row 9 is solar thermal, as above.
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
        ' "Altro" is index 31 in row 9.
        cmbTipoImp9.Items.Add("Altro")

        ' Row 10 is cleared and then filled with the identical sequence.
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
        ' Row 10 also has solar thermal at 16.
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
        ' Row 10 ends at index 31.
        cmbTipoImp10.Items.Add("Altro")

        ' Row 11 follows the same pattern of 32 Adds after a Clear.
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
        ' Index 16 in row 11 is solar thermal.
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
        ' "Altro" closes row 11 at index 31.
        cmbTipoImp11.Items.Add("Altro")

        ' Row 12 is the last plant-type list. It is cleared first, like the rest.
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
        ' Solar thermal is index 16 in row 12 too.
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
        ' After this line, all twelve plant-type lists hold 32 items with "Altro" at 31, and none
        ' has a selection.
        cmbTipoImp12.Items.Add("Altro")

        ' The name and producer are set through Content because these are label-style controls.
        ' The declaration below is set through Text.
        txtNomeSw.Content = "IXDEZAnet"
        ' This is the producer label, set through Content like the name above. Both labels are
        ' rewritten on every call, so any value assigned elsewhere before the call is replaced.
        txtProduttore.Content = "ALDENEX SPA"
        ' The declaration text is read from common rather than written here, so this screen shows
        ' whatever that shared value holds.
        txtDichiarazioneSW.Text = common.CERTIFICATO_SOFTWARE

    End Sub

End Class
