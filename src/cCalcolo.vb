' Runs one calculation pass and publishes its results. Vai clears the message panel, then Init
' fills the shared month and orientation label arrays and writes the project XML to a temporary MC
' folder before the modal frmCalc dialog runs. When the dialog reports completion, the shared
' trees xmlres and xmlresER are stamped and copied into the public result documents. Afterwards
' the shared results and calculation data objects are replaced with empty ones, and both result
' documents are saved beside the project file.
Imports IXDEZA.mVariabili
Imports System.IO
Imports System.Windows
Imports System.Windows.Input

Public Class cCalcolo

    Public xmlrisultatiP As New Chilkat.Xml
    Public xmlrisultatiER As New Chilkat.Xml
    Public xmlInErif As New Chilkat.Xml
    Public xmlInErifStd As New Chilkat.Xml
    Public MsgPrj As New ucMessaggi
    Public Event ScriviMsg()
    Public errCalc As Boolean

    Private Sub UnoPerVolta()
        RaiseEvent ScriviMsg()
    End Sub

    Public Sub Vai()
        Dim res As Boolean
        ' The decimal separator comes from the current culture at each run.
        common.separatoreDecimale = Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator
        ucMsg.CancellaMessaggi()
        Init()
        Try


            Dim caggFrm As New frmCalc

            caggFrm.ShowDialog()

            res = caggFrm.CalcoloFinito
        Catch ex As Exception
            System.Windows.MessageBox.Show("Errore nella procedura di calcolo: " & ex.Message & " Contattare l'assistenza", "Errore calcolo IXDEZAnet", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
        Mouse.OverrideCursor = Cursors.Wait
        ' errCalc stays True unless the dialog reported completion; an exception from the dialog
        ' leaves res False.
        errCalc = True
        If res Then
            xmlres.NewChild("Data_Elaborazione", Now)
            xmlres.NewChild("Versione", Versione_Soft_IXDEZA)
            cNuovoMessaggio(EnumTipoMsg.attenzione, "Controllo/Calcolo ok!")
            xmlrisultatiP.AddChildTree(xmlres)
            xmlrisultatiER.AddChildTree(xmlresER)
            xmlrisultatiP.Tag = "Risultati"
            xmlrisultatiER.Tag = "Risultati"
            errCalc = False
        End If

        xmlresER = Nothing
        xmlres = Nothing
        mHeatingP = Nothing
        mHeatingP412 = Nothing
        mHeating = Nothing
        mCooling = Nothing

        ' Fresh objects make the next run start from empty calculation data.
        mHeatingP = New mDatiCalcolo
        mHeatingP412 = New mDatiCalcolo
        mHeating = New mDatiCalcolo
        mCooling = New mDatiCalcolo

        ' These files are saved whether or not the run succeeded.
        xmlrisultatiP.SaveXml(mCalcolo.extractPath & "RisultatiP.xml")
        xmlrisultatiER.SaveXml(mCalcolo.extractPath & "RisultatiER.xml")
        xmlPERif = Nothing
        xmlPERif2019 = Nothing
        Mouse.OverrideCursor = Nothing
    End Sub

    Private Sub Init()
        Dim i As Integer
        For i = 1 To 12
            ' Choose is 1-based, so i - 1 fills indexes 0 to 11.
            gMonthDesc(i - 1) = Choose(i, "gen", "feb", "mar", "apr", "mag", "giu", "lug", "ago", "set", "ott", "nov", "dic")
        Next
        For i = 1 To 10
            garrayEsposizioneElemento(i - 1) = Choose(i, "Orizzontale (copertura)", "Orizzontale (pavimento)", "Nord", "Nord/Est", "Est", "Sud/Est", "Sud", "Sud/Ovest", "Ovest", "Nord/Ovest")
        Next
        common.generateXML()
        extractPath = Path.GetTempPath & "MC\"
        Directory.CreateDirectory(extractPath)
        xmlProgetto.SaveXml(extractPath & "\Progetto.xml")
    End Sub

    Public Sub LoadDocument(ByRef xmlp As Chilkat.Xml)
    End Sub

End Class
