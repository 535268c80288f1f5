' Stand-in for the report program ixdezaprint.exe, which is not among these sources. IXDEZA.exe
' (mIPC.apriProcessoStampe) starts it without arguments from its own folder, then writes
' parametri.xml and the project to print (Progetto1.xml) into
' %ProgramData%\Aldenex\IXDEZAnet\ixdeza-<id of this process>\ and opens its mailslot. This program
' answers "ready" and waits for "K" (MainWindow.timerStampe_Tick), shows what it was handed, and on
' the user's word sends "save" (Stampe.xml, read by mIPC.salvataggioStampe) and "close" (also on
' the main program's "CLOS"). Drawing the report is not rebuilt.
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml

Module Programma

    Friend slotMain As String
    Friend cartella As String

    <STAThread>
    Sub Main()
        Dim pid = Process.GetCurrentProcess().Id
        ' The main program names the folder and both slots after this process id (its dataPath & "ixdeza-" & id).
        cartella = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Aldenex\IXDEZAnet\ixdeza-" & pid
        slotMain = "\\.\mailslot\ixdeza-" & pid
        If Not Mailslot.Ascolta("\\.\mailslot\printMC-" & pid) Then Return
        ' The main program opens its slot only after writing both files, and answers "ready" with "K".
        If Attendi(Function() Mailslot.Invia(slotMain, "ready")) AndAlso Attendi(Function() Mailslot.Leggi() = "K") Then
            Application.EnableVisualStyles()
            Application.Run(New Finestra())
        End If
        Mailslot.Chiudi()
    End Sub

    Private Function Attendi(fatto As Func(Of Boolean)) As Boolean
        Dim fine = DateTime.Now.AddMinutes(2)
        Do Until fatto()
            If DateTime.Now > fine Then Return False
            Threading.Thread.Sleep(200)
        Loop
        Return True
    End Function

End Module

''' <summary>The report window: what the main program handed over, "Salva stampe" and "Chiudi".</summary>
Friend Class Finestra
    Inherits Form

    Private ReadOnly stampe As XmlNode
    Private WithEvents butSalva As New Button With {.Text = "Salva stampe", .Dock = DockStyle.Bottom}
    Private WithEvents butChiudi As New Button With {.Text = "Chiudi", .Dock = DockStyle.Bottom}
    Private WithEvents timerIPC As New Timer With {.Interval = 200}

    Sub New()
        Dim par As New XmlDocument
        par.Load(Path.Combine(cartella, "parametri.xml"))
        Dim valore = Function(tag As String) If(par.DocumentElement.SelectSingleNode(tag)?.InnerText, "")
        Dim testo = "Stampa: " & valore("tipo_stampa") & vbCrLf &
            "Versione: " & valore("versione_programma") & " (" & valore("license") & ")" & vbCrLf &
            "Progetto: " & valore("nome_progetto_utente") & vbCrLf
        Dim fileProgetto = Path.Combine(cartella, valore("nome_progetto_temporaneo"))
        If File.Exists(fileProgetto) Then
            Dim prj As New XmlDocument
            prj.Load(fileProgetto)
            ' The custom layouts travel in the project (child Stampe_Personalizzate of its root).
            stampe = prj.DocumentElement.SelectSingleNode("Stampe_Personalizzate")
            testo &= valore("nome_progetto_temporaneo") & ": <" & prj.DocumentElement.Name & ">, " & prj.DocumentElement.ChildNodes.Count & " nodi"
        Else
            testo &= valore("nome_progetto_temporaneo") & " mancante"
        End If
        Text = "ixdezaprint - " & valore("tipo_stampa")
        Width = 480
        Height = 240
        Controls.Add(New Label With {.Text = testo, .Dock = DockStyle.Fill})
        Controls.Add(butSalva)
        Controls.Add(butChiudi)
        butSalva.Enabled = stampe IsNot Nothing
        timerIPC.Start()
    End Sub

    ''' <summary>Hands the layouts back: mIPC.salvataggioStampe adds the first child of Stampe.xml's root to the project.</summary>
    Private Sub butSalva_Click(sender As Object, e As EventArgs) Handles butSalva.Click
        Dim doc As New XmlDocument
        doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
        doc.AppendChild(doc.CreateElement("Stampe")).AppendChild(doc.ImportNode(stampe, True))
        doc.Save(Path.Combine(cartella, "Stampe.xml"))
        Mailslot.Invia(slotMain, "save")
    End Sub

    Private Sub butChiudi_Click(sender As Object, e As EventArgs) Handles butChiudi.Click
        Close()
    End Sub

    ''' <summary>The main program asks to close with "CLOS"; nothing is pending here, so it closes.</summary>
    Private Sub timerIPC_Tick(sender As Object, e As EventArgs) Handles timerIPC.Tick
        If Mailslot.Leggi() = "CLOS" Then Close()
    End Sub

    ''' <summary>"close" lets the main program end the job (stampeChiuse deletes the folder).</summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        timerIPC.Stop()
        Mailslot.Invia(slotMain, "close")
        MyBase.OnFormClosed(e)
    End Sub

End Class
