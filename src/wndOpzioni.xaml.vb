' Runs the options dialog: five menu buttons set the shared tipoOption value, and
' gestPannelliOpzioni then shows the matching panel and highlights its button. On Loaded,
' caricaOpzioni fills the panels from xmlOpzioni, xmlLicense and the shared path and proxy fields.
' Pressing OK saves only the section whose panel is currently selected, writing Opzioni.xml,
' license.xml or the in-memory proxy fields. The bCaricaOpzioni flag is raised while fields are
' being filled so the license handlers do not re-run controllaLicenza. Option Compare Text makes
' every string = comparison here case-insensitive, so stored values such as true and True compare
' equal.
Option Compare Text

Imports System.Windows
Imports System.Windows.Input

Imports System.IO

''' <summary>
''' Code-behind for the options window; apart from the loading flag it keeps no data of its own and
''' reads and writes shared state such as tipoOption, projectsPath, datiUtentiPath, xmlOpzioni,
''' xmlLicense and the proxy fields.
''' </summary>
Public Class wndOpzioni

	' 1er ----------->   PROPRIETA' LOCALI DELLA WINDOW
	'  |             -------------------------------------------------
	' \ /

	' Controllo ripetizioni su caricaOpzioni
	Private bCaricaOpzioni As Boolean


	' 2er ----------->   EVENTI LOCALI DELLA FINESTRA
	'  |             -------------------------------------------------
	' \ /

	Private Sub wndOpzioni_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
		' Escape gives the same False result as btnClose; setting DialogResult is what closes a
		' window opened with ShowDialog.
		If e.Key = Key.Escape Then
			Me.DialogResult = False
		End If
	End Sub


	''' <summary>
	''' caricaOpzioni clears the flag itself on exit, so the flag is already False while
	''' gestPannelliOpzioni runs; the final assignment leaves it False so that later user edits
	''' re-validate the license.
	''' </summary>
	Private Sub wndOpzioni_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
		bCaricaOpzioni = True

		' Ottiene le opzioni attualmente impostate e le mostra
		caricaOpzioni()

		' Carica i pannelli il contenuto delle opzioni
		gestPannelliOpzioni()

		bCaricaOpzioni = False
	End Sub


	''' <summary>
	''' Saves only the section chosen by tipoOption, and the window stays open because DialogResult
	''' is not set here; Case 2 (resources) has nothing to save.
	''' </summary>
	Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
		Select Case tipoOption
			Case 1
				' ----------> SALVATAGGIO E ARCHIVI'
				Dim xmlPointer As Chilkat.Xml
				' Written as text; it stays "False" unless the toggle is checked.
				Dim sAuto As String = "False"

				' Percorsi
				projectsPath = optSalvaBoxProget.Text
				' The new datiUtentiPath is also where Opzioni.xml is saved a few lines below, so
				' the file goes into the newly chosen folder.
				datiUtentiPath = optSalvaBoxDati.Text

				' Aggiornamento Xml
				xmlPointer = XMLPointerToPath(xmlOpzioni, "Archivi")
				' Creates the Archivi node with all four children set to "False" when it is
				' missing, so that UpdateChildContent below always has a node to change.
				If xmlPointer Is Nothing Then
					xmlPointer = xmlOpzioni.NewChild("Archivi", "")

					xmlPointer.NewChild("Auto_Update", "False")
					xmlPointer.NewChild("Archivi_Materiali", "False")
					xmlPointer.NewChild("Archivi_Componenti", "False")
					xmlPointer.NewChild("Archivi_Vettori", "False")
				End If

				' IsChecked is a nullable Boolean; an indeterminate (Nothing) state counts as not
				' checked here.
				If optSalvaTglAuto.IsChecked Then sAuto = "True"
				xmlPointer.UpdateChildContent("Auto_Update", sAuto)

				xmlOpzioni.SaveXml(datiUtentiPath & "Opzioni.xml")
				xmlPointer = Nothing

			Case 3
				' ----------> INFORMAZIONI LICENZA
				Dim licenseAct As licenseType
				Dim sTipo As String

				' Re-validates from the current text boxes; as a side effect, controllaLicenza
				' also refreshes the license icon.
				licenseAct = controllaLicenza()

				' For a NOT_VALID result nothing is written, and regularPROVersion and strLicense
				' keep their previous values.
				If licenseAct <> licenseType.NOT_VALID Then
					' Stores the enum name as Base64 of its UTF-8 bytes, for example CE becomes
					' Q0U=; imgTipoLicenza decodes it back to choose the icon.
					sTipo = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(licenseAct.ToString))

					' If no Software element with id IXDEZA exists, a new one is appended with all
					' six children; otherwise the existing children are updated in place.
					If xmlLicense.SearchForAttribute(xmlLicense, "Software", "id", "IXDEZA") Is Nothing Then
						Dim xmlPointerBase As Chilkat.Xml

						xmlPointerBase = xmlLicense.NewChild("Software", "")
						xmlPointerBase.AddAttribute("id", "IXDEZA")

						xmlPointerBase.NewChild("UserName", optLicenzaBoxMail.Text)
						xmlPointerBase.NewChild("Activation_Key", optLicenzaBoxChiave.Text)
						xmlPointerBase.NewChild("Name", optLicenzaBoxNome.Text)
						' The combo index is stored as its decimal text, and caricaOpzioni reads
						' it back with LoadNum to reselect the origin on the next open.
						xmlPointerBase.NewChild("Origine", optLicenzaCboTipo.SelectedIndex)
						xmlPointerBase.NewChild("Tipo", sTipo)
						' The stamp uses the yyyyMMdd format, which is eight digits with no
						' separators.
						xmlPointerBase.NewChild("update", DateTime.Now.ToString("yyyyMMdd"))
					Else
						Dim xmlPointerBase As Chilkat.Xml

						' In this branch the element is taken by tag with FindChild, which returns
						' the first Software child of the root.
						xmlPointerBase = xmlLicense.FindChild("Software")
						xmlPointerBase.UpdateChildContent("Name", optLicenzaBoxNome.Text)
						xmlPointerBase.UpdateChildContent("UserName", optLicenzaBoxMail.Text)
						xmlPointerBase.UpdateChildContent("Activation_Key", optLicenzaBoxChiave.Text)
						xmlPointerBase.UpdateChildContent("Origine", optLicenzaCboTipo.SelectedIndex)
						xmlPointerBase.UpdateChildContent("Tipo", sTipo)
						xmlPointerBase.UpdateChildContent("update", DateTime.Now.ToString("yyyyMMdd"))
					End If

					' The license file lives under dataPath, not under the user-data folder used
					' for Opzioni.xml.
					xmlLicense.SaveXml(dataPath & "license.xml")

					' These shared fields are updated only for PRO and CE; strLicense keeps a
					' leading space in both cases.
					If licenseAct = licenseType.PRO Then
						regularPROVersion = True
						strLicense = " PRO"
					ElseIf licenseAct = licenseType.CE Then
						regularPROVersion = False
						strLicense = " CE/PE"
					End If
				End If
			Case 4
				' ----------> CALCOLI
				Dim xmlPointer As Chilkat.Xml
				Dim sEsegui As String = "True"

				' Aggiornamento Xml
				xmlPointer = XMLPointerToPath(xmlOpzioni, "Calcolo")
				' The whole Calcolo node is removed and rebuilt, so afterwards it holds only
				' Esegui_Allineamento and any other children are dropped.
				If xmlPointer IsNot Nothing Then xmlPointer.RemoveFromTree()

				' The meaning is inverted: a checked box stores "False", and caricaOpzioni maps
				' "False" back to a checked box.
				If optCalcoloCheckAuto.IsChecked Then sEsegui = "False"

				xmlPointer = xmlOpzioni.NewChild("Calcolo", "")
				xmlPointer.NewChild("Esegui_Allineamento", sEsegui)

				xmlOpzioni.SaveXml(datiUtentiPath & "Opzioni.xml")
				xmlPointer = Nothing

			Case 5
				' ----------> CONNESSIONE
				' Proxy
				If optConChkProxy.IsChecked Then
					' useProxy is an integer flag, 1 for on and 0 for off, and caricaOpzioni tests
					' it against 1.
					useProxy = 1
				Else
					useProxy = 0
				End If

				' These fields are only assigned in memory; this branch makes no call that saves
				' them.
				proxyHost = optConBoxIndirizzo.Text
				proxyPort = optConBoxPorta.Text
				proxyUser = optConBoxUser.Text
				proxyPwd = optConBoxPwd.Text
				proxyDomain = optConBoxDominio.Text

			' The resources panel has no settings to store.
			Case 2
		End Select
	End Sub


	Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
		Me.DialogResult = False
	End Sub


	' 3er ----------->   VOCI MENU
	'  |             -------------------------------------------------
	' \ /

	Private Sub butSalvataggio_Click(sender As Object, e As RoutedEventArgs) Handles butSalvataggio.Click
		' Imposta la selezione
		tipoOption = 1

		' Aggiorna la selezione
		gestPannelliOpzioni()
	End Sub


	''' <summary>
	''' Every menu button follows the same two steps; because tipoOption also decides what btnOk
	''' saves, switching panels changes which section OK writes.
	''' </summary>
	Private Sub butRisorse_Click(sender As Object, e As RoutedEventArgs) Handles butRisorse.Click
		' Imposta la selezione
		tipoOption = 2

		' Aggiorna la selezione
		gestPannelliOpzioni()
	End Sub


	Private Sub butLicenza_Click(sender As Object, e As RoutedEventArgs) Handles butLicenza.Click
		' Imposta la selezione
		tipoOption = 3

		' Aggiorna la selezione
		gestPannelliOpzioni()
	End Sub


	Private Sub butCalcolo_Click(sender As Object, e As RoutedEventArgs) Handles butCalcolo.Click
		' Imposta la selezione
		tipoOption = 4

		' Aggiorna la selezione
		gestPannelliOpzioni()
	End Sub


	Private Sub butConnessione_Click(sender As Object, e As RoutedEventArgs) Handles butConnessione.Click
		' Imposta la selezione
		tipoOption = 5

		' Aggiorna la selezione
		gestPannelliOpzioni()
	End Sub


	' 4er ----------->   EVENTI CONTENUO
	'  |             -------------------------------------------------
	' \ /

	' ----------> VOCE MENU SALVATAGGIO E ARCHIVI
	' Sfoglia salvataggio progetti
	Private Sub optSalvaButProget_Click(sender As Object, e As RoutedEventArgs) Handles optSalvaButProget.Click
		' Starts the folder browser at the current path and appends a backslash to the result,
		' because file names are later concatenated straight onto it.
		Dim FDbrowser As New Forms.FolderBrowserDialog
		FDbrowser.SelectedPath = projectsPath
		If FDbrowser.ShowDialog() = Forms.DialogResult.OK Then optSalvaBoxProget.Text = FDbrowser.SelectedPath & "\"
	End Sub


	' Sfoglia salvataggio dati utente
	Private Sub optSalvaButDati_Click(sender As Object, e As RoutedEventArgs) Handles optSalvaButDati.Click
		' Same as the projects browser, but for the user-data folder that holds Opzioni.xml and
		' the archive files.
		Dim FDbrowser As New Forms.FolderBrowserDialog
		FDbrowser.SelectedPath = datiUtentiPath
		If FDbrowser.ShowDialog() = Forms.DialogResult.OK Then optSalvaBoxDati.Text = FDbrowser.SelectedPath & "\"
	End Sub


	' Pubblica archivio
	Private Sub optSalvaButUpld_Click(sender As Object, e As RoutedEventArgs) Handles optSalvaButUpld.Click
		' Uploads the checked user archives; typUpdate becomes "1" when the update box is checked
		' and is sent as the typ query value.
		Dim pathArhivio As String = ""
		Dim typUpdate As String = "0"
		Dim bMt, bCp, bVt As Boolean
		Dim xmlPointer As Chilkat.Xml

		If optSalvaChkUpdt.IsChecked Then typUpdate = "1"

		' Controllo presenza dei file
		bMt = False
		bCp = False
		bVt = False

		' - Materiali
		If optSalvaChkMat.IsChecked Then
			pathArhivio = datiUtentiPath & "MaterialiUtente.xml"
			If File.Exists(pathArhivio) Then bMt = True
		End If

		' - Componenti
		If optSalvaChkCmp.IsChecked Then
			pathArhivio = datiUtentiPath & "Strutture.xml"
			If File.Exists(pathArhivio) Then bCp = True
		End If

		' - Vettori
		If optSalvaChkVet.IsChecked Then
			pathArhivio = datiUtentiPath & "Vettori_Energetici.xml"
			If File.Exists(pathArhivio) Then bVt = True
		End If

		' At least one file must qualify, or only the "not possible" message is shown.
		If bMt Or bCp Or bVt Then
			Dim upDatelOk As Boolean = True

			' If Archivi is missing the pointer is Nothing, so success flags are not recorded,
			' although Opzioni.xml is still saved.
			xmlPointer = XMLPointerToPath(xmlOpzioni, "Archivi")

			' - Materiali
			Me.Cursor = Cursors.Wait
			If bMt Then
				pathArhivio = datiUtentiPath & "MaterialiUtente.xml"

				' For example, with materials checked and the update box checked, the target is
				' urlArchivi() followed by Materiali/Importa.aspx?typ=1.
				If uploadFileXml(urlArchivi() & "Materiali/Importa.aspx?typ=" & typUpdate, pathArhivio) Then
					' The flag is recorded and the file saved right after each successful upload,
					' so a later failure does not undo earlier ones.
					If xmlPointer IsNot Nothing Then xmlPointer.UpdateChildContent("Archivi_Materiali", "True")
					xmlOpzioni.SaveXml(datiUtentiPath & "Opzioni.xml")
				Else
					upDatelOk = False
				End If
			End If

			' - Componenti
			If bCp Then
				pathArhivio = datiUtentiPath & "Strutture.xml"

				If uploadFileXml(urlArchivi() & "Componenti/Importa.aspx?typ=" & typUpdate, pathArhivio) Then
					' After a successful upload the components box is disabled for the rest of
					' this window's life; the vectors box below behaves the same way.
					optSalvaChkCmp.IsEnabled = False
					If xmlPointer IsNot Nothing Then xmlPointer.UpdateChildContent("Archivi_Componenti", "True")
					xmlOpzioni.SaveXml(datiUtentiPath & "Opzioni.xml")
				Else
					upDatelOk = False
				End If
			End If

			' - Vettori
			If bVt Then
				pathArhivio = datiUtentiPath & "Vettori_Energetici.xml"

				If uploadFileXml(urlArchivi() & "Vettori/Importa.aspx?typ=" & typUpdate, pathArhivio) Then
					optSalvaChkVet.IsEnabled = False
					If xmlPointer IsNot Nothing Then xmlPointer.UpdateChildContent("Archivi_Vettori", "True")
					xmlOpzioni.SaveXml(datiUtentiPath & "Opzioni.xml")
				Else
					upDatelOk = False
				End If
			End If
			Me.Cursor = Cursors.Arrow

			' upDatelOk is False if any attempted upload failed; the three archives are refreshed
			' with argument 2 only when all attempted uploads succeeded.
			If upDatelOk Then
				MsgBox("Esportazione completata.", vbOKOnly + vbInformation, "IXDEZA")
				AggiornaArchivioMateriali(2)
				AggiornaArchivioComponenti(2)
				AggiornaArchivioVettori(2)
			Else
				MsgBox("Esportazione non riuscita, riprovare più tardi.", vbOKOnly + vbCritical, "IXDEZA")
			End If
		Else
			MsgBox("Esportazione non possibile.", vbOKOnly + vbInformation, "IXDEZA")
		End If

		' All four boxes are cleared whatever the outcome, including the "not possible" case.
		optSalvaChkMat.IsChecked = False
		optSalvaChkCmp.IsChecked = False
		optSalvaChkVet.IsChecked = False
		optSalvaChkUpdt.IsChecked = False

		xmlPointer = Nothing
	End Sub


	' ----------> VOCE MENU RISORSE
	Private Sub optRisorseButUpdate_Click(sender As Object, e As RoutedEventArgs) Handles optRisorseButUpdate.Click
		' Only a return value of 1 reports a new version; any other value shows the no-update
		' message.
		If checkUpdate() = 1 Then
			MessageBox.Show("Una nuova versione del software è disponibile al download.", "IXDEZA", MessageBoxButton.OK, MessageBoxImage.Information)
		Else
			MessageBox.Show("Nessun aggiornamento disponibile.", "IXDEZA", MessageBoxButton.OK, MessageBoxImage.Information)
		End If
	End Sub
	Private Sub optRisorseButContact_Click(sender As Object, e As RoutedEventArgs) Handles optRisorseButContact.Click
		' The mailto URI is handed to the system shell, which opens whatever mail client is
		' registered for it.
		Dim pr As New Process()

		pr.StartInfo.FileName = "mailto:supporto@software.example"
		pr.Start()
	End Sub


	' ----------> VOCE MENU LICENZA
	Private Sub optLicenzaCboTipo_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles optLicenzaCboTipo.SelectionChanged
		' These three handlers re-validate on every selection change or keystroke, but only after
		' loading has cleared bCaricaOpzioni.
		If Not bCaricaOpzioni Then controllaLicenza()
	End Sub

	Private Sub optLicenzaBoxMail_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles optLicenzaBoxMail.TextChanged
		If Not bCaricaOpzioni Then controllaLicenza()
	End Sub
	Private Sub optLicenzaBoxChiave_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles optLicenzaBoxChiave.TextChanged
		If Not bCaricaOpzioni Then controllaLicenza()
	End Sub


	' ----------> VOCE MENU CONNESSIONE
	Private Sub optConChkProxy_Checked(sender As Object, e As RoutedEventArgs) Handles optConChkProxy.Checked
		' The proxy fields are editable only while the proxy box is checked; the Unchecked handler
		' reverses this.
		optConBoxIndirizzo.IsReadOnly = False
		optConBoxPorta.IsReadOnly = False
		optConBoxUser.IsReadOnly = False
		optConBoxPwd.IsReadOnly = False
		optConBoxDominio.IsReadOnly = False
	End Sub
	Private Sub optConChkProxy_Unchecked(sender As Object, e As RoutedEventArgs) Handles optConChkProxy.Unchecked
		optConBoxIndirizzo.IsReadOnly = True
		optConBoxPorta.IsReadOnly = True
		optConBoxUser.IsReadOnly = True
		optConBoxPwd.IsReadOnly = True
		optConBoxDominio.IsReadOnly = True
	End Sub


	' 6er ----------->   METODI PER LA FINESTRA
	'  |             -------------------------------------------------
	' \ /

	Private Sub gestPannelliOpzioni()
		' Exactly one button gets the active style and one panel is made visible; any tipoOption
		' value outside 1 to 5 leaves the styles and panels as they are.
		Select Case tipoOption
			Case 1
				' ----------> SALVATAGGIO E ARCHIVI'
				butSalvataggio.Style = FindResource("buttonOptActive")
				butRisorse.Style = FindResource("buttonOptDis")
				butLicenza.Style = FindResource("buttonOptDis")
				butCalcolo.Style = FindResource("buttonOptDis")
				butConnessione.Style = FindResource("buttonOptDis")

				panelSalva.Visibility = System.Windows.Visibility.Visible
				panelRisorse.Visibility = Visibility.Collapsed
				panelLicenza.Visibility = Visibility.Collapsed
				panelCalcolo.Visibility = Visibility.Collapsed
				panelConnessione.Visibility = Visibility.Collapsed

			Case 2
				' ----------> RISORSE'
				butSalvataggio.Style = FindResource("buttonOptDis")
				butRisorse.Style = FindResource("buttonOptActive")
				butLicenza.Style = FindResource("buttonOptDis")
				butCalcolo.Style = FindResource("buttonOptDis")
				butConnessione.Style = FindResource("buttonOptDis")

				panelSalva.Visibility = Visibility.Collapsed
				panelRisorse.Visibility = Visibility.Visible
				panelLicenza.Visibility = Visibility.Collapsed
				panelCalcolo.Visibility = Visibility.Collapsed
				panelConnessione.Visibility = Visibility.Collapsed

			Case 3
				' ----------> LICENZA
				butSalvataggio.Style = FindResource("buttonOptDis")
				butRisorse.Style = FindResource("buttonOptDis")
				butLicenza.Style = FindResource("buttonOptActive")
				butCalcolo.Style = FindResource("buttonOptDis")
				butConnessione.Style = FindResource("buttonOptDis")

				panelSalva.Visibility = Visibility.Collapsed
				panelRisorse.Visibility = Visibility.Collapsed
				panelLicenza.Visibility = Visibility.Visible
				panelCalcolo.Visibility = Visibility.Collapsed
				panelConnessione.Visibility = Visibility.Collapsed

			Case 4
				' ----------> CALCOLI
				butSalvataggio.Style = FindResource("buttonOptDis")
				butRisorse.Style = FindResource("buttonOptDis")
				butLicenza.Style = FindResource("buttonOptDis")
				butCalcolo.Style = FindResource("buttonOptActive")
				butConnessione.Style = FindResource("buttonOptDis")

				panelSalva.Visibility = Visibility.Collapsed
				panelRisorse.Visibility = Visibility.Collapsed
				panelLicenza.Visibility = Visibility.Collapsed
				panelCalcolo.Visibility = Visibility.Visible
				panelConnessione.Visibility = Visibility.Collapsed

			Case 5
				' ----------> CONNESSIONE
				butSalvataggio.Style = FindResource("buttonOptDis")
				butRisorse.Style = FindResource("buttonOptDis")
				butLicenza.Style = FindResource("buttonOptDis")
				butCalcolo.Style = FindResource("buttonOptDis")
				butConnessione.Style = FindResource("buttonOptActive")

				panelSalva.Visibility = Visibility.Collapsed
				panelRisorse.Visibility = Visibility.Collapsed
				panelLicenza.Visibility = Visibility.Collapsed
				panelCalcolo.Visibility = Visibility.Collapsed
				panelConnessione.Visibility = Visibility.Visible

		End Select
	End Sub


	''' <summary>
	''' Fills all panels from the shared state and the two XML documents; it raises bCaricaOpzioni
	''' itself so the setters below do not trigger license checks.
	''' </summary>
	Private Sub caricaOpzioni()
		Dim xmlPointer As Chilkat.Xml
		Dim bMt, bCp, bVt As Boolean

		bCaricaOpzioni = True

		' ----------> SALVATAGGIO E ARCHIVI'
		' Controllo Archivi
		checkArchiviOld(bMt, bCp, bVt)

		optSalvaBoxProget.Text = projectsPath
		optSalvaBoxDati.Text = datiUtentiPath

		xmlPointer = XMLPointerToPath(xmlOpzioni, "Archivi")
		' Unlike the save in btnOk, a node created here starts with Auto_Update set to "True".
		If xmlPointer Is Nothing Then
			xmlPointer = xmlOpzioni.NewChild("Archivi", "")

			xmlPointer.NewChild("Auto_Update", "True")
			xmlPointer.NewChild("Archivi_Materiali", "False")
			xmlPointer.NewChild("Archivi_Componenti", "False")
			xmlPointer.NewChild("Archivi_Vettori", "False")
		End If
		' Opzioni.xml is written every time the window loads, whether or not the node was just
		' created.
		xmlOpzioni.SaveXml(datiUtentiPath & "Opzioni.xml")
		xmlPointer = Nothing

		If XMLValueFromPath(xmlOpzioni, "Archivi|Auto_Update") = "True" Then
			optSalvaTglAuto.IsChecked = True
		Else
			optSalvaTglAuto.IsChecked = False
		End If

		' With no archive present, rows 1 to 5 get zero height; otherwise they get fixed 30-pixel
		' heights and an auto last row, and each missing archive's box is Hidden so its space is
		' kept.
		If Not bMt And Not bCp And Not bVt Then
			grdArhivi.RowDefinitions(1).Height = New GridLength(0)
			grdArhivi.RowDefinitions(2).Height = New GridLength(0)
			grdArhivi.RowDefinitions(3).Height = New GridLength(0)
			grdArhivi.RowDefinitions(4).Height = New GridLength(0)
			grdArhivi.RowDefinitions(5).Height = New GridLength(0)
		Else
			grdArhivi.RowDefinitions(1).Height = New GridLength(30)
			grdArhivi.RowDefinitions(2).Height = New GridLength(30)
			grdArhivi.RowDefinitions(3).Height = New GridLength(30)
			grdArhivi.RowDefinitions(4).Height = New GridLength(30)
			grdArhivi.RowDefinitions(5).Height = GridLength.Auto

			If bMt Then
				optSalvaChkMat.Visibility = System.Windows.Visibility.Visible
			Else
				optSalvaChkMat.Visibility = System.Windows.Visibility.Hidden
			End If

			If bCp Then
				optSalvaChkCmp.Visibility = System.Windows.Visibility.Visible
			Else
				optSalvaChkCmp.Visibility = System.Windows.Visibility.Hidden
			End If

			If bVt Then
				optSalvaChkVet.Visibility = System.Windows.Visibility.Visible
			Else
				optSalvaChkVet.Visibility = System.Windows.Visibility.Hidden
			End If
		End If

		' ----------> RISORSE
		' Non c'è niente

		' ----------> LICENZA
		xmlPointer = xmlLicense.SearchForAttribute(xmlLicense, "Software", "id", "IXDEZA")
		If xmlPointer IsNot Nothing Then
			' Index 0 is used when no Origine child exists, and index 0 selects the newer key
			' check in controllaLicenza.
			Dim indice As Integer = 0 ' compatibile con 'codice uguale a PRO'

			optLicenzaBoxMail.Text = XMLValueFromPath(xmlPointer, "UserName")
			optLicenzaBoxChiave.Text = XMLValueFromPath(xmlPointer, "Activation_Key")
			optLicenzaBoxNome.Text = XMLValueFromPath(xmlPointer, "Name")
			If xmlPointer.HasChildWithTag("Origine") Then indice = CInt(LoadNum(XMLValueFromPath(xmlPointer, "Origine")))

			' Setting SelectedIndex raises SelectionChanged, but the raised flag stops that
			' handler from calling controllaLicenza.
			optLicenzaCboTipo.SelectedIndex = indice
		End If
		xmlPointer = Nothing
		' The icon comes from the stored Tipo value, with no re-validation of the key.
		imgTipoLicenza()


		' ----------> CALCOLI
		If XMLValueFromPath(xmlOpzioni, "Calcolo|Esegui_Allineamento") = "False" Then
			optCalcoloCheckAuto.IsChecked = True
		Else
			optCalcoloCheckAuto.IsChecked = False
		End If


		' ----------> CONNESSIONE
		If useProxy = 1 Then
			optConChkProxy.IsChecked = True

			optConBoxIndirizzo.Text = proxyHost
			optConBoxPorta.Text = proxyPort
			optConBoxUser.Text = proxyUser
			optConBoxPwd.Text = proxyPwd
			optConBoxDominio.Text = proxyDomain

			optConBoxIndirizzo.IsReadOnly = False
			optConBoxPorta.IsReadOnly = False
			optConBoxUser.IsReadOnly = False
			optConBoxPwd.IsReadOnly = False
			optConBoxDominio.IsReadOnly = False
		Else
			optConChkProxy.IsChecked = False

			optConBoxIndirizzo.Text = ""
			optConBoxPorta.Text = ""
			optConBoxUser.Text = ""
			optConBoxPwd.Text = ""
			optConBoxDominio.Text = ""

			optConBoxIndirizzo.IsReadOnly = True
			optConBoxPorta.IsReadOnly = True
			optConBoxUser.IsReadOnly = True
			optConBoxPwd.IsReadOnly = True
			optConBoxDominio.IsReadOnly = True
		End If


		bCaricaOpzioni = False
	End Sub


	''' <summary>
	''' Validates the entered mail and key, updates the icon and returns the result; btnOk relies on
	''' this return value to decide what to save.
	''' </summary>
	Private Function controllaLicenza() As licenseType
		Dim myImgSource As New Windows.Media.ImageSourceConverter
		Dim myLicense As licenseType
		Dim myUrl As String

		' Index 0 sends the Base64 of the UTF-8 mail and key to checkValidKey; any other index
		' sends the raw text to checkValidKeyOld, and both fill myLicense.
		If optLicenzaCboTipo.SelectedIndex = 0 Then
			Dim encodeUser() As Byte = Text.Encoding.UTF8.GetBytes(optLicenzaBoxMail.Text)
			Dim encodePwd() As Byte = Text.Encoding.UTF8.GetBytes(optLicenzaBoxChiave.Text)


			Dim base64user As String = Convert.ToBase64String(encodeUser)
			Dim basePwd As String = Convert.ToBase64String(encodePwd)

			checkValidKey(base64user, basePwd, myLicense)
		Else
			Dim sMail, sKey As String
			sMail = optLicenzaBoxMail.Text
			sKey = optLicenzaBoxChiave.Text

			checkValidKeyOld(sMail, sKey, myLicense)
		End If

		' There is no Else branch, so any other licenseType value leaves the current icon
		' unchanged.
		Select Case myLicense
			Case licenseType.PRO
				myUrl = "pack://application:,,,/IXDEZA;component/Resources/imgPro.png"
				imgLicenza.Source = myImgSource.ConvertFromString(myUrl)
			Case licenseType.CE
				myUrl = "pack://application:,,,/IXDEZA;component/Resources/imgCe.png"
				imgLicenza.Source = myImgSource.ConvertFromString(myUrl)
			Case licenseType.NOT_VALID
				myUrl = "pack://application:,,,/IXDEZA;component/Resources/imgNo.png"
				imgLicenza.Source = myImgSource.ConvertFromString(myUrl)
		End Select

		Return myLicense
	End Function
	''' <summary>
	''' Sets the icon only from the Tipo value saved in xmlLicense, falling back to the not-valid
	''' image when the element or child is missing.
	''' </summary>
	Private Sub imgTipoLicenza()
		Dim myImgSource As New Windows.Media.ImageSourceConverter
		Dim myUrl, sVal As String
		Dim xmlPointer As Chilkat.Xml

		xmlPointer = xmlLicense.SearchForAttribute(xmlLicense, "Software", "id", "IXDEZA")
		If xmlPointer IsNot Nothing Then
			If xmlPointer.FindChild("Tipo") IsNot Nothing Then
				' FromBase64String throws if Tipo is not valid Base64; decoding with the default
				' encoding gives the same text as UTF-8 for the plain-letter enum names written by
				' btnOk.
				Dim base64usr() As Byte = Convert.FromBase64String(XMLValueFromPath(xmlPointer, "Tipo"))
				sVal = Text.Encoding.Default.GetString(base64usr)

				' Under Option Compare Text, a stored "pro" also matches here.
				If sVal = "PRO" Then
					myUrl = "pack://application:,,,/IXDEZA;component/Resources/imgPro.png"
					imgLicenza.Source = myImgSource.ConvertFromString(myUrl)
				ElseIf sVal = "CE" Then
					myUrl = "pack://application:,,,/IXDEZA;component/Resources/imgCe.png"
					imgLicenza.Source = myImgSource.ConvertFromString(myUrl)
				Else
					myUrl = "pack://application:,,,/IXDEZA;component/Resources/imgNo.png"
					imgLicenza.Source = myImgSource.ConvertFromString(myUrl)
				End If
			Else
				myUrl = "pack://application:,,,/IXDEZA;component/Resources/imgNo.png"
				imgLicenza.Source = myImgSource.ConvertFromString(myUrl)
			End If
		Else
			myUrl = "pack://application:,,,/IXDEZA;component/Resources/imgNo.png"
			imgLicenza.Source = myImgSource.ConvertFromString(myUrl)
		End If

		xmlPointer = Nothing
	End Sub
End Class
