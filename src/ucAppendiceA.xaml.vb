Option Compare Text

Imports System.Windows
Imports System.Windows.Controls

Partial Public Class ucAppendiceA
	Inherits UserControl

#Region "Gestione eventi controlli"

	''' <summary>
	''' The count is held between 1 and 5 because the panel has exactly five layer rows
	''' (txtSpesStrato1 to txtSpesStrato5). Assigning Value from inside this handler raises
	''' ValueChanged again, so gestTabellaStrati may run once for the nested call and once here,
	''' both times with the clamped count.
	''' </summary>
	Private Sub txtNumStrati_ValueChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles txtNumStrati.ValueChanged
		'gestiso i limiti numerici della porcata ma non ci riesco :D
		If txtNumStrati.Value < 1 Then txtNumStrati.Value = 1
		If txtNumStrati.Value > 5 Then txtNumStrati.Value = 5
		gestTabellaStrati(CInt(txtNumStrati.Value))
	End Sub

	''' <summary>
	''' Index 0 (the Prospetto A3 entry) locks the conductivity box and widens column 1 to 25 to
	''' reveal the table button. Index 1 (manual entry) does the opposite. A selection of -1 matches
	''' no case, so the previous state stays.
	''' </summary>
	Private Sub cboOrigineStrato1_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboOrigineStrato1.SelectionChanged
		'selezione della tabella 
		Select Case cboOrigineStrato1.SelectedIndex
			Case 0
				txtCondutStrato1.IsEnabled = False
				grdCondStrato1.ColumnDefinitions(1).Width = New GridLength(25)
			Case 1
				txtCondutStrato1.IsEnabled = True
				grdCondStrato1.ColumnDefinitions(1).Width = New GridLength(0)
		End Select
	End Sub

	Private Sub btnProspStrato1_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnProspStrato1.Click
		'apertura della finestra di dialogo coi valori
		Dim dialogGA As New frmProspettoNew
		dialogGA.NomeFile = "11300-2_Prospetto_A3.htm"
		dialogGA.dimensionaFrm()
		' ShowDialog returns a nullable Boolean, so Cancel or closing the window leaves the text
		' unchanged. "N03" keeps three decimals, for example 0.04 becomes "0.040" in an
		' invariant-style culture.
		If dialogGA.ShowDialog() = True Then txtCondutStrato1.Text = LoadNum(dialogGA.ValoreP).ToString("N03")
	End Sub

	Private Sub cboOrigineStrato2_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboOrigineStrato2.SelectionChanged
		'selezione della tabella 
		Select Case cboOrigineStrato2.SelectedIndex
			Case 0
				txtCondutStrato2.IsEnabled = False
				grdCondStrato2.ColumnDefinitions(1).Width = New GridLength(25)
			Case 1
				txtCondutStrato2.IsEnabled = True
				grdCondStrato2.ColumnDefinitions(1).Width = New GridLength(0)
		End Select
	End Sub

	Private Sub btnProspStrato2_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnProspStrato2.Click
		'apertura della finestra di dialogo coi valori
		Dim dialogGA As New frmProspettoNew
		dialogGA.NomeFile = "11300-2_Prospetto_A3.htm"
		dialogGA.dimensionaFrm()
		If dialogGA.ShowDialog() = True Then txtCondutStrato2.Text = LoadNum(dialogGA.ValoreP).ToString("N03")
	End Sub

	Private Sub cboOrigineStrato3_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboOrigineStrato3.SelectionChanged
		'selezione della tabella 
		Select Case cboOrigineStrato3.SelectedIndex
			Case 0
				txtCondutStrato3.IsEnabled = False
				grdCondStrato3.ColumnDefinitions(1).Width = New GridLength(25)
			Case 1
				txtCondutStrato3.IsEnabled = True
				grdCondStrato3.ColumnDefinitions(1).Width = New GridLength(0)
		End Select
	End Sub

	Private Sub btnProspStrato3_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnProspStrato3.Click
		'apertura della finestra di dialogo coi valori
		Dim dialogGA As New frmProspettoNew
		dialogGA.NomeFile = "11300-2_Prospetto_A3.htm"
		dialogGA.dimensionaFrm()
		If dialogGA.ShowDialog() = True Then txtCondutStrato3.Text = LoadNum(dialogGA.ValoreP).ToString("N03")
	End Sub

	Private Sub cboOrigineStrato4_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboOrigineStrato4.SelectionChanged
		'selezione della tabella 
		Select Case cboOrigineStrato4.SelectedIndex
			Case 0
				txtCondutStrato4.IsEnabled = False
				grdCondStrato4.ColumnDefinitions(1).Width = New GridLength(25)
			Case 1
				txtCondutStrato4.IsEnabled = True
				grdCondStrato4.ColumnDefinitions(1).Width = New GridLength(0)
		End Select
	End Sub

	Private Sub btnProspStrato4_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnProspStrato4.Click
		'apertura della finestra di dialogo coi valori
		Dim dialogGA As New frmProspettoNew
		dialogGA.NomeFile = "11300-2_Prospetto_A3.htm"
		dialogGA.dimensionaFrm()
		If dialogGA.ShowDialog() = True Then txtCondutStrato4.Text = LoadNum(dialogGA.ValoreP).ToString("N03")
	End Sub

	Private Sub cboOrigineStrato5_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboOrigineStrato5.SelectionChanged
		'selezione della tabella 
		Select Case cboOrigineStrato5.SelectedIndex
			Case 0
				txtCondutStrato5.IsEnabled = False
				grdCondStrato5.ColumnDefinitions(1).Width = New GridLength(25)
			Case 1
				txtCondutStrato5.IsEnabled = True
				grdCondStrato5.ColumnDefinitions(1).Width = New GridLength(0)
		End Select
	End Sub

	Private Sub btnProspStrato5_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnProspStrato5.Click
		'apertura della finestra di dialogo coi valori
		Dim dialogGA As New frmProspettoNew
		dialogGA.NomeFile = "11300-2_Prospetto_A3.htm"
		dialogGA.dimensionaFrm()
		If dialogGA.ShowDialog() = True Then txtCondutStrato5.Text = LoadNum(dialogGA.ValoreP).ToString("N03")
	End Sub

	Private Sub chkStaff_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkStaff.Checked
		grdPT.RowDefinitions(1).Height = GridLength.Auto
		' The equivalent length is computed only when the box is ticked. Editing txtLunghezze
		' afterwards does not update it.
		txtLunghEqStaffe.Text = CalcoloLunghezzaEqStaffe(LoadNum(txtLunghezze.Text)).ToString("N02")
		' This reapplies the whole pipe layout, including the row just set, so both paths agree.
		RidimensionaCrnTubi()
	End Sub

	Private Sub chkStaff_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkStaff.Unchecked
		grdPT.RowDefinitions(1).Height = New GridLength(0)
		RidimensionaCrnTubi()
	End Sub

	Private Sub MostraNascondiTemp()
		' Option Compare Text makes this comparison case-insensitive. The string must match the
		' item text used in the calculation-type arrays.
		If cboTipoCalcolo.SelectedValue = "Inserimento manuale" Then
			gboxTempH2OCalc.Visibility = Windows.Visibility.Collapsed
			Exit Sub
		Else
			gboxTempH2OCalc.Visibility = Windows.Visibility.Visible
		End If
	End Sub

	Private Sub cboTipoCalcolo_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboTipoCalcolo.SelectionChanged
		MostraNascondiTemp()
	End Sub

	Private Sub cboCircuito_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboCircuito.SelectionChanged
		LayoutTemperature()
	End Sub

	Private Sub chkRegolazione_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkRegolazione.Checked
		LayoutTemperature()
	End Sub

	Private Sub chkRegolazione_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkRegolazione.Unchecked
		LayoutTemperature()
	End Sub

	Private Sub btnEsponenteCurva_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnEsponenteCurva.Click
		'apertura della finestra di dialogo coi valori
		Dim dialogGA As New frmProspettoNew
		dialogGA.NomeFile = "Esponente_Curva_Caratteristica.htm"
		dialogGA.dimensionaFrm()
		If dialogGA.ShowDialog() = True Then txtEsponenteCurva.Text = LoadNum(dialogGA.ValoreP).ToString("N02")
	End Sub

	Private Sub btnSaltoTermico_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnSaltoTermico.Click
		'apertura della finestra di dialogo coi valori
		Dim dialogGA As New frmProspettoNew
		dialogGA.NomeFile = "Salto_termico_mandata_ritorno.htm"
		dialogGA.dimensionaFrm()
		' "N00" rounds to a whole number, for example 12.6 becomes "13".
		If dialogGA.ShowDialog() = True Then txtSaltoTermicoPrj.Text = LoadNum(dialogGA.ValoreP).ToString("N00")
	End Sub

	Private Sub btnT_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnT.Click
		txtSovratemperaturaMandata.Text = "10"
	End Sub

	Private Sub chkValvolaMiscelatrice_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkValvolaMiscelatrice.Checked
		' Row 12 is the mixing-valve row. LayoutTemperature sets it the same way, so both must use
		' the same index.
		grdTempH2OCalc.RowDefinitions(12).Height = GridLength.Auto
	End Sub

	Private Sub chkValvolaMiscelatrice_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkValvolaMiscelatrice.Unchecked
		grdTempH2OCalc.RowDefinitions(12).Height = New GridLength(0)
	End Sub

	Private Sub btnTempValvola_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnTempValvola.Click
		txtTempValvola.Text = "5"
	End Sub

	''' <summary>
	''' Only the first character of the composed text is tested. Char.IsNumber also accepts Unicode
	''' digits outside 0-9. Both "." and "," are entered as separatoreDecimale at the caret,
	''' replacing any selected text.
	''' </summary>
	Private Sub NumericText_Validate(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
		If Char.IsNumber(e.Text, 0) Then
			e.Handled = False
		ElseIf e.Text = "." Or e.Text = "," Then
			Dim tBox As TextBox = CType(sender, TextBox)
			tBox.SelectedText = separatoreDecimale
			tBox.CaretIndex = tBox.SelectionStart + tBox.SelectionLength
			e.Handled = True
		Else
			e.Handled = True
		End If
	End Sub

#End Region


#Region "Funzioni e Procedure di routine"

	''' <summary>
	''' popolaCombo must run before AzzeraAppendiceA, because the reset selects combo entries by
	''' index and by value, and those entries must already exist. AzzeraAppA resets the data record
	''' and AzzeraAppendiceA resets the controls.
	''' </summary>
	Public Sub Inizializza()
		popolaCombo()
		AzzeraAppA()
		AzzeraAppendiceA()
	End Sub

	''' <summary>
	''' In this record -1 means "no choice made". The record starts with one layer numbered 1,
	''' matching numStratiIso = 1 and the spinner value of 1 set by AzzeraAppendiceA.
	''' </summary>
	Private Sub AzzeraAppA()
		With appA
			.lunghezza = 0.0F
			.trasmittanza = 0.0F
			.posizioneTubazioni = -1
			.percentualeRec = 0
			.regolazioneZona = False
			.btrx = 0.0F
			.tAmb = 20.0F
			.staffePresenti = False
			.lunghezzaEqSf = 0.0F
			.numPompe = 0
			.numValvole = 0
			.numFlange = 0
			.lunghezzaEqCT = 0.0F
			.trasmEq = 0.0F
			With .tempMedia
				.origineDati = -1
				.origineDatiDescr = -1
				.tAvg = 0.0F
				.tipoTerminali = -1
				.tempMandata = 0.0F
				.tempRitorno = 0.0F
				.potenzaTerminali = 0.0F
				.esponenteCurva = 0.0F
			End With
			With .calcTrasm
				.origineDati = -1
				.tipoTubazioni = -1
				.diametroEstTubo = 0.0F
				.numStratiIso = 1
				.originedatiLambdaG = 0.0F
				.origineDatiZ = 0.0F
				.lambdaG = LAMBDA_G
				.Z = PROFONDITA_Z
				.interasseTubo = 0.0F
				.kappa = Nothing
				' ReDim gives a fresh array of 12 elements, indexes 0 to 11, all zero.
				ReDim .kappa(0 To 11)
				.strato = New List(Of Strati)
				Dim myStrato As New Strati
				With myStrato
					.numStrato = 1
					.spessoreIso = 0.0F
					.origineDatiLambda = -1
					.lambda = 0.0F
				End With
				.strato.Add(myStrato)
			End With
			' This sets the text to "0". During Inizializza, AzzeraAppendiceA later sets the same
			' box to "".
			txtTrasmittanze.Text = 0
			.txtTrasmCalc = False
		End With
	End Sub

	Private Sub popolaCombo()
		Dim nItem As Integer

		'popolo tutte le combbo presenti in appendice A
		'Origini dati trasmittanza
		cboOrigineDatiTrasmittanza.Items.Clear()
		For nItem = 0 To UBound(gArrayOrigineDatiTrasmittanza)
			cboOrigineDatiTrasmittanza.Items.Add(gArrayOrigineDatiTrasmittanza(nItem))
		Next

		'TIPO TUBAZIONI
		'devo prima caricare l'array tubazioni di default affinchè mi metta i parametri caricati dall'utente nell'array combo
		CambiaArrayTipoTubazione(0)
		cboTipoTubazioni.Items.Clear()
		For nItem = 0 To UBound(gArrayTipoTubazioni)
			cboTipoTubazioni.Items.Add(gArrayTipoTubazioni(nItem))
		Next

		'TIPO CALCOLO (dentro la stessa funzione c'è l'assegnazione dell'array in base alla provenienza del progetto. Per 
		'UNI10349 (valore: 0) non inserisco l'inserimento manuale della temperatura media
		cboTipoCalcolo.Items.Clear()
		' Any provenienza other than 0 to 3 leaves cboTipoCalcolo empty. In that case the later
		' SelectedValue assignment selects nothing.
		Select Case provenienza
			Case 0
				For nItem = 0 To UBound(gArrayTipoCalcoloTmedia)
					cboTipoCalcolo.Items.Add(gArrayTipoCalcoloTmedia(nItem))
				Next
			Case 1, 2, 3
				For nItem = 0 To UBound(gArrayTipoCalcoloTmediaCP)
					cboTipoCalcolo.Items.Add(gArrayTipoCalcoloTmediaCP(nItem))
				Next
		End Select

		'POSIZIONE TUBAZIONI
		cboPosTubazioni.Items.Clear()
		For nItem = 0 To UBound(gArrayPosTubazioni)
			cboPosTubazioni.Items.Add(gArrayPosTubazioni(nItem))
		Next

		'ORIGINE DATI LAMBDAG
		cboOrigineDatiLambdaG.Items.Clear()
		For nItem = 0 To UBound(gArrayLambdaG)
			cboOrigineDatiLambdaG.Items.Add(gArrayLambdaG(nItem))
		Next

		'ORIGINE DATI Z
		cboOrigineDatiZ.Items.Clear()
		For nItem = 0 To UBound(gArrayZ)
			cboOrigineDatiZ.Items.Add(gArrayZ(nItem))
		Next

		'ORIGINE DATI STRATI
		cboOrigineStrato1.Items.Clear()
		' The order of these items matches the index checks in the layer handlers: 0 is the table,
		' 1 is manual entry.
		cboOrigineStrato1.Items.Add("UNI/TS 11300-2:2014  Prospetto A3")
		cboOrigineStrato1.Items.Add("Inserimento manuale")

		cboOrigineStrato2.Items.Clear()
		cboOrigineStrato2.Items.Add("UNI/TS 11300-2:2014  Prospetto A3")
		cboOrigineStrato2.Items.Add("Inserimento manuale")

		cboOrigineStrato3.Items.Clear()
		cboOrigineStrato3.Items.Add("UNI/TS 11300-2:2014  Prospetto A3")
		cboOrigineStrato3.Items.Add("Inserimento manuale")

		cboOrigineStrato4.Items.Clear()
		cboOrigineStrato4.Items.Add("UNI/TS 11300-2:2014  Prospetto A3")
		cboOrigineStrato4.Items.Add("Inserimento manuale")

		cboOrigineStrato5.Items.Clear()
		cboOrigineStrato5.Items.Add("UNI/TS 11300-2:2014  Prospetto A3")
		cboOrigineStrato5.Items.Add("Inserimento manuale")


		'TIPO CIRCUITO
		With cboCircuito
			.Items.Clear()
			' The order of these items matches the cases in LayoutTemperature, indexes 0 to 3.
			.Items.Add("Circuiti a temperatura di mandata variabile e portata costante")
			.Items.Add("Circuiti a temperatura di mandata costante e portata variabile")
			.Items.Add("Circuiti di tipo ON-OFF")
			.Items.Add("Circuiti con regolazione dello scambio termico")
		End With

	End Sub

	Public Sub AzzeraAppendiceA()

		'TUBAZIONE
		'Utilizzo i valori del materiale isolante di default
		txtZ.Text = (100.0).ToString("N00")
		txtLambdaG.Text = LAMBDA_G.ToString("N02")
		txtDiametroEst.Text = ""
		txtInterasse.Text = ""
		'-----------------------------------------------------------------------------------------
		txtNumStrati.Value = 1
		SceltaTubazione = 0
		' Index 1 is the manual-transmittance branch of RidimensionaCrnTubi.
		cboOrigineDatiTrasmittanza.SelectedIndex = 1
		cboTipoTubazioni.SelectedIndex = -1
		cboOrigineDatiZ.SelectedIndex = 0
		cboOrigineDatiLambdaG.SelectedIndex = 0
		cboPosTubazioni.SelectedIndex = -1
		txtLunghezze.Text = ""
		txtTrasmittanze.Text = ""

		'TEMPERATURA MEDIA
		TxtTAvg.Text = ""
		txtPercentualeRec.Text = "0"

		'------------------------dati strato-------------------------
		txtSpesStrato1.Text = ""
		' -1 clears the choice, but the layer handlers have no case for it. Enabled state and
		' column width keep their last values.
		cboOrigineStrato1.SelectedIndex = -1
		txtCondutStrato1.Text = ""

		txtSpesStrato2.Text = ""
		cboOrigineStrato2.SelectedIndex = -1
		txtCondutStrato2.Text = ""

		txtSpesStrato3.Text = ""
		cboOrigineStrato3.SelectedIndex = -1
		txtCondutStrato3.Text = ""

		txtSpesStrato4.Text = ""
		cboOrigineStrato4.SelectedIndex = -1
		txtCondutStrato4.Text = ""

		txtSpesStrato5.Text = ""
		cboOrigineStrato5.SelectedIndex = -1
		txtCondutStrato5.Text = ""

		gestTabellaStrati(1)

		'CALCOLI
		cboTipoCalcolo.SelectedValue = "Inserimento manuale"
		cboCircuito.SelectedIndex = 0

		'gestione del layout della tabella per adattarla alla selezione del tipo di circuito fatta prima del caricamento
		LayoutTemperature()

		'CALCOLI - caso chiller/PDC
		chkRegolazione.IsChecked = False
		txtEsponenteCurva.Text = ""
		txtMandataCostante.Text = ""
		txtPortata.Text = ""
		txtPotenzaTerminali.Text = ""
		txtSaltoTermicoRif.Text = ""
		txtSovratemperaturaMandata.Text = ""
		txtTempSetPoint.Text = ""
		txtTMediaTeorica.Text = ""
		txtSaltoTermicoPrj.Text = ""
		chkValvolaMiscelatrice.IsChecked = False
		txtTempValvola.Text = "5"

		' This is called directly because SelectionChanged does not fire when the selection stays
		' the same.
		MostraNascondiTemp()
	End Sub

	''' <summary>
	''' Index 0 computes transmittance from pipe and insulation data. Index 1 takes it by hand and
	''' hides the insulation rows and the gboxPT group. Any other index changes nothing.
	''' SceltaTubazione works as follows: 0 or 1 hides the layer table, 4 or 6 shows the pipe
	''' spacing, and above 2 shows lambdaG and Z.
	''' </summary>
	Private Sub RidimensionaCrnTubi()
		'regola la griglia in base a quello che è stato inserito
		Select Case cboOrigineDatiTrasmittanza.SelectedIndex
			Case 0		'-------------------------------------------------------------REGOLO LA GRIGLIA PER IL CALCOLSUPERFICIE ISOLANTE------------------------------------------------------------
				grdTrasm.RowDefinitions(1).Height = GridLength.Auto

				'tabella stati
				If SceltaTubazione = NON_ISO_ARIA Or SceltaTubazione = 0 Then
					'sparisce la tabellina nella quale inserire i dati dello strato di isolante
					grdTabellaStrati.Visibility = Windows.Visibility.Collapsed
				Else
					grdTabellaStrati.Visibility = Windows.Visibility.Visible
				End If

				'interasse
				If SceltaTubazione = COPPIA_TERRA Or SceltaTubazione = COPPIA_MURO Then
					grdInterasse.Visibility = Windows.Visibility.Visible
				Else
					grdInterasse.Visibility = Windows.Visibility.Collapsed
				End If

				'Lambda e Z (se il tubo è in acciaio zincato nudo i nei casi particolare il valore di lambdag e quello di z sono indifferenti
				If SceltaTubazione > ISO_ARIA Then
					grdLambdZ.Visibility = Windows.Visibility.Visible
				Else
					'se la tubazione non è un tubo in acciaio (zincato nudo verniciato) non ho il fattore Z da inserire ed il valore di lambdag è però 0.4 ma del rame  quindi non lo faccio inserire
					grdLambdZ.Visibility = Windows.Visibility.Collapsed
				End If

				'----------------REGOLO LA GRIGLIA PER IL CALCOLO DELLA TRASMITTANZA-------------------
				grdTrasm.RowDefinitions(2).Height = GridLength.Auto
				'trasmittanze
				txtTrasmittanze.IsEnabled = False
				'---------------------------------------------------------------------------------------
				'P.T.
				gboxPT.Visibility = Windows.Visibility.Visible
				'regolo la griglia (riga della P.T) per il caso lunghezza staffa
				If chkStaff.IsChecked Then
					grdPT.RowDefinitions(1).Height = GridLength.Auto
				Else
					grdPT.RowDefinitions(1).Height = New GridLength(0)
				End If

				'regolo la griglia per il caso pareti esterne
				Select Case cboPosTubazioni.SelectedIndex
					' Index 9 refers to the position in gArrayPosTubazioni. Reordering that array
					' moves which choice shows row 2.
					Case 9	'Assintotico
						grdPT.RowDefinitions(2).Height = GridLength.Auto
					Case Else
						grdPT.RowDefinitions(2).Height = New GridLength(0)
				End Select

			Case 1		'-------------------------------------------------------------------------------REGOLO LA GRIGLIA PER IL CALCOLO DELLA TRASMITTANZA------------------------------------------------------
				grdTrasm.RowDefinitions(1).Height = New GridLength(0) 'righe per caricare dati isolamento
				grdLambdZ.Visibility = Windows.Visibility.Collapsed
				grdInterasse.Visibility = Windows.Visibility.Collapsed
				grdTabellaStrati.Visibility = Windows.Visibility.Collapsed
				grdTrasm.RowDefinitions(2).Height = New GridLength(0)
				grdTrasmittanza.Visibility = Windows.Visibility.Visible
				txtTrasmittanze.IsEnabled = True
				' Switching to manual entry discards any previously calculated transmittance.
				txtTrasmittanze.Text = ""

				'gestione del pt 
				'in inserimento manuale della trasmittanza scompare quella parte della schermata
				gboxPT.Visibility = Windows.Visibility.Collapsed
		End Select

	End Sub

	''' <summary>
	''' Rows 1 to 10 depend on the circuit type, and row 12 on the mixing valve. Rows not set in a
	''' branch keep their previous height. Case Else covers -1, for example after Items.Clear, and
	''' leaves row 1 as it was.
	''' </summary>
	Private Sub LayoutTemperature()
		'gestisce la tabella di inserimento delle temperature in base ai circuiti indicati
		Select Case cboCircuito.SelectedIndex
			Case 0	'------------Circuiti a temperatura di mandata variabile e portata costante-----------
				grdTempH2OCalc.RowDefinitions(1).Height = GridLength.Auto
				grdTempH2OCalc.RowDefinitions(2).Height = New GridLength(0)
				grdTempH2OCalc.RowDefinitions(3).Height = GridLength.Auto
				grdTempH2OCalc.RowDefinitions(4).Height = GridLength.Auto
				grdTempH2OCalc.RowDefinitions(5).Height = GridLength.Auto
				grdTempH2OCalc.RowDefinitions(6).Height = GridLength.Auto
				grdTempH2OCalc.RowDefinitions(7).Height = New GridLength(0)
				grdTempH2OCalc.RowDefinitions(8).Height = New GridLength(0)
				grdTempH2OCalc.RowDefinitions(9).Height = New GridLength(0)
				grdTempH2OCalc.RowDefinitions(10).Height = New GridLength(0)
			Case 1	'---------------------Circuiti a temperatura di mandata costante e portata variabile-------------------------------
				grdTempH2OCalc.RowDefinitions(1).Height = New GridLength(0)
				grdTempH2OCalc.RowDefinitions(2).Height = GridLength.Auto
				grdTempH2OCalc.RowDefinitions(9).Height = New GridLength(0)
				grdTempH2OCalc.RowDefinitions(10).Height = New GridLength(0)
				If chkRegolazione.IsChecked Then
					grdTempH2OCalc.RowDefinitions(3).Height = GridLength.Auto
					grdTempH2OCalc.RowDefinitions(4).Height = GridLength.Auto
					grdTempH2OCalc.RowDefinitions(5).Height = GridLength.Auto
					grdTempH2OCalc.RowDefinitions(6).Height = GridLength.Auto
					grdTempH2OCalc.RowDefinitions(7).Height = New GridLength(0)
					grdTempH2OCalc.RowDefinitions(8).Height = GridLength.Auto
				Else
					grdTempH2OCalc.RowDefinitions(3).Height = GridLength.Auto
					grdTempH2OCalc.RowDefinitions(4).Height = GridLength.Auto
					grdTempH2OCalc.RowDefinitions(5).Height = GridLength.Auto
					grdTempH2OCalc.RowDefinitions(6).Height = GridLength.Auto
					grdTempH2OCalc.RowDefinitions(7).Height = GridLength.Auto
					grdTempH2OCalc.RowDefinitions(8).Height = New GridLength(0)
				End If
			Case 2	'------------Circuiti di tipo ON-OFF-----------
				grdTempH2OCalc.RowDefinitions(1).Height = GridLength.Auto
				grdTempH2OCalc.RowDefinitions(2).Height = GridLength.Auto
				grdTempH2OCalc.RowDefinitions(3).Height = GridLength.Auto
				grdTempH2OCalc.RowDefinitions(4).Height = GridLength.Auto
				grdTempH2OCalc.RowDefinitions(5).Height = GridLength.Auto
				grdTempH2OCalc.RowDefinitions(6).Height = GridLength.Auto
				grdTempH2OCalc.RowDefinitions(8).Height = New GridLength(0)
				If chkRegolazione.IsChecked Then
					grdTempH2OCalc.RowDefinitions(7).Height = New GridLength(0)
					grdTempH2OCalc.RowDefinitions(9).Height = GridLength.Auto
					grdTempH2OCalc.RowDefinitions(10).Height = GridLength.Auto
				Else
					grdTempH2OCalc.RowDefinitions(3).Height = GridLength.Auto
					grdTempH2OCalc.RowDefinitions(4).Height = GridLength.Auto
					grdTempH2OCalc.RowDefinitions(5).Height = GridLength.Auto
					grdTempH2OCalc.RowDefinitions(6).Height = GridLength.Auto
					grdTempH2OCalc.RowDefinitions(7).Height = GridLength.Auto
					grdTempH2OCalc.RowDefinitions(9).Height = New GridLength(0)	'dati tH2O solo per pompe in UNI 11300-2 4.3.22 Fluid temperature for pumps. Riga non necessaria in inserimento manuale
					grdTempH2OCalc.RowDefinitions(10).Height = New GridLength(0)
				End If
			Case 3	'-----------------------------Circuiti con regolazione dello scambio termico--------------------------
				grdTempH2OCalc.RowDefinitions(1).Height = GridLength.Auto
				grdTempH2OCalc.RowDefinitions(2).Height = New GridLength(0)
				grdTempH2OCalc.RowDefinitions(3).Height = New GridLength(0)
				grdTempH2OCalc.RowDefinitions(4).Height = New GridLength(0)
				grdTempH2OCalc.RowDefinitions(5).Height = New GridLength(0)
				grdTempH2OCalc.RowDefinitions(6).Height = New GridLength(0)
				grdTempH2OCalc.RowDefinitions(7).Height = GridLength.Auto
				grdTempH2OCalc.RowDefinitions(8).Height = New GridLength(0)
				grdTempH2OCalc.RowDefinitions(9).Height = New GridLength(0)
				grdTempH2OCalc.RowDefinitions(10).Height = New GridLength(0)
			Case Else
				grdTempH2OCalc.RowDefinitions(2).Height = New GridLength(0)
				grdTempH2OCalc.RowDefinitions(3).Height = New GridLength(0)
				grdTempH2OCalc.RowDefinitions(4).Height = New GridLength(0)
				grdTempH2OCalc.RowDefinitions(5).Height = New GridLength(0)
				grdTempH2OCalc.RowDefinitions(6).Height = New GridLength(0)
				grdTempH2OCalc.RowDefinitions(7).Height = New GridLength(0)
				grdTempH2OCalc.RowDefinitions(8).Height = New GridLength(0)
				grdTempH2OCalc.RowDefinitions(9).Height = New GridLength(0)
				grdTempH2OCalc.RowDefinitions(10).Height = New GridLength(0)
		End Select

		'a tutti i 4 tipi di calcolo potrebbe essere presente un impianto di regolazione con valvola miscelatrice
		If chkValvolaMiscelatrice.IsChecked Then
			' The mixing valve can apply to every circuit type, so this is checked after the
			' Select rather than inside each case.
			grdTempH2OCalc.RowDefinitions(12).Height = GridLength.Auto
		Else
			grdTempH2OCalc.RowDefinitions(12).Height = New GridLength(0)
		End If
	End Sub

#End Region

End Class
