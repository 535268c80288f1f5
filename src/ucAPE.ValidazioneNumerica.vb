' Sends the typed text of a fixed set of numeric ucAPE text boxes through one shared handler,
' NumericText_Validate, by subscribing it to each box's PreviewTextInput event. The subscription
' happens when the control finishes initializing. PreviewTextInput tunnels and is raised before
' the text box inserts the characters, so the handler sees each piece of typed text first and can
' stop it by setting e.Handled. The wiring relies on the named text boxes already existing, which
' holds once Initialized is raised.
Imports System.Windows.Controls
Imports Xceed.Wpf.Toolkit

Partial Public Class ucAPE
    Inherits UserControl

#Region "Generale"

    ''' <summary>
    ''' Handles MyBase.Initialized runs this once per instance, after the XAML content is built.
    ''' Nothing here removes the handlers, so calling this method a second time would attach the
    ''' validator twice to every box.
    ''' </summary>
    Private Sub CollegaValidazioneNumerica(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Initialized

        ' Every line adds the same delegate, so a new numeric field needs one more line here.
        ' Pasted text and values assigned from code do not raise PreviewTextInput, so this wiring
        ' only covers typed input.
        AddHandler txtLatGis.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtLongGIS.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtCAP.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtAnno.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler TxtSuRaff.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtVolumeRaff.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtEpSeEsistenti.PreviewTextInput, AddressOf NumericText_Validate
        ' The Tempo and EpglnrenRacc boxes come in six numbered pairs, 1 to 6, and each pair is
        ' subscribed together.
        AddHandler txtTempo1.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtEpglnrenRacc1.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtTempo2.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtEpglnrenRacc2.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtTempo3.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtEpglnrenRacc3.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtTempo4.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtEpglnrenRacc4.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtTempo5.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtEpglnrenRacc5.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtTempo6.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtEpglnrenRacc6.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtEpglRacc.PreviewTextInput, AddressOf NumericText_Validate
        ' The AnnoInst and PotNom boxes come in twelve numbered pairs, 1 to 12. A thirteenth pair
        ' would need its own two lines.
        AddHandler txtAnnoInst1.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtPotNom1.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtAnnoInst2.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtPotNom2.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtAnnoInst3.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtPotNom3.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtAnnoInst4.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtPotNom4.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtAnnoInst5.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtPotNom5.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtAnnoInst6.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtPotNom6.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtAnnoInst7.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtPotNom7.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtAnnoInst8.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtPotNom8.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtAnnoInst9.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtPotNom9.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtAnnoInst10.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtPotNom10.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtAnnoInst11.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtPotNom11.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtAnnoInst12.PreviewTextInput, AddressOf NumericText_Validate
        AddHandler txtPotNom12.PreviewTextInput, AddressOf NumericText_Validate

    End Sub

#End Region

End Class
