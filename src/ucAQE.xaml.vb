Imports System.Windows.Threading
Imports C1.WPF.FlexGrid
Imports Chilkat
Imports C1.WPF
Imports System.Windows.Interop
Imports System.Printing
Imports System.Drawing.Printing

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class ucAQE
    Inherits System.Windows.Controls.UserControl

    Public guidElemento As String
    Public descrElemento As String
    Private bCarica As Boolean

    ''' <summary>
    ''' Declaring the controls WithEvents lets handlers attach through Handles clauses. Assigning a
    ''' different instance to one of these fields moves those handlers to the new control.
    ''' </summary>
    Friend WithEvents lblDestUsoCodice As Global.System.Windows.Controls.Label
    ''' <summary>
    ''' These are CheckBoxes, not RadioButtons, so the control type enforces no mutual exclusion
    ''' between the residential and non-residential options. The same holds for the optOggetto and
    ''' optMotivazione groups.
    ''' </summary>
    Friend WithEvents optResidenziale As Global.System.Windows.Controls.CheckBox
    Friend WithEvents optNonResidenziale As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lblDestUso As Global.System.Windows.Controls.TextBlock
    Friend WithEvents optOggetto1 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents optOggetto2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents optOggetto3 As Global.System.Windows.Controls.CheckBox
    ''' <summary>
    ''' The Value of an IntegerUpDown is a Nullable(Of Integer), so it is Nothing when the field is
    ''' empty. Readers must handle that case, not assume a default number.
    ''' </summary>
    Friend WithEvents txtNumUnita As Global.Xceed.Wpf.Toolkit.IntegerUpDown
    Friend WithEvents optMotivazione1 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents optMotivazione2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents optMotivazione3 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents optMotivazione4 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents optMotivazione5 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents optMotivazione6 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtAltro As Global.System.Windows.Controls.TextBox
    ''' <summary>
    ''' Source is Nothing when no picture has been set.
    ''' </summary>
    Friend WithEvents imgFoto As Global.System.Windows.Controls.Image
    Friend WithEvents lblRegione As Global.System.Windows.Controls.Label
    Friend WithEvents lblComune As Global.System.Windows.Controls.Label
    Friend WithEvents txtIndirizzo As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtPiano As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtInterno As Global.System.Windows.Controls.TextBox
    ''' <summary>
    ''' Latitude and longitude arrive as free text. Any numeric use has to parse them and deal with
    ''' empty or malformed input.
    ''' </summary>
    Friend WithEvents txtLatGis As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtLongGIS As Global.System.Windows.Controls.TextBox
    Friend WithEvents lblZona As Global.System.Windows.Controls.Label
    Friend WithEvents txtCAP As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtAnno As Global.System.Windows.Controls.TextBox
    Friend WithEvents lblSURisc As Global.System.Windows.Controls.Label
    Friend WithEvents txtSuRaff As Global.System.Windows.Controls.TextBox
    Friend WithEvents lblVRisc As Global.System.Windows.Controls.Label
    Friend WithEvents txtVolumeRaff As Global.System.Windows.Controls.TextBox
    ''' <summary>
    ''' With a WatermarkTextBox, the watermark shows only while Text is empty. Text is then an empty
    ''' string, never the watermark itself.
    ''' </summary>
    Friend WithEvents txtComune As Global.Xceed.Wpf.Toolkit.WatermarkTextBox
    Friend WithEvents txtSezione As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtfoglio As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtParticella As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtda1 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtda2 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtda3 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtda4 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtda5 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtda6 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtda7 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtda8 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub1 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub2 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub3 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub4 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub5 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub6 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub7 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub8 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub9 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub10 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub11 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub12 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtPotNom6 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmbVettore6 As Global.System.Windows.Controls.ComboBox
    Friend WithEvents cmbTipoImp7 As Global.System.Windows.Controls.ComboBox
    Friend WithEvents txtAnnoInst7 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtCatasto7 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtPotNom7 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmbVettore7 As Global.System.Windows.Controls.ComboBox
    Friend WithEvents cmbTipoImp8 As Global.System.Windows.Controls.ComboBox
    Friend WithEvents txtAnnoInst8 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtCatasto8 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtPotNom8 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmbVettore8 As Global.System.Windows.Controls.ComboBox
    Friend WithEvents cmbTipoImp9 As Global.System.Windows.Controls.ComboBox
    Friend WithEvents txtAnnoInst9 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtCatasto9 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtPotNom9 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmbVettore9 As Global.System.Windows.Controls.ComboBox
    Friend WithEvents lblEpRenVent As Global.System.Windows.Controls.Label
    Friend WithEvents lblEPnRenVent As Global.System.Windows.Controls.Label
    Friend WithEvents cmbTipoImp10 As Global.System.Windows.Controls.ComboBox
    Friend WithEvents txtAnnoInst10 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtCatasto10 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtPotNom10 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmbVettore10 As Global.System.Windows.Controls.ComboBox
    Friend WithEvents lblEpRenIll As Global.System.Windows.Controls.Label
    Friend WithEvents lblEPnRenIll As Global.System.Windows.Controls.Label
    Friend WithEvents cmbTipoImp11 As Global.System.Windows.Controls.ComboBox
    Friend WithEvents txtAnnoInst11 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtCatasto11 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtPotNom11 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmbVettore11 As Global.System.Windows.Controls.ComboBox
    Friend WithEvents cmbTipoImp12 As Global.System.Windows.Controls.ComboBox
    Friend WithEvents txtAnnoInst12 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtCatasto12 As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtPotNom12 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmbVettore12 As Global.System.Windows.Controls.ComboBox
    Friend WithEvents lblEPRenT As Global.System.Windows.Controls.Label
    Friend WithEvents lblEPnRenT As Global.System.Windows.Controls.Label
    Friend WithEvents txtNomeSw As Global.System.Windows.Controls.Label
    Friend WithEvents txtProduttore As Global.System.Windows.Controls.Label
    ''' <summary>
    ''' TextBlocks are display-only, as are txtInfoP and lblDestUso, so the user cannot edit these
    ''' values in the panel.
    ''' </summary>
    Friend WithEvents txtDichiarazioneSW As Global.System.Windows.Controls.TextBlock
    Friend WithEvents txtInfo As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtNomeP As Global.System.Windows.Controls.Label
    Friend WithEvents txtIndirizzoP As Global.System.Windows.Controls.Label
    Friend WithEvents txtEmailP As Global.System.Windows.Controls.Label
    Friend WithEvents txtTelefonoP As Global.System.Windows.Controls.Label
    Friend WithEvents txtTitoloP As Global.System.Windows.Controls.Label
    Friend WithEvents txtOrdineP As Global.System.Windows.Controls.Label
    Friend WithEvents txtInfoP As Global.System.Windows.Controls.TextBlock
    ''' <summary>
    ''' SelectedDate on both this picker and txtValidita is a Nullable(Of DateTime). It is Nothing
    ''' until a date is chosen, so comparing issue and expiry dates must handle an empty side.
    ''' </summary>
    Friend WithEvents txtData As Global.System.Windows.Controls.DatePicker
    Friend WithEvents txtCodice As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtValidita As Global.System.Windows.Controls.DatePicker

    ''' <summary>
    ''' Set once the XAML content has been loaded, so that a second call to load it returns early
    ''' instead of building the visual tree again.
    ''' </summary>
    Private _contentLoaded As Boolean

End Class
