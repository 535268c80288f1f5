Partial Public Class ucAQE
    Inherits System.Windows.Controls.UserControl
    Implements System.Windows.Markup.IComponentConnector

    ''' <summary>
    ''' The XAML loader calls this once for each element in ucAQE.xaml that has a connection ID, and
    ''' passes that element as target. Each number below must stay paired with the same element in
    ''' the markup. Each branch stores the element in its field, attaches the input filter where
    ''' there is one, and returns at once.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        ' Every cast is a CType to the exact control class the field is declared as. If an
        ' element's type changes in the markup, for example from TextBox to Label, this cast
        ' throws InvalidCastException while the view loads. The field declaration and the cast
        ' must therefore change together.
        If (connectionId = 1) Then
            Me.lblDestUsoCodice = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 2) Then
            ' optResidenziale and optNonResidenziale are CheckBoxes, not RadioButtons, so nothing
            ' here stops both from being ticked. A rule that only one may be set has to be
            ' enforced wherever their values are read.
            Me.optResidenziale = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 3) Then
            Me.optNonResidenziale = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 4) Then
            Me.lblDestUso = CType(target,System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 5) Then
            ' The optOggetto and optMotivazione groups are also independent CheckBoxes, so any
            ' number in each group can be checked at once, including none.
            Me.optOggetto1 = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 6) Then
            Me.optOggetto2 = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 7) Then
            Me.optOggetto3 = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 8) Then
            ' txtNumUnita gets no text filter because IntegerUpDown holds an integer value itself.
            ' Read it through Value, which is nullable and is Nothing when the box is left empty.
            Me.txtNumUnita = CType(target,Xceed.Wpf.Toolkit.IntegerUpDown)
            Return
        End If
        If (connectionId = 9) Then
            Me.optMotivazione1 = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 10) Then
            Me.optMotivazione2 = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 11) Then
            Me.optMotivazione3 = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 12) Then
            Me.optMotivazione4 = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 13) Then
            Me.optMotivazione5 = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 14) Then
            Me.optMotivazione6 = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 15) Then
            ' txtAltro is free text with no filter.
            Me.txtAltro = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 16) Then
            Me.imgFoto = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 17) Then
            Me.lblRegione = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 18) Then
            Me.lblComune = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 19) Then
            Me.txtIndirizzo = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 20) Then
            Me.txtPiano = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 21) Then
            Me.txtInterno = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 22) Then
            Me.txtLatGis = CType(target,System.Windows.Controls.TextBox)
            ' PreviewTextInput is a tunnelling event raised before typed text reaches the box, so
            ' a handler that marks the event handled keeps the character out. Pasted text and text
            ' assigned from code do not pass through this event. Code that reads these fields
            ' cannot assume the handler has seen every character.
            AddHandler Me.txtLatGis.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 23) Then
            ' txtLatGis and txtLongGIS share NumericText_Validate with the postcode, year, area
            ' and power fields. Any change to the characters it lets through applies to all of
            ' them at once.
            Me.txtLongGIS = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtLongGIS.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 24) Then
            Me.lblZona = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 25) Then
            Me.txtCAP = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtCAP.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 26) Then
            Me.txtAnno = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAnno.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 27) Then
            ' lblSURisc is a display-only Label, while txtSuRaff beside it is an editable filtered
            ' TextBox. The same split holds for lblVRisc and txtVolumeRaff, so only the second
            ' value in each pair can be typed in.
            Me.lblSURisc = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 28) Then
            Me.txtSuRaff = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtSuRaff.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 29) Then
            Me.lblVRisc = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 30) Then
            Me.txtVolumeRaff = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtVolumeRaff.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 31) Then
            ' txtComune is a WatermarkTextBox with no filter. It is separate from the lblComune
            ' Label above, so the two can show different text unless something keeps them in step.
            Me.txtComune = CType(target,Xceed.Wpf.Toolkit.WatermarkTextBox)
            Return
        End If
        If (connectionId = 32) Then
            ' txtSezione, txtfoglio and txtParticella are plain TextBoxes with no filter, so
            ' letters and separators are accepted.
            Me.txtSezione = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 33) Then
            Me.txtfoglio = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 34) Then
            Me.txtParticella = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 35) Then
            ' txtda1 to txtda8 and txtAltriSub1 to txtAltriSub20 form one unbroken filtered run,
            ' IDs 35 to 62. A new field in either series needs its own connection ID and its own
            ' branch here. A field with no branch stays Nothing, and any later access through it
            ' throws.
            Me.txtda1 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtda1.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 36) Then
            Me.txtda2 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtda2.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 37) Then
            Me.txtda3 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtda3.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 38) Then
            Me.txtda4 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtda4.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 39) Then
            Me.txtda5 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtda5.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 40) Then
            Me.txtda6 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtda6.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 41) Then
            Me.txtda7 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtda7.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 42) Then
            Me.txtda8 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtda8.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 43) Then
            Me.txtAltriSub1 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAltriSub1.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 44) Then
            Me.txtAltriSub2 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAltriSub2.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 45) Then
            Me.txtAltriSub3 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAltriSub3.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 46) Then
            Me.txtAltriSub4 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAltriSub4.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 47) Then
            Me.txtAltriSub5 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAltriSub5.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 48) Then
            Me.txtAltriSub6 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAltriSub6.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 49) Then
            Me.txtAltriSub7 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAltriSub7.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 50) Then
            Me.txtAltriSub8 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAltriSub8.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 51) Then
            Me.txtAltriSub9 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAltriSub9.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 52) Then
            Me.txtAltriSub10 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAltriSub10.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 53) Then
            Me.txtAltriSub11 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAltriSub11.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 54) Then
            Me.txtAltriSub12 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAltriSub12.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 55) Then
            Me.txtAltriSub13 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAltriSub13.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 56) Then
            Me.txtAltriSub14 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAltriSub14.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 57) Then
            Me.txtAltriSub15 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAltriSub15.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 58) Then
            Me.txtAltriSub16 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAltriSub16.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 59) Then
            Me.txtAltriSub17 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAltriSub17.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 60) Then
            Me.txtAltriSub18 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAltriSub18.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 61) Then
            Me.txtAltriSub19 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAltriSub19.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 62) Then
            Me.txtAltriSub20 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAltriSub20.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 63) Then
            ' chk1Risc to chk6Trasp are independent CheckBoxes, so any combination of systems can
            ' be ticked, including none.
            Me.chk1Risc = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 64) Then
            Me.chk2Raff = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 65) Then
            Me.chk3Vent = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 66) Then
            Me.chk4Acs = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 67) Then
            Me.chk5Ill = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 68) Then
            Me.chk6Trasp = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 69) Then
            ' The envelope description boxes txtCopertura, txtSTruttura, txtTelaio, txtVetro and
            ' txtOmbreggiatura take any text. Only their Metri companions carry the filter.
            Me.txtCopertura = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 70) Then
            Me.txtSTruttura = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 71) Then
            Me.txtTelaio = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 72) Then
            Me.txtTelaioMetri = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtTelaioMetri.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 73) Then
            Me.txtVetro = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 74) Then
            Me.txtVetroMetri = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtVetroMetri.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 75) Then
            Me.txtOmbreggiatura = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 76) Then
            Me.txtOmbreggiaturaMetri = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtOmbreggiaturaMetri.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 77) Then
            ' TxtSUH, TxtSUC, txtVolH, txtSD, txtSV and the other txt-prefixed names from here to
            ' txtVettoreEspo are Labels despite the prefix. They have no Text property, so their
            ' value is set and read through Content.
            Me.TxtSUH = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 78) Then
            Me.TxtSUC = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 79) Then
            ' txtSUTot and txtVolC are the only editable, filtered boxes among these fields. Every
            ' other field in this block is display-only.
            Me.txtSUTot = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtSUTot.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 80) Then
            Me.txtVolH = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 81) Then
            Me.txtVolC = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtVolC.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 82) Then
            Me.txtSD = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 83) Then
            Me.txtSV = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 84) Then
            Me.txtEPHnd = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 85) Then
            Me.txtAsol = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 86) Then
            Me.txtYIE = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 87) Then
            Me.txtEpglnren = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 88) Then
            Me.txtEpglRen = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 89) Then
            Me.txtEpglTot = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 90) Then
            Me.txtENEspo = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 91) Then
            Me.txtVettoreEspo = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 92) Then
            ' Each of the twelve system rows has the same five controls sharing one number:
            ' cmbTipoImp, txtAnnoInst, txtCatasto, txtPotNom and cmbVettore. Only txtAnnoInst and
            ' txtPotNom carry the filter, and txtCatasto accepts any text. A new row needs five
            ' new IDs and five branches in the same pattern.
            Me.cmbTipoImp1 = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 93) Then
            Me.txtAnnoInst1 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAnnoInst1.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 94) Then
            Me.txtCatasto1 = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 95) Then
            Me.txtPotNom1 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtPotNom1.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 96) Then
            ' The cmbVettore and cmbTipoImp boxes get no handler here. Any selection logic for
            ' them is attached elsewhere, not through this method.
            Me.cmbVettore1 = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 97) Then
            Me.cmbTipoImp2 = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 98) Then
            Me.txtAnnoInst2 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAnnoInst2.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 99) Then
            Me.txtCatasto2 = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 100) Then
            Me.txtPotNom2 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtPotNom2.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 101) Then
            Me.cmbVettore2 = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 102) Then
            ' lblEtaH, lblEPRenH and lblEPnRenH are Labels that come after rows 1 and 2 in ID
            ' order. Each later lbl group follows its own rows in the same way, so these groups
            ' show values and take no input.
            Me.lblEtaH = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 103) Then
            Me.lblEPRenH = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 104) Then
            Me.lblEPnRenH = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 105) Then
            Me.cmbTipoImp3 = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 106) Then
            Me.txtAnnoInst3 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAnnoInst3.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 107) Then
            Me.txtCatasto3 = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 108) Then
            Me.txtPotNom3 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtPotNom3.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 109) Then
            Me.cmbVettore3 = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 110) Then
            Me.cmbTipoImp4 = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 111) Then
            Me.txtAnnoInst4 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAnnoInst4.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 112) Then
            Me.txtCatasto4 = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 113) Then
            Me.txtPotNom4 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtPotNom4.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 114) Then
            Me.cmbVettore4 = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 115) Then
            ' lblEtaC, lblEPRenC and lblEPnRenC are display-only Labels placed after rows 3 and 4
            ' in ID order.
            Me.lblEtaC = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 116) Then
            Me.lblEPRenC = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 117) Then
            Me.lblEPnRenC = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 118) Then
            Me.cmbTipoImp5 = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 119) Then
            Me.txtAnnoInst5 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAnnoInst5.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 120) Then
            Me.txtCatasto5 = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 121) Then
            Me.txtPotNom5 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtPotNom5.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 122) Then
            Me.cmbVettore5 = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 123) Then
            ' lblEtaACS, lblEpRenW and lblEPnRenW are display-only Labels placed after row 5 in ID
            ' order.
            Me.lblEtaACS = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 124) Then
            Me.lblEpRenW = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 125) Then
            Me.lblEPnRenW = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 126) Then
            Me.cmbTipoImp6 = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 127) Then
            Me.txtAnnoInst6 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAnnoInst6.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 128) Then
            Me.txtCatasto6 = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 129) Then
            Me.txtPotNom6 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtPotNom6.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 130) Then
            Me.cmbVettore6 = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 131) Then
            Me.cmbTipoImp7 = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 132) Then
            Me.txtAnnoInst7 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAnnoInst7.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 133) Then
            Me.txtCatasto7 = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 134) Then
            Me.txtPotNom7 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtPotNom7.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 135) Then
            Me.cmbVettore7 = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 136) Then
            Me.cmbTipoImp8 = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 137) Then
            Me.txtAnnoInst8 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAnnoInst8.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 138) Then
            Me.txtCatasto8 = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 139) Then
            Me.txtPotNom8 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtPotNom8.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 140) Then
            Me.cmbVettore8 = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 141) Then
            Me.cmbTipoImp9 = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 142) Then
            Me.txtAnnoInst9 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAnnoInst9.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 143) Then
            Me.txtCatasto9 = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 144) Then
            Me.txtPotNom9 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtPotNom9.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 145) Then
            Me.cmbVettore9 = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 146) Then
            ' lblEpRenVent and lblEPnRenVent are display-only Labels that follow rows 6 to 9 in ID
            ' order. This group has no lblEta Label, unlike the groups above.
            Me.lblEpRenVent = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 147) Then
            Me.lblEPnRenVent = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 148) Then
            Me.cmbTipoImp10 = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 149) Then
            Me.txtAnnoInst10 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAnnoInst10.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 150) Then
            Me.txtCatasto10 = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 151) Then
            Me.txtPotNom10 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtPotNom10.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 152) Then
            Me.cmbVettore10 = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 153) Then
            ' lblEpRenIll and lblEPnRenIll are display-only Labels placed after row 10 in ID
            ' order.
            Me.lblEpRenIll = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 154) Then
            Me.lblEPnRenIll = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 155) Then
            Me.cmbTipoImp11 = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 156) Then
            Me.txtAnnoInst11 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAnnoInst11.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 157) Then
            Me.txtCatasto11 = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 158) Then
            Me.txtPotNom11 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtPotNom11.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 159) Then
            Me.cmbVettore11 = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 160) Then
            Me.cmbTipoImp12 = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 161) Then
            Me.txtAnnoInst12 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtAnnoInst12.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 162) Then
            Me.txtCatasto12 = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 163) Then
            Me.txtPotNom12 = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtPotNom12.PreviewTextInput, New System.Windows.Input.TextCompositionEventHandler(AddressOf Me.NumericText_Validate)
            Return
        End If
        If (connectionId = 164) Then
            Me.cmbVettore12 = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 165) Then
            ' lblEPRenT and lblEPnRenT are display-only Labels placed after rows 11 and 12, the
            ' last system rows.
            Me.lblEPRenT = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 166) Then
            Me.lblEPnRenT = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 167) Then
            ' txtNomeSw and txtProduttore are Labels, and txtDichiarazioneSW is a TextBlock. None
            ' of them is editable, so their values must be set from code.
            Me.txtNomeSw = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 168) Then
            Me.txtProduttore = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 169) Then
            Me.txtDichiarazioneSW = CType(target,System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 170) Then
            ' txtInfo is an editable TextBox with no filter, so it accepts any text, including
            ' line breaks if the markup allows them.
            Me.txtInfo = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 171) Then
            ' txtNomeP to txtOrdineP are Labels, and txtInfoP is a TextBlock. The technician block
            ' is display-only and is filled from code, not typed in.
            Me.txtNomeP = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 172) Then
            Me.txtIndirizzoP = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 173) Then
            Me.txtEmailP = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 174) Then
            Me.txtTelefonoP = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 175) Then
            Me.txtTitoloP = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 176) Then
            Me.txtOrdineP = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 177) Then
            Me.txtInfoP = CType(target,System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 178) Then
            ' txtData and txtValidita are DatePickers despite the prefix. Read them through
            ' SelectedDate, a nullable Date that is Nothing when no date has been picked, not
            ' through Text.
            Me.txtData = CType(target,System.Windows.Controls.DatePicker)
            Return
        End If
        If (connectionId = 179) Then
            ' txtCodice is an editable TextBox with no filter, so letters and digits are both
            ' accepted.
            Me.txtCodice = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 180) Then
            Me.txtValidita = CType(target,System.Windows.Controls.DatePicker)
            Return
        End If
        ' Every branch above returns, so this line runs only when connectionId matches none of IDs
        ' 1 to 180. It is the only place in this method that sets _contentLoaded.
        Me._contentLoaded = True
    End Sub
End Class
