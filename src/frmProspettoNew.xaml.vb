' Shows one reference table or figure, named by a file name set from outside, inside this window.
' HTML pages go to the embedded browser with a scripting object attached, and any other file goes
' to the frame; the sizing list also names XAML figures. NomeFile must be assigned before the
' window loads, because the Loaded handler builds the file's URI from it and from
' PercorsoProspetti. dimensionaFrm sets a fixed width and height for each known file name, divided
' by the system DPI read through reflection. HyperClick ends the window as a dialog with a True
' result.
Option Compare Text
Imports System.Reflection
Imports System.Windows

Public Class frmProspettoNew

    ''' <summary>
    ''' File name relative to PercorsoProspetti. It must be set before the window loads, because
    ''' Loaded calls NomeFile.EndsWith, which throws NullReferenceException when it is Nothing. The
    ''' same string picks the viewer in Loaded and the size in dimensionaFrm.
    ''' </summary>
    Public NomeFile As String
    Public ValoreP As String

    ''' <summary>
    ''' One of the two viewers is made visible and the other collapsed, so only the viewer that
    ''' receives the file takes up the window.
    ''' </summary>
    Private Sub frmProspettoNew_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' With UriKind.Absolute the constructor throws UriFormatException when the joined folder
        ' and file name do not form an absolute path, for example when PercorsoProspetti is
        ' relative.
        Dim f As New Uri(PercorsoProspetti & "\" & NomeFile, UriKind.Absolute)

        ' The helper wraps this window. It is attached only in the HTML branch, where
        ' ObjectForScripting exposes it to the page's script.
        Dim helper As New ObjectForScriptingHelper(Me)

        ' EndsWith is an ordinary .NET call and ignores Option Compare Text, so this test is
        ' case-sensitive. "A.HTM" therefore falls to the frame branch, even though the Select Case
        ' in dimensionaFrm would still match it case-insensitively.
        If NomeFile.EndsWith(".htm") Then
            frmP.Visibility = Windows.Visibility.Collapsed
            wb.Visibility = Windows.Visibility.Visible
            wb.ObjectForScripting = helper
            ' ObjectForScripting is assigned before Navigate so the script object is already in
            ' place for the page being loaded.
            wb.Navigate(f)
        Else
            wb.Visibility = Windows.Visibility.Collapsed
            frmP.Visibility = Windows.Visibility.Visible
            ' Non-HTML files, such as the .xaml figures listed in dimensionaFrm, are shown by
            ' pointing the frame's Source at the same absolute URI.
            frmP.Source = f
        End If
    End Sub

    ''' <summary>
    ''' Loaded does not call this, so the size applies only when a caller invokes it, and it needs
    ''' NomeFile already set. Each dimension is a constant divided by the DPI. For example, 57600
    ''' gives a width of 600 units at 96 DPI, 480 at 120 DPI and 400 at 144 DPI.
    ''' </summary>
    Public Sub dimensionaFrm()

        ' DpiX and Dpi are non-public static members of SystemParameters, so they are reached
        ' through reflection. If either is absent, GetProperty returns Nothing and the GetValue
        ' call below throws NullReferenceException.
        Dim pInfoX As PropertyInfo = GetType(SystemParameters).GetProperty("DpiX", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim pInfoY As PropertyInfo = GetType(SystemParameters).GetProperty("Dpi", BindingFlags.NonPublic Or BindingFlags.Static)

        ' GetValue returns Object, which is converted implicitly to Integer. Passing Nothing for
        ' both the target and the index fits a static property that takes no index.
        Dim valPx As Integer = pInfoX.GetValue(Nothing, Nothing)
        Dim valPy As Integer = pInfoY.GetValue(Nothing, Nothing)

        ' Option Compare Text makes these Case comparisons case-insensitive. There is no Case
        ' Else, so a name not listed leaves Width and Height unchanged. The "/" operator divides
        ' in floating point: 58560 / 96 = 610 exactly, while 58560 / 144 ≈ 406.67.
        Select Case NomeFile
            Case "6946_Tabella_1.htm"
                ' At 96 DPI this entry is 600 units wide by 610 high.
                Me.Width = 57600 / valPx
                Me.Height = 58560 / valPy
            Case "10077-1_Tabella_A1.htm"
                Me.Width = 57600 / valPx
                Me.Height = 13440 / valPy
            Case "10349_Prospetto_II.htm"
                Me.Width = 52800 / valPx
                Me.Height = 19680 / valPy
            Case "10349_Prospetto_III.htm"
                Me.Width = 57600 / valPx
                Me.Height = 65280 / valPy
            Case "11300-1_Prospetto_6.htm"
                Me.Width = 68160 / valPx
                Me.Height = 17760 / valPy
            Case "11300-1_Prospetto_7.htm"
                Me.Width = 68160 / valPx
                Me.Height = 45600 / valPy
            Case "11300-1_Prospetto_9.htm"
                Me.Width = 57600 / valPx
                Me.Height = 23040 / valPy
            Case "11300-1_Prospetto_10.htm"
                Me.Width = 72000 / valPx
                Me.Height = 30720 / valPy
            Case "11300-1_Prospetto_11.htm"
                Me.Width = 85440 / valPx
                Me.Height = 53760 / valPy
            Case "11300-1_Prospetto_12e13.htm"
                Me.Width = 71040 / valPx
                Me.Height = 45120 / valPy
            Case "11300-1_Prospetto_14.htm"
                Me.Width = 61440 / valPx
                Me.Height = 44160 / valPy
            Case "11300-1_Prospetto_15.htm"
                Me.Width = 61440 / valPx
                Me.Height = 46080 / valPy
            Case "11300-1_Prospetto_16.htm"
                Me.Width = 58560 / valPx
                Me.Height = 25920 / valPy
            Case "11300-1_Prospetto_17.htm"
                Me.Width = 69120 / valPx
                Me.Height = 43200 / valPy
            Case "11300-1_Prospetto_22.htm"
                Me.Width = 70080 / valPx
                Me.Height = 66240 / valPy
            Case "11300-1_Prospetto_A2.htm"
                Me.Width = 57600 / valPx
                Me.Height = 17280 / valPy
            Case "11300-1_Prospetto_B4.htm"
                Me.Width = 86400 / valPx
                Me.Height = 33600 / valPy
            Case "11300-1_Prospetto_B5.htm"
                Me.Width = 58560 / valPx
                Me.Height = 21600 / valPy
            Case "11300-1_Prospetto_B6.htm"
                Me.Width = 58560 / valPx
                Me.Height = 34560 / valPy
            Case "11300-1_Prospetto_E2.htm"
                Me.Width = 72000 / valPx
                Me.Height = 65280 / valPy
            Case "11300-1_Prospetto_E3.htm"
                Me.Width = 62400 / valPx
                Me.Height = 60480 / valPy
            Case "11300-1_Prospetto_FattoreAssorbimento.htm"
                Me.Width = 57600 / valPx
                Me.Height = 15360 / valPy
            Case "11300-1_Prospetto_Fr.htm"
                Me.Width = 57600 / valPx
                Me.Height = 21600 / valPy
            Case "11300-1_ProspettoC3.htm"
                Me.Width = 59520 / valPx
                Me.Height = 21600 / valPy
            Case "11300-2_Conduttivita_Terreno.htm"
                Me.Width = 57600 / valPx
                Me.Height = 15360 / valPy
            Case "11300-2_Prospetto_17.htm"
                Me.Width = 65280 / valPx
                Me.Height = 59520 / valPy
            Case "11300-2_Prospetto_18.htm"
                Me.Width = 68160 / valPx
                Me.Height = 65280 / valPy
            Case "11300-2_Prospetto_20.htm"
                Me.Width = 76800 / valPx
                Me.Height = 65280 / valPy
            Case "11300-2_Prospetto_21.htm"
                Me.Width = 81600 / valPx
                Me.Height = 65280 / valPy
            ' This entry uses the same numbers as Prospetto_21, giving 850 by 680 units at 96 DPI.
            Case "11300-2_Prospetto_21a.htm"
                Me.Width = 81600 / valPx
                Me.Height = 65280 / valPy
            Case "11300-2_Prospetto_22.htm"
                Me.Width = 81600 / valPx
                Me.Height = 54720 / valPy
            Case "11300-2_Prospetto_23.htm"
                Me.Width = 82560 / valPx
                Me.Height = 65280 / valPy
            Case "11300-2_Prospetto_24.htm"
                Me.Width = 62400 / valPx
                Me.Height = 34080 / valPy
            Case "11300-2_Prospetto_26.htm"
                Me.Width = 57600 / valPx
                Me.Height = 13440 / valPy
            Case "11300-2_Prospetto_31.htm"
                Me.Width = 72000 / valPx
                Me.Height = 52800 / valPy
            Case "11300-2_Prospetto_34.htm"
                Me.Width = 59520 / valPx
                Me.Height = 23040 / valPy
            Case "11300-2_Prospetto_35.htm"
                Me.Width = 67200 / valPx
                Me.Height = 39360 / valPy
            Case "11300-2_Prospetto_36.htm"
                Me.Width = 62400 / valPx
                Me.Height = 50880 / valPy
            Case "11300-2_Prospetto_A3.htm"
                Me.Width = 57600 / valPx
                Me.Height = 20160 / valPy
            Case "11300-2_ProspettoC1.htm"
                Me.Width = 83520 / valPx
                Me.Height = 20160 / valPy
            Case "11300-2_ProspettoC2.htm"
                Me.Width = 83520 / valPx
                Me.Height = 21120 / valPy
            Case "11300-2_ProspettoC3.htm"
                Me.Width = 83520 / valPx
                Me.Height = 18240 / valPy
            Case "11300-2_ProspettoC4.htm"
                Me.Width = 75840 / valPx
                Me.Height = 14400 / valPy
            Case "11300-3_Prospetto_6.htm"
                Me.Width = 81600 / valPx
                Me.Height = 22080 / valPy
            Case "11300-3_Prospetto_7.htm"
                Me.Width = 81600 / valPx
                Me.Height = 25920 / valPy
            Case "11300-3_Prospetto_8.htm"
                Me.Width = 62400 / valPx
                Me.Height = 39360 / valPy
            Case "11300-3_Prospetto_A9.htm"
                Me.Width = 63840 / valPx
                Me.Height = 22560 / valPy
            Case "11300-3_ProspettoA16.htm"
                Me.Width = 63840 / valPx
                Me.Height = 22560 / valPy
            Case "11300-3_Temperatura_Mandata.htm"
                Me.Width = 52800 / valPx
                Me.Height = 13440 / valPy
            Case "11300-4_Prospetti21_22_23.htm"
                Me.Width = 71040 / valPx
                Me.Height = 59520 / valPy
            Case "11300-4_Prospetto_33.htm"
                Me.Width = 52800 / valPx
                Me.Height = 13440 / valPy
            Case "11300-6_Prospetto_6.htm"
                Me.Width = 92160 / valPx
                Me.Height = 61440 / valPy
            Case "11300-6_Prospetto_7.htm"
                Me.Width = 54720 / valPx
                Me.Height = 17280 / valPy
            Case "11300-6_Prospetto_8.htm"
                Me.Width = 65280 / valPx
                Me.Height = 50880 / valPy
            Case "11300-6_Prospetto_9.htm"
                Me.Width = 62400 / valPx
                Me.Height = 34560 / valPy
            Case "11300-6_Prospetto_10.htm"
                Me.Width = 53760 / valPx
                Me.Height = 32640 / valPy
            Case "11300-6_Prospetto_Inverter.htm"
                Me.Width = 54720 / valPx
                Me.Height = 18240 / valPy
            Case "12831_Prospetto_NA2.htm"
                Me.Width = 68160 / valPx
                Me.Height = 36480 / valPy
            Case "12831_Prospetto_NA7.htm"
                Me.Width = 68160 / valPx
                Me.Height = 15360 / valPy
            Case "12831_Prospetto_NA11a.htm"
                ' This is the widest entry in the list: 101760 / 96 = 1060 units at 96 DPI.
                Me.Width = 101760 / valPx
                Me.Height = 28800 / valPy
            Case "12831_Prospetto_NA11b.htm"
                Me.Width = 89280 / valPx
                Me.Height = 29760 / valPy
            Case "13370_Tabella1.htm"
                Me.Width = 61920 / valPx
                Me.Height = 16320 / valPy
            Case "13370_Tabella2.htm"
                Me.Width = 52800 / valPx
                Me.Height = 15360 / valPy
            Case "13788_ProspettoNA_1_5.htm"
                Me.Width = 67200 / valPx
                Me.Height = 27840 / valPy
            Case "13789_Tabella2.htm"
                Me.Width = 65280 / valPx
                Me.Height = 21120 / valPy
            Case "14683_Figura_1.htm"
                Me.Width = 91200 / valPx
                Me.Height = 54720 / valPy
            Case "DM28_SPFmin.htm"
                Me.Width = 57600 / valPx
                Me.Height = 13440 / valPy
            Case "Esponente_Curva_Caratteristica.htm"
                Me.Width = 57600 / valPx
                Me.Height = 17280 / valPy
            Case "Fattori_Conversione_EP.htm"
                Me.Width = 57600 / valPx
                Me.Height = 25920 / valPy
            Case "Fattori_Conversione_EP_ER.htm"
                Me.Width = 57600 / valPx
                Me.Height = 24960 / valPy
            Case "Fattori_Conversione_EP_ERren.htm"
                Me.Width = 57600 / valPx
                Me.Height = 21120 / valPy
            Case "Fattori_Conversione_EPren.htm"
                Me.Width = 57600 / valPx
                Me.Height = 20160 / valPy
            Case "Fattori_Emissione_Gu.htm"
                Me.Width = 57600 / valPx
                Me.Height = 20160 / valPy
            Case "Fattori_Emissione_Gu_Piemonte.htm"
                Me.Width = 57600 / valPx
                Me.Height = 15360 / valPy
            Case "FPEL_CTI092012.htm"
                Me.Width = 57600 / valPx
                Me.Height = 17280 / valPy
            Case "PAss.htm"
                Me.Width = 57600 / valPx
                Me.Height = 15360 / valPy
            Case "Pizzetti_PesoPareti.htm"
                Me.Width = 57600 / valPx
                Me.Height = 18240 / valPy
            Case "Pizzetti_Tab3_16.htm"
                Me.Width = 86400 / valPx
                Me.Height = 40320 / valPy
            Case "Prospetto_Categorie_Uso.htm"
                Me.Width = 57600 / valPx
                Me.Height = 39360 / valPy
            Case "Salto_termico_mandata_ritorno.htm"
                Me.Width = 57600 / valPx
                Me.Height = 13440 / valPy
            ' The .xaml entries reach the frame branch in Loaded rather than the browser, but they
            ' use the same DPI scaling. For example, 32640 / 96 = 340 wide and 36480 / 96 = 380
            ' high.
            Case "11300-2_Figura_A2.xaml"
                Me.Width = 32640 / valPx
                Me.Height = 36480 / valPy
            Case "11300-2_Figura_A3.xaml"
                Me.Width = 39360 / valPx
                Me.Height = 48000 / valPy
            Case "11300-2_Figura_A4.xaml"
                Me.Width = 42240 / valPx
                Me.Height = 51840 / valPy
            Case "11300-2_Figura_A5.xaml"
                Me.Width = 57600 / valPx
                Me.Height = 56640 / valPy
        End Select

    End Sub

    ''' <summary>
    ''' Public, so code holding a reference to this window can end it. Setting DialogResult on a
    ''' window opened with ShowDialog closes it and makes ShowDialog return True. If the window was
    ''' opened with Show instead, WPF throws InvalidOperationException.
    ''' </summary>
    Public Sub HyperClick()
        Me.DialogResult = True
    End Sub

End Class
