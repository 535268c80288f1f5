' Drives a fixed chain of building-energy calculation steps from one window, either one button at
' a time or all at once on a background thread. In step mode most handlers run one global
' calculation routine. On success they grey their own button with BBrusch, show a done label,
' enable and red-border the next button and move the progress bar; on failure they show lblErrore
' and leave the button enabled. In automatic mode worker_DoWork runs the same routines in the same
' order through small wrappers. Each wrapper stores the result in the shared ok field and calls
' CancelAsync when it is False. The optional steps at the end are gated by gCalcoloEZero,
' mAPEConv, gCalcoloInvernale and gCalcoloEstivo, which also set the window width on load, and
' btnFine shows the collected messages, clears the XML memory, closes the window and sets
' CalcoloFinito.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class frmCalc

    ''' <summary>
    ''' Set by CalcoliOpzionali when it enables the 12831 button, so that optional step is offered
    ''' only once; the three Eseguito flags below do the same for their own steps.
    ''' </summary>
    Dim Eseguito12831 As Boolean
    Dim EseguitoCarrier As Boolean
    Dim EseguitoZero As Boolean
    Dim EseguitoApec As Boolean
    ''' <summary>
    ''' Light grey border (all three channels 0xCC) given to a button once its step is done, while
    ''' red marks the step to press next. It is created in frmCalc_Loaded, so it is Nothing until
    ''' the window has loaded.
    ''' </summary>
    Dim BBrusch As SolidColorBrush

    ''' <summary>
    ''' Public result flag: set in btnFine_Click from the state of btnInizializza and lblErrore, and
    ''' forced to False when the standard reference step cannot load climate data.
    ''' </summary>
    Public CalcoloFinito As Boolean

    ''' <summary>
    ''' Created and wired in frmCalc_Loaded; it runs worker_DoWork when initialization succeeds with
    ''' chkManuale unchecked.
    ''' </summary>
    Dim worker As BackgroundWorker
    ''' <summary>
    ''' Result of the last step, shared by the handlers and the background chain. Most step-mode
    ''' handlers reset it to False when done; the worker wrappers leave it set so worker_DoWork can
    ''' test it before the next stage, and worker_Stop reads its final value.
    ''' </summary>
    Dim ok As Boolean


    'Pulsante Inizializza
    Private Sub btnInizializza_Click(sender As Object, e As RoutedEventArgs) Handles btnInizializza.Click
        Mouse.OverrideCursor = Cursors.Wait
        ' Each step sets its own progress value and in step mode they do not rise steadily, e.g.
        ' 50 after TMedia and then 40 after the standard reference step.
        pb.Value = 5
        ' On success in step mode only btnControllo is offered next. Otherwise the step panels and
        ' the minimum requirements label are hidden, btnFine stays disabled until mostraErrori
        ' re-enables it, and the whole chain starts on the worker.
        ok = Inizializza()
        If ok Then
            btnInizializza.IsEnabled = False
            btnInizializza.BorderBrush = BBrusch
            lblInizializzazione.Visibility = Windows.Visibility.Visible
            If chkManuale.IsChecked Then
                btnControllo.IsEnabled = True
                btnControllo.BorderBrush = Brushes.Red
            Else
                stk11300.Visibility = Windows.Visibility.Hidden
                stkerifStd.Visibility = Windows.Visibility.Hidden
                stkerif.Visibility = Windows.Visibility.Hidden
                lblCalcoloRMOk.Visibility = Windows.Visibility.Hidden
                btnFine.IsEnabled = False
                Mouse.OverrideCursor = Nothing
                ' Exit Sub skips the reset of ok below, so the worker starts with ok True from
                ' Inizializza until the first wrapper overwrites it.
                worker.RunWorkerAsync()
                Exit Sub
            End If
        Else
            ' No shown code hides lblErrore again, so btnFine_Click will report CalcoloFinito
            ' False.
            lblErrore.Visibility = Windows.Visibility.Visible
        End If
        Mouse.OverrideCursor = Nothing
        ok = False

    End Sub

    'Pulsante Calcolo 11300
    Private Sub btnCalcolo11300_Click(sender As Object, e As RoutedEventArgs) Handles btnCalcolo11300.Click

        Mouse.OverrideCursor = Cursors.Wait
        ok = C11300()
        If ok Then
            btnCalcolo11300.IsEnabled = False
            btnCalcolo11300.BorderBrush = BBrusch
            lblCalcolo11300.Visibility = Windows.Visibility.Visible
            ' btnScrivi11300 is only made visible now; writing the 11300 results is a separate
            ' step that must follow the calculation.
            btnScrivi11300.Visibility = Windows.Visibility.Visible
            btnScrivi11300.IsEnabled = True
            btnScrivi11300.BorderBrush = Brushes.Red
            pb.Value = 30
        Else
            lblErrore.Visibility = Windows.Visibility.Visible
        End If
        Mouse.OverrideCursor = Nothing
        ok = False

    End Sub

    ''' <summary>
    ''' Background form of btnCalcolo11300_Click: no UI work, only ok and a cancellation request on
    ''' failure, which worker_DoWork sees through CancellationPending.
    ''' </summary>
    Private Sub Calcolo11300Click()

        ok = C11300()
        If Not ok Then
            worker.CancelAsync()
            Exit Sub
        End If

    End Sub

    'Pulsante Calcolo 12831
    Private Sub btnCalcolo12831_Click(sender As Object, e As RoutedEventArgs) Handles btnCalcolo12831.Click
        Mouse.OverrideCursor = Cursors.Wait
        ' With winter calculation off, the 12831 result document is cleared instead and the
        ' button's state is not touched.
        If gCalcoloInvernale Then
            ok = Calcolo12831(False)
            If ok Then
                lblCalcolo12831.Visibility = Windows.Visibility.Visible
                btnCalcolo12831.IsEnabled = False
                pb.Value = 90
            Else
                lblErrore.Visibility = Windows.Visibility.Visible
            End If
        Else
            xml12831.Clear()
        End If

        Mouse.OverrideCursor = Nothing

        ' Called whatever the outcome, so the next optional step is offered even after a failure
        ' or when winter calculation is off.
        CalcoliOpzionali()
        ok = False

    End Sub

    'Pulsante Calcolo Carrier
    Private Sub btnCalcoloCarrier_Click(sender As Object, e As RoutedEventArgs) Handles btnCalcoloCarrier.Click
        Mouse.OverrideCursor = Cursors.Wait
        If gCalcoloEstivo Then
            ' The summer tables are cleared and reloaded from PercorsoTabelle before every run, so
            ' a retry starts from the file content and not from a tree left by an earlier attempt.
            xmlCarrier.Clear()
            xmlCarrier.LoadXmlFile(PercorsoTabelle + "\Tabelle_estivo.xml")
            xmlCarrier.UnzipTree()
            ok = CalcoloCarrier()
            If ok Then
                lblCalcoloCarrier.Visibility = Windows.Visibility.Visible
                btnCalcoloCarrier.IsEnabled = False
                pb.Value = 95
            Else
                lblErrore.Visibility = Windows.Visibility.Visible
            End If
        Else
            ' With summer calculation off the project's Carrier output is cleared. No
            ' CalcoliOpzionali call follows, as Carrier is the last step in its order.
            xmlCarrierPrj.Clear()
        End If

        Mouse.OverrideCursor = Nothing
        ok = False
    End Sub

    'Pulsante Calcolo Comune
    Private Sub btnCalcoloComune_Click(sender As Object, e As RoutedEventArgs) Handles btnCalcoloComune.Click
        Mouse.OverrideCursor = Cursors.Wait
        DatiC = Nothing

        ' A new cDatiCalc is created before each common calculation, so it starts from a fresh
        ' instance rather than one left by an earlier step or retry.
        DatiC = New cDatiCalc
        ok = CalcoloComune(pXmlProgetto)
        If ok Then
            btnCalcoloComune.IsEnabled = False
            btnCalcoloComune.BorderBrush = BBrusch
            lblCalcoloComune.Visibility = Windows.Visibility.Visible
            btnCalcolo11300.IsEnabled = True
            btnCalcolo11300.BorderBrush = Brushes.Red
            pb.Value = 20
        Else
            lblErrore.Visibility = Windows.Visibility.Visible
        End If
        Mouse.OverrideCursor = Nothing
        ok = False
    End Sub

    'Pulsante Calcolo EdificioRiferimento
    Private Sub btnCalcoloErif_Click(sender As Object, e As RoutedEventArgs) Handles btnCalcoloErif.Click
        Mouse.OverrideCursor = Cursors.Wait

        DatiC = Nothing
        DatiC = New cDatiCalc
        ' The envelope step is offered as soon as ErifStep1 returns.
        CaricaTrasmittanze(Id_Procedura_Trasm)
        ErifStep1()
        btnCalcoloErif.IsEnabled = False
        btnCalcoloErif.BorderBrush = BBrusch
        lblInputXmlErif.Visibility = Windows.Visibility.Visible
        btnCalcoloInvolucroErif.Visibility = Windows.Visibility.Visible
        btnCalcoloInvolucroErif.IsEnabled = True
        btnCalcoloInvolucroErif.BorderBrush = Brushes.Red
        pb.Value = 60

        Mouse.OverrideCursor = Nothing
    End Sub

    'Pulsante Calcolo Edificio di Riferimento Standard
    Private Sub btnCalcoloErifStd_Click(sender As Object, e As RoutedEventArgs) Handles btnCalcoloErifStd.Click
        Mouse.OverrideCursor = Cursors.Wait

        ' Climate data is reloaded only when both DClimatici.pmmOn and pmmOff are above zero; with
        ' pmmOn = 0 no reload happens and the step goes straight on.
        If DClimatici.pmmOn > 0 And DClimatici.pmmOff > 0 Then
            If Not CaricaDatiClimatici(xmlDC, DClimatici.pmmOff, DClimatici.pmmOn, DClimatici.pddOff, DClimatici.pddOn, 0, 0, 0, 0) Then
                ' A failed load stops here with the button still enabled, so the step can be
                ' retried; lblErrore stays visible, so btnFine_Click also ends with CalcoloFinito
                ' False.
                CalcoloFinito = False
                lblErrore.Visibility = Windows.Visibility.Visible
                Mouse.OverrideCursor = Nothing
                Exit Sub
            End If
        End If
        DatiC = Nothing
        DatiC = New cDatiCalc
        ' The button is greyed before DML90StdStep1 runs, and the envelope step is offered as soon
        ' as it returns.
        btnCalcoloErifStd.IsEnabled = False
        btnCalcoloErifStd.BorderBrush = BBrusch
        DML90StdStep1()
        lblInputXmlStd.Visibility = Windows.Visibility.Visible
        pb.Value = 40
        btnCalcoloInvolucroSTd.Visibility = Windows.Visibility.Visible
        btnCalcoloInvolucroSTd.IsEnabled = True
        btnCalcoloInvolucroSTd.BorderBrush = Brushes.Red

        Mouse.OverrideCursor = Nothing
    End Sub

    'Pulsante Calcolo Equazione Zero
    Private Sub btnCalcoloEZero_Click(sender As Object, e As RoutedEventArgs) Handles btnCalcoloEZero.Click
        Mouse.OverrideCursor = Cursors.Wait
        ok = CalcoloEZero()
        If ok Then
            lblCalcoloZero.Visibility = Windows.Visibility.Visible
            btnCalcoloEZero.IsEnabled = False
            ' CalcoliOpzionali is called only on success here, so after a failed EZero step no
            ' later optional step is offered.
            CalcoliOpzionali()
            pb.Value = 80
        Else
            lblErrore.Visibility = Windows.Visibility.Visible
        End If
        ok = False
        Mouse.OverrideCursor = Nothing
    End Sub

    'Pulsante Calcolo Impianti Edificio di Riferimento
    Private Sub btnCalcoloImpiantiErif_Click(sender As Object, e As RoutedEventArgs) Handles btnCalcoloImpiantiErif.Click
        Mouse.OverrideCursor = Cursors.Wait
        ok = ErifStep3()
        If ok Then
            btnCalcoloImpiantiErif.IsEnabled = False
            btnCalcoloImpiantiErif.BorderBrush = BBrusch
            lblCalcoloImpiantiErifOK.Visibility = Windows.Visibility.Visible
            btnScriviXmlErif.Visibility = Windows.Visibility.Visible
            btnScriviXmlErif.IsEnabled = True
            btnScriviXmlErif.BorderBrush = Brushes.Red
            pb.Value = 97
        Else
            lblErrore.Visibility = Windows.Visibility.Visible
        End If
        ok = False
        Mouse.OverrideCursor = Nothing
    End Sub

    'Pulsante Calcolo Impianti Standard
    Private Sub btnCalcoloImpiantiStd_Click(sender As Object, e As RoutedEventArgs) Handles btnCalcoloImpiantiStd.Click
        Mouse.OverrideCursor = Cursors.Wait
        ok = DML90StdStep3()
        If ok Then
            btnCalcoloImpiantiStd.IsEnabled = False
            btnCalcoloImpiantiStd.BorderBrush = BBrusch
            lblCalcoloImpiantiOK.Visibility = Windows.Visibility.Visible
            btnCalcoloErifStd.IsEnabled = False
            btnScriviXmlStd.Visibility = Windows.Visibility.Visible
            btnScriviXmlStd.IsEnabled = True
            btnScriviXmlStd.BorderBrush = Brushes.Red
            pb.Value = 80
        Else
            lblErrore.Visibility = Windows.Visibility.Visible
        End If
        Mouse.OverrideCursor = Nothing
        ok = False
    End Sub

    'Pulsante Calcolo Involucro (Edificio di Riferimento)
    Private Sub btnCalcoloInvolucroErif_Click(sender As Object, e As RoutedEventArgs) Handles btnCalcoloInvolucroErif.Click
        Mouse.OverrideCursor = Cursors.Wait
        ok = ErifStep2()
        If ok Then
            btnCalcoloInvolucroErif.IsEnabled = False
            btnCalcoloInvolucroErif.BorderBrush = BBrusch
            lblcalcoloInvolucroErifok.Visibility = Windows.Visibility.Visible
            btnCalcoloImpiantiErif.IsEnabled = True
            btnCalcoloImpiantiErif.BorderBrush = Brushes.Red
            btnCalcoloImpiantiErif.Visibility = Windows.Visibility.Visible
            pb.Value = 96

        Else
            lblErrore.Visibility = Windows.Visibility.Visible
        End If
        ok = False
        Mouse.OverrideCursor = Nothing
    End Sub
    'Pulsante Calcolo Involucro (Edificio Standard)
    Private Sub btnCalcoloInvolucroSTd_Click(sender As Object, e As RoutedEventArgs) Handles btnCalcoloInvolucroSTd.Click
        Mouse.OverrideCursor = Cursors.Wait
        ok = DML90StdStep2()
        If ok Then
            btnCalcoloInvolucroSTd.IsEnabled = False
            btnCalcoloInvolucroSTd.BorderBrush = BBrusch
            lblcalcoloInvolucrook.Visibility = Windows.Visibility.Visible
            btnCalcoloImpiantiStd.Visibility = Windows.Visibility.Visible
            btnCalcoloImpiantiStd.IsEnabled = True
            btnCalcoloImpiantiStd.BorderBrush = Brushes.Red
            pb.Value = 70
            ' UpdateLayout runs a layout pass on the progress bar straight away, while this
            ' handler is still holding the UI thread.
            pb.UpdateLayout()
        Else
            lblErrore.Visibility = Windows.Visibility.Visible
        End If
        ok = False
        Mouse.OverrideCursor = Nothing
    End Sub
    'Pulsante Calcolo Decreto Requisiti Minimi
    Private Sub btnCalcoloRequisitiMinimi_Click(sender As Object, e As RoutedEventArgs) Handles btnCalcoloRequisitiMinimi.Click
        Mouse.OverrideCursor = Cursors.Wait
        ' Minimum requirements is the last mandatory step; on success CalcoliOpzionali offers the
        ' first optional step whose flag is on.
        ok = CalcoloDecretoRMinimi()
        If ok Then
            lblCalcoloRMOk.Visibility = Windows.Visibility.Visible
            btnCalcoloRequisitiMinimi.IsEnabled = False
            btnCalcoloRequisitiMinimi.BorderBrush = BBrusch
            CalcoliOpzionali()
            pb.Value = 70
        Else
            lblErrore.Visibility = Windows.Visibility.Visible
        End If
        ok = False
        Mouse.OverrideCursor = Nothing

    End Sub

    'Pulsante Calcolo TMedia
    Private Sub btnCalcoloTMedia_Click(sender As Object, e As RoutedEventArgs) Handles btnCalcoloTMedia.Click

        ' Outside regularPROVersion the click does nothing, and since btnCalcoloErifStd is enabled
        ' only below, the step-by-step chain cannot go past this point.
        If regularPROVersion Then
            Mouse.OverrideCursor = Cursors.Wait
            ' Transmittance is checked on the 11300 building node of xmlOUT and then
            ' cTrasmittanzaMediaEmiliaRomagna works on the first child of the project's Edifici
            ' node, in the same order as CalcoloTMediaClick and CalcoloTMediaERClick.
            VerificaTrasmittanza(XMLPointerToPath(xmlOUT, "Calcolo_11300|Edifici|Edificio"))
            cTrasmittanzaMediaEmiliaRomagna(pXmlProgetto.FindChild("Edifici").FirstChild)
            lblCalcoloTMedia.Visibility = Windows.Visibility.Visible

            btnCalcoloTMedia.IsEnabled = False
            btnCalcoloTMedia.BorderBrush = BBrusch

            btnCalcoloErifStd.IsEnabled = True
            btnCalcoloErifStd.BorderBrush = Brushes.Red

            pb.Value = 50

            Mouse.OverrideCursor = Nothing
        End If
    End Sub

    'Pulsante Controllo 11300
    Private Sub btnControllo_Click(sender As Object, e As RoutedEventArgs) Handles btnControllo.Click
        Mouse.OverrideCursor = Cursors.Wait
        ' False is passed as in avviaControllo11300, so both modes run the same check.
        ok = Controllo11300(False)
        If ok Then
            btnControllo.IsEnabled = False
            btnControllo.BorderBrush = BBrusch
            lblControlloDati.Visibility = Windows.Visibility.Visible
            btnCalcoloComune.IsEnabled = True
            btnCalcoloComune.BorderBrush = Brushes.Red
            pb.Value = 10
        Else
            lblErrore.Visibility = Windows.Visibility.Visible
        End If
        ok = False
        Mouse.OverrideCursor = Nothing
    End Sub

    Private Sub btnFine_Click(sender As Object, e As RoutedEventArgs) Handles btnFine.Click
        ' Step-by-step runs show their messages here; the background run has already shown them.
        mostraErrori()
        ' The XML memory is cleared before the window closes, whatever the outcome of the steps.
        AzzeraMemoriaXml()
        Close()

        ' Evaluated after Close returns: False if initialization never succeeded (btnInizializza
        ' still enabled) or any step showed lblErrore, True otherwise.
        If btnInizializza.IsEnabled = True Then
            CalcoloFinito = False
        ElseIf lblErrore.Visibility = Windows.Visibility.Visible Then
            CalcoloFinito = False
        Else
            CalcoloFinito = True
        End If
    End Sub

    Private Sub btnScrivi11300_Click(sender As Object, e As RoutedEventArgs) Handles btnScrivi11300.Click

        Mouse.OverrideCursor = Cursors.Wait
        CreaXMLRes()
        btnScrivi11300.IsEnabled = False
        btnScrivi11300.BorderBrush = BBrusch
        btnCalcoloTMedia.Visibility = Windows.Visibility.Visible
        lblscrittura11300OK.Visibility = Windows.Visibility.Visible
        pb.Value = 40
        ' With chkCalcolo10200 ticked, UNI 10200 output is also produced for the first building
        ' under Edifici; the automatic chain in Scrivi11300Click never does this.
        If chkCalcolo10200.IsChecked Then
            Dim xmlUnica As Chilkat.Xml = pXmlProgetto.FindChild("Edifici").FirstChild
            OutputUNI10200(pXmlProgetto, xmlUnica, False, "Edificio")
        End If


        btnCalcoloTMedia.IsEnabled = True
        btnCalcoloTMedia.BorderBrush = Brushes.Red
        Mouse.OverrideCursor = Nothing
    End Sub

    Private Sub btnScriviXmlErif_Click(sender As Object, e As RoutedEventArgs) Handles btnScriviXmlErif.Click
        Mouse.OverrideCursor = Cursors.Wait
        CreaXMLResErif()
        btnScriviXmlErif.IsEnabled = False
        btnScriviXmlErif.BorderBrush = BBrusch
        lblScriviXmlErif.Visibility = Windows.Visibility.Visible
        pb.Value = 98
        ' Writing the reference building results is what unlocks the minimum requirements step.
        btnCalcoloRequisitiMinimi.IsEnabled = True
        btnCalcoloRequisitiMinimi.BorderBrush = Brushes.Red

        Mouse.OverrideCursor = Nothing

    End Sub


    Private Sub btnScriviXmlStd_Click(sender As Object, e As RoutedEventArgs) Handles btnScriviXmlStd.Click
        Mouse.OverrideCursor = Cursors.Wait
        CreaXMLResErifstandard()
        btnScriviXmlStd.IsEnabled = False
        btnScriviXmlStd.BorderBrush = BBrusch
        lblScriviXmlSTd.Visibility = Windows.Visibility.Visible
        ' Only after the standard reference results are written is the reference building step
        ' enabled.
        btnCalcoloErif.IsEnabled = True
        btnCalcoloErif.BorderBrush = Brushes.Red
        Mouse.OverrideCursor = Nothing
        pb.Value = 90
    End Sub

    ''' <summary>
    ''' Offers at most one optional step per call, in the order EZero, APEConv, 12831, Carrier,
    ''' skipping steps whose flag is off or that were already offered. The Eseguito flag is set when
    ''' the button is enabled, not when the step runs. Example: with gCalcoloEZero off and mAPEConv
    ''' and gCalcoloInvernale on, the first call enables APEConv and the call after a successful
    ''' APEConv enables 12831.
    ''' </summary>
    Private Sub CalcoliOpzionali()

        ' The EZero, 12831 and Carrier borders are greyed first; the APEConv border is not reset
        ' here.
        btnCalcoloEZero.BorderBrush = BBrusch
        btnCalcolo12831.BorderBrush = BBrusch
        btnCalcoloCarrier.BorderBrush = BBrusch

        If Not EseguitoZero AndAlso gCalcoloEZero Then
            btnCalcoloEZero.IsEnabled = True
            btnCalcoloEZero.BorderBrush = Brushes.Red
            EseguitoZero = True
        ElseIf Not EseguitoApec AndAlso mAPEConv Then
            btnCalcoloAPEConv.IsEnabled = True
            btnCalcoloAPEConv.BorderBrush = Brushes.Red
            EseguitoApec = True
        ElseIf Not Eseguito12831 AndAlso gCalcoloInvernale Then
            btnCalcolo12831.IsEnabled = True
            btnCalcolo12831.BorderBrush = Brushes.Red
            Eseguito12831 = True
        ElseIf Not EseguitoCarrier AndAlso gCalcoloEstivo Then
            btnCalcoloCarrier.IsEnabled = True
            btnCalcoloCarrier.BorderBrush = Brushes.Red
            EseguitoCarrier = True
        End If

    End Sub

    Private Sub frmCalc_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Dim lrgFinestra As Single

        ' Base width 900 grows by 110 for each optional column shown; with gCalcoloEZero and
        ' gCalcoloEstivo on and the other two off, 900 + 110 + 110 = 1120.
        lrgFinestra = 900

        ' Create a background worker thread that posts progress report
        ' and supports cancellation
        worker = New BackgroundWorker
        ' Both must be on: BackgroundWorker throws InvalidOperationException on ReportProgress
        ' when progress reporting is off, and on CancelAsync when cancellation support is off.
        worker.WorkerReportsProgress = True
        worker.WorkerSupportsCancellation = True
        AddHandler worker.DoWork, AddressOf worker_DoWork
        AddHandler worker.RunWorkerCompleted, AddressOf worker_Stop
        AddHandler worker.ProgressChanged, AddressOf worker_ProgressChanged
        BBrusch = New SolidColorBrush(Color.FromRgb(CType(&HCC, Byte), CType(&HCC, Byte), CType(&HCC, Byte)))
        ' Only the initialization button starts red; each successful step passes the red border
        ' on.
        btnInizializza.BorderBrush = Brushes.Red
        'Apertura solo se necessario
        If gCalcoloEZero Then
            ' Columns 7 to 10 of grdMain and grdDesc follow gCalcoloEZero, mAPEConv,
            ' gCalcoloInvernale and gCalcoloEstivo in turn: width 110 shows a column, width 0
            ' hides it.
            grdMain.ColumnDefinitions(7).Width = New GridLength(110)
            grdDesc.ColumnDefinitions(7).Width = New GridLength(110)
            lrgFinestra = lrgFinestra + 110
        Else
            grdMain.ColumnDefinitions(7).Width = New GridLength(0)
            grdDesc.ColumnDefinitions(7).Width = New GridLength(0)
        End If

        If mAPEConv Then
            grdMain.ColumnDefinitions(8).Width = New GridLength(110)
            grdDesc.ColumnDefinitions(8).Width = New GridLength(110)
            lrgFinestra = lrgFinestra + 110
        Else
            grdMain.ColumnDefinitions(8).Width = New GridLength(0)
            grdDesc.ColumnDefinitions(8).Width = New GridLength(0)
        End If

        If gCalcoloInvernale Then
            grdMain.ColumnDefinitions(9).Width = New GridLength(110)
            grdDesc.ColumnDefinitions(9).Width = New GridLength(110)
            lrgFinestra = lrgFinestra + 110
        Else
            grdMain.ColumnDefinitions(9).Width = New GridLength(0)
            grdDesc.ColumnDefinitions(9).Width = New GridLength(0)
        End If

        If gCalcoloEstivo Then
            grdMain.ColumnDefinitions(10).Width = New GridLength(110)
            grdDesc.ColumnDefinitions(10).Width = New GridLength(110)
            lrgFinestra = lrgFinestra + 110
        Else
            grdMain.ColumnDefinitions(10).Width = New GridLength(0)
            grdDesc.ColumnDefinitions(10).Width = New GridLength(0)
        End If

        'Metto me larghezza finestra
        Me.btnFine.IsEnabled = True
        ' MinWidth equals Width, so the window cannot be narrowed below the columns in use.
        Me.Width = lrgFinestra
        Me.MinWidth = lrgFinestra


    End Sub

    Private Sub btnCalcoloAPEConv_Click(sender As Object, e As RoutedEventArgs) Handles btnCalcoloAPEConv.Click
        Mouse.OverrideCursor = Cursors.Wait
        ok = CalcoloAPEConvenzionale()
        If ok Then
            lblCalcoloApeConv.Visibility = Windows.Visibility.Visible
            btnCalcoloAPEConv.IsEnabled = False
            CalcoliOpzionali()
            pb.Value = 85
        Else
            lblErrore.Visibility = Windows.Visibility.Visible
        End If
        ok = False
        Mouse.OverrideCursor = Nothing
    End Sub
#Region "Background Worker"

    ''' <summary>
    ''' Runs the whole chain on the worker thread. After each stage CancellationPending is checked
    ''' first and, if set, the run ends with e.Cancel. Otherwise progress is reported and ok gates
    ''' the next stage. Optional stages run only when their flag is on; a skipped one leaves ok
    ''' unchanged, so the chain carries on.
    ''' </summary>
    Private Sub worker_DoWork(sender As Object,
          e As System.ComponentModel.DoWorkEventArgs)

        ' This method is executed on the background thread
        Dim senderAsBGW As BackgroundWorker = TryCast(sender, BackgroundWorker)

        ' ok is True on entry, left by Inizializza in btnInizializza_Click.
        avviaControllo11300()

        ' A cancellation exit skips the final ReportProgress(100) and the mostraErrori call below;
        ' worker_Stop then shows messages only if itemsMsgCalc has any.
        If worker.CancellationPending = True Then
            e.Cancel = True
            Exit Sub
        Else : senderAsBGW.ReportProgress(15)

            If ok Then
                avviaCalcoloComune()

                If worker.CancellationPending = True Then
                    e.Cancel = True
                    Exit Sub
                Else : senderAsBGW.ReportProgress(25)

                    If ok Then
                        Calcolo11300Click()

                        If worker.CancellationPending = True Then
                            e.Cancel = True
                            Exit Sub
                        Else : senderAsBGW.ReportProgress(40)
                            If ok Then
                                Scrivi11300Click()
                                senderAsBGW.ReportProgress(45)
                                CalcoloTMediaClick()
                                senderAsBGW.ReportProgress(50)
                                CalcoloTMediaERClick()
                                senderAsBGW.ReportProgress(53)
                                ' If climate data cannot be loaded, CalcoloErifStdClick sets ok to
                                ' False without requesting cancellation, so the run passes the
                                ' check below, fails the ok test and falls through to
                                ' ReportProgress(100) and mostraErrori.
                                CalcoloErifStdClick()
                                If worker.CancellationPending = True Then
                                    e.Cancel = True
                                    Exit Sub
                                Else : senderAsBGW.ReportProgress(55)
                                    If ok Then
                                        CalcoloInvolucroSTdClick()
                                        If worker.CancellationPending = True Then
                                            e.Cancel = True
                                            Exit Sub
                                        Else : senderAsBGW.ReportProgress(60)
                                            If ok Then
                                                CalcoloImpiantiStdClick()
                                                If worker.CancellationPending = True Then
                                                    e.Cancel = True
                                                    Exit Sub
                                                Else : senderAsBGW.ReportProgress(65)
                                                    If ok Then
                                                        ' ScriviXmlStdClick and CalcoloErifClick do not set
                                                        ' ok, so it still holds the result of
                                                        ' CalcoloImpiantiStdClick until
                                                        ' CalcoloInvolucroErifClick overwrites it.
                                                        ScriviXmlStdClick()
                                                        senderAsBGW.ReportProgress(70)
                                                        CalcoloErifClick()
                                                        senderAsBGW.ReportProgress(75)
                                                        CalcoloInvolucroErifClick()
                                                        If worker.CancellationPending = True Then
                                                            e.Cancel = True
                                                            Exit Sub
                                                        Else : senderAsBGW.ReportProgress(80)
                                                            If ok Then
                                                                CalcoloImpiantiErifClick()
                                                                If worker.CancellationPending = True Then
                                                                    e.Cancel = True
                                                                    Exit Sub
                                                                Else : senderAsBGW.ReportProgress(85)
                                                                    If ok Then
                                                                        ScriviXmlErifClick()
                                                                        senderAsBGW.ReportProgress(90)
                                                                        CalcoloRequisitiMinimiClick()
                                                                        If worker.CancellationPending = True Then
                                                                            e.Cancel = True
                                                                            Exit Sub
                                                                        Else : senderAsBGW.ReportProgress(95)
                                                                            If ok Then
                                                                                ' From here each optional stage runs only if its
                                                                                ' flag is on, in the same order CalcoliOpzionali
                                                                                ' offers them in step mode.
                                                                                If gCalcoloEZero Then
                                                                                    CalcoloEZeroClick()
                                                                                    If worker.CancellationPending = True Then
                                                                                        e.Cancel = True
                                                                                        Exit Sub
                                                                                    Else : senderAsBGW.ReportProgress(96)
                                                                                    End If
                                                                                End If
                                                                                If ok Then
                                                                                    If mAPEConv Then
                                                                                        CalcoloAPEConvClick()
                                                                                        If worker.CancellationPending = True Then
                                                                                            e.Cancel = True
                                                                                            Exit Sub
                                                                                        Else : senderAsBGW.ReportProgress(97)
                                                                                        End If
                                                                                    End If
                                                                                    If ok Then
                                                                                        If gCalcoloInvernale Then
                                                                                            Calcolo12831Click()
                                                                                            If worker.CancellationPending = True Then
                                                                                                e.Cancel = True
                                                                                                Exit Sub
                                                                                            Else : senderAsBGW.ReportProgress(98)
                                                                                            End If
                                                                                        End If
                                                                                        If ok Then
                                                                                            If gCalcoloEstivo Then
                                                                                                CalcoloCarrierClick()
                                                                                                If worker.CancellationPending = True Then
                                                                                                    e.Cancel = True
                                                                                                    Exit Sub
                                                                                                Else : senderAsBGW.ReportProgress(99)
                                                                                                End If
                                                                                            End If
                                                                                            If ok Then
                                                                                                ' Reached only when ok is still True after every
                                                                                                ' stage that ran.
                                                                                                cNuovoMessaggio(2, "Controllo/Calcolo OK!")
                                                                                            End If
                                                                                        End If
                                                                                    End If
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If


        ' Reached after a normal end or an ok failure, but never after a cancellation exit.
        senderAsBGW.ReportProgress(100)
        ' e.Cancel is set on every path, so RunWorkerCompleted always reports Cancelled;
        ' worker_Stop does not read it.
        e.Cancel = True

        ' mostraErrori touches controls and the mouse cursor, so it is marshalled to the UI
        ' thread, and Invoke waits for it to finish before DoWork returns.
        Dispatcher.Invoke(New Action(AddressOf mostraErrori))

    End Sub

    ''' <summary>
    ''' Runs on the UI thread after DoWork ends. With no collected messages nothing is shown,
    ''' neither lblOk nor lblErrore. Otherwise the list is shown again, replacing rather than
    ''' duplicating it since mostraErrori clears first, and ok picks the label.
    ''' </summary>
    Private Sub worker_Stop(sender As Object, e As RunWorkerCompletedEventArgs)
        If itemsMsgCalc.Count > 0 Then
            mostraErrori()
            If ok Then
                lblOk.Visibility = Windows.Visibility.Visible
            Else
                lblErrore.Visibility = Windows.Visibility.Visible
            End If
        End If
    End Sub

    Private Sub worker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs)
        '' When the thread reports progress it is raised on the main thread
        '' so it is OK to update the UI here. Here we update the progress bar
        pb.Value = e.ProgressPercentage

    End Sub

    ''' <summary>
    ''' Background form of btnControllo_Click: no UI changes, only ok and a cancellation request on
    ''' failure.
    ''' </summary>
    Private Sub avviaControllo11300()
        ok = Controllo11300(False)
        If Not ok Then
            worker.CancelAsync()
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' As in btnCalcoloComune_Click, a new cDatiCalc is created before CalcoloComune reads
    ''' pXmlProgetto.
    ''' </summary>
    Private Sub avviaCalcoloComune()
        DatiC = Nothing
        DatiC = New cDatiCalc
        ok = CalcoloComune(pXmlProgetto)
        If Not ok Then
            worker.CancelAsync()
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Does not set ok, so the next ok test still sees the result of Calcolo11300Click.
    ''' </summary>
    Private Sub Scrivi11300Click()
        CreaXMLRes()
    End Sub
    ''' <summary>
    ''' Like the manual TMedia button, this calls VerificaTrasmittanza on the
    ''' Calcolo_11300|Edifici|Edificio node of xmlOUT. That is why it runs after Scrivi11300Click.
    ''' </summary>
    Private Sub CalcoloTMediaClick()
        If regularPROVersion Then
            VerificaTrasmittanza(XMLPointerToPath(xmlOUT, "Calcolo_11300|Edifici|Edificio"))
        End If
    End Sub
    ''' <summary>
    ''' Same gate as CalcoloTMediaClick. Without regularPROVersion both are skipped and the chain
    ''' goes on, whereas in step mode the TMedia button stops the chain.
    ''' </summary>
    Private Sub CalcoloTMediaERClick()
        If regularPROVersion Then
            cTrasmittanzaMediaEmiliaRomagna(pXmlProgetto.FindChild("Edifici").FirstChild)
        End If
    End Sub
    Private Sub CalcoloErifStdClick()
        ' Mirrors btnCalcoloErifStd_Click, but a failed climate load only clears ok, without
        ' showing lblErrore or touching CalcoloFinito.
        If DClimatici.pmmOn > 0 And DClimatici.pmmOff > 0 Then
            If Not CaricaDatiClimatici(xmlDC, DClimatici.pmmOff, DClimatici.pmmOn, DClimatici.pddOff, DClimatici.pddOn, 0, 0, 0, 0) Then
                ok = False
                Exit Sub
            End If
        End If
        DatiC = Nothing
        DatiC = New cDatiCalc
        pXmlProgetto.FindChild("Edifici").FirstChild()
        DML90StdStep1()
        If Not ok Then
            worker.CancelAsync()
            Exit Sub
        End If
    End Sub

    Private Sub CalcoloInvolucroSTdClick()
        ok = DML90StdStep2()
        If Not ok Then
            worker.CancelAsync()
            Exit Sub
        End If

    End Sub

    Private Sub CalcoloImpiantiStdClick()
        ok = DML90StdStep3()
        If Not ok Then
            worker.CancelAsync()
            Exit Sub
        End If

    End Sub


    Private Sub ScriviXmlStdClick()
        CreaXMLResErifstandard()
    End Sub

    ''' <summary>
    ''' Like btnCalcoloErif_Click, it neither sets ok nor requests cancellation.
    ''' </summary>
    Private Sub CalcoloErifClick()
        DatiC = Nothing
        DatiC = New cDatiCalc

        CaricaTrasmittanze(Id_Procedura_Trasm)
        ErifStep1()
    End Sub

    Private Sub CalcoloInvolucroErifClick()
        ok = ErifStep2()

        If Not ok Then
            worker.CancelAsync()
            Exit Sub
        End If

    End Sub

    Private Sub CalcoloImpiantiErifClick()
        ok = ErifStep3()
        If Not ok Then
            worker.CancelAsync()
            Exit Sub
        End If

    End Sub

    Private Sub ScriviXmlErifClick()
        CreaXMLResErif()
    End Sub
    Private Sub CalcoloRequisitiMinimiClick()
        ok = CalcoloDecretoRMinimi()
        If Not ok Then
            worker.CancelAsync()
            Exit Sub
        End If
    End Sub

    Private Sub CalcoloEZeroClick()
        ok = CalcoloEZero()
        If Not ok Then
            worker.CancelAsync()
            Exit Sub
        End If
    End Sub

    Private Sub CalcoloAPEConvClick()
        ok = CalcoloAPEConvenzionale()
        If Not ok Then
            worker.CancelAsync()
            Exit Sub
        End If
    End Sub


    ''' <summary>
    ''' On failure the 12831 result document is cleared as well as cancellation being requested.
    ''' </summary>
    Private Sub Calcolo12831Click()
        ok = Calcolo12831(False)
        If Not ok Then
            worker.CancelAsync()
            xml12831.Clear()
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Reloads the summer tables just as btnCalcoloCarrier_Click does; on failure the project's
    ''' Carrier output is cleared too.
    ''' </summary>
    Private Sub CalcoloCarrierClick()
        xmlCarrier.Clear()
        xmlCarrier.LoadXmlFile(PercorsoTabelle + "\Tabelle_estivo.xml")
        xmlCarrier.UnzipTree()
        ok = CalcoloCarrier()
        If Not ok Then
            worker.CancelAsync()
            xmlCarrierPrj.Clear()
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds ucMsg from itemsMsgCalc; clearing first means repeated calls replace the list
    ''' rather than add to it. It also re-enables btnFine, which is disabled while the background
    ''' run is going, and resets the wait cursor, so it must run on the UI thread. With an empty
    ''' list it only does these last two things.
    ''' </summary>
    Private Sub mostraErrori()
        'Visualizzo eventuali errori
        ucMsg.CancellaMessaggi()
        For i = 0 To itemsMsgCalc.Count - 1 Step 1
            ucMsg.NuovoMessaggio(itemsMsgCalc.Item(i).tipo, itemsMsgCalc.Item(i).Descrizione)
        Next
        btnFine.IsEnabled = True
        Mouse.OverrideCursor = Nothing

    End Sub
#End Region

    Private Sub frmCalc_Unloaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        Me.Close()
        Me.Close()

    End Sub

    Private Sub frmCalc_Closed(sender As Object, e As EventArgs) Handles Me.Closed

    End Sub

    Private Sub frmCalc_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

    End Sub

    Private Sub btnFine_ContextMenuClosing(sender As Object, e As ContextMenuEventArgs) Handles btnFine.ContextMenuClosing

    End Sub
End Class
