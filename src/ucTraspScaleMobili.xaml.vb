' Lets the user enter and edit the data for an escalator or moving walkway and stores it in the
' Chilkat XML node held in xmlElem. On Loaded, the control fills both combos, applies default
' values and, when xmlElem is set, copies the node's children into the fields. Salva calls
' Applica, which runs ValidateForm to collect messages and highlight bad fields. Only when no
' error was found does SalvaXMLScala replace the node's children with the current field values.
' Combo selections are stored as index + 1 codes, and the thousandths share FC is stored as a
' fraction, so each load and save has to convert both ways.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class ucTraspScaleMobili

    ''' <summary>
    ''' Node that is read on load and written on save. When it is Nothing at load time the form
    ''' opens with defaults only, but it must be set before Salva, because SalvaXMLScala uses it
    ''' without a check.
    ''' </summary>
    Public xmlElem As Chilkat.Xml

    ''' <summary>
    ''' The combos are filled before resettaDati so that its SelectedIndex = -1 applies to populated
    ''' lists. caricaDati runs last, so a node with no children leaves the defaults in place.
    ''' </summary>
    Private Sub ucTraspScaleMobili_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
 
        'Inserimento indici in combo
        popolaCombo()
        'Azzeramento dati
        resettaDati()

        'Se scaling in modifica
        If xmlElem IsNot Nothing Then

            'Caricamento dati
            caricaDati()

        End If

    End Sub

    Private Sub cboCategoria_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboCategoria.SelectionChanged

        ' Index -1, as set by resettaDati, matches no case, so the enabled state of
        ' cboTipoImpianto is left as it was.
        Select Case cboCategoria.SelectedIndex

            Case 0, 1

                cboTipoImpianto.IsEnabled = True

            Case 2

                cboTipoImpianto.IsEnabled = False
                ' Index 2 is the horizontal walkway type, the only plant type that fits the third
                ' category, so the user cannot pick another one.
                cboTipoImpianto.SelectedIndex = 2

        End Select

    End Sub

    ''' <summary>
    ''' Only an explicit True from ShowDialog copies ValoreP into the field; a cancelled or closed
    ''' dialog returns False or Nothing and leaves the field unchanged. N02 gives two decimals with
    ''' group separators.
    ''' </summary>
    Private Sub btnProspetto11_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnProspetto11.Click

        'Allocazione form
        Dim frm As New frmProspettoNew
        'Nome del file da ricercare
        frm.NomeFile = "11300-6_Prospetto_11.htm"
        'Dimensionameno form
        frm.dimensionaFrm()

        'Visualizzazione form
        Dim ris As Nullable(Of Boolean) = frm.ShowDialog()

        'Se l'utente ha valorizato i dati correttamente
        If ris.HasValue AndAlso ris.Value Then

            'Assegnazione a txt
            txtNumPasseggeri.Text = mGlobalFunctions.LoadNum(frm.ValoreP).ToString("N02")

        End If


    End Sub

    ''' <summary>
    ''' Same flow as btnProspetto11_Click, but the chosen value goes to the no-load power field
    ''' instead of the passenger count.
    ''' </summary>
    Private Sub btnProspetto12_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnProspetto12.Click

        'Allocazione form
        Dim frm As New frmProspettoNew
        'Nome del file da ricercare
        frm.NomeFile = "11300-6_Prospetto_12.htm"
        'Dimensionameno form
        frm.dimensionaFrm()

        'Visualizzazione form
        Dim ris As Nullable(Of Boolean) = frm.ShowDialog()

        'Se l'utente ha valorizato i dati correttamente
        If ris.HasValue AndAlso ris.Value Then

            'Assegnazione a txt
            txtWSC.Text = mGlobalFunctions.LoadNum(frm.ValoreP).ToString("N02")

        End If


    End Sub

    Private Sub cboTipoImpianto_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboTipoImpianto.SelectionChanged

    End Sub

    ''' <summary>
    ''' Text-input filter. Digits pass through, a dot or comma is swapped for the machine separator,
    ''' and anything else (letters, minus sign, spaces) is swallowed by setting Handled.
    ''' </summary>
    Private Sub NumericText_Validate(ByVal sender As System.Object, ByVal e As System.Windows.Input.TextCompositionEventArgs)

        ' Char.IsNumber accepts any Unicode numeric character, not only 0-9.
        If Char.IsNumber(e.Text, 0) Then

            'Se è un numero non faccio nulla
            e.Handled = False

        ElseIf e.Text = "." Or e.Text = "," Then

            'Se punto o virgola forzo separatore decimale della macchina
            Dim txt As TextBox = DirectCast(sender, TextBox)
            ' The machine separator is entered at the caret in place of the typed one.
            txt.SelectedText = separatoreDecimale
            ' Setting SelectedText leaves the inserted separator selected, so the caret is moved
            ' to its end to clear the selection and keep typing after it.
            txt.CaretIndex = txt.SelectionStart + txt.SelectionLength
            ' Handled stops the typed dot or comma itself from also being inserted.
            e.Handled = True

        Else

            'In tutti gli altri casi il dato NON viene preso in considerazione
            e.Handled = True

        End If

    End Sub

    ''' <summary>
    ''' The position of each item is its code: the saved Codice is SelectedIndex + 1, so reordering
    ''' these lists changes the meaning of stored data.
    ''' </summary>
    Private Sub popolaCombo()

        Dim cbo As ComboBox

        'Categoria
        cbo = cboCategoria
        With cbo
            ' Clearing first keeps the lists from doubling if Loaded fires more than once.
            .Items.Clear()
            .Items.Add("Scala mobile") '1
            .Items.Add("Marciapiede mobile inclinato") '2
            .Items.Add("Marciapiede mobile orizzontale") '3
        End With

        'Tipo impianto
        cbo = cboTipoImpianto
        With cbo
            .Items.Clear()
            .Items.Add("Impianto inclinato con funzionamento in salita") '1
            .Items.Add("Impianto inclinato con funzionamento in discesa") '2
            .Items.Add("Marciapiede mobile orizzontale") '3
        End With

    End Sub

    Private Sub resettaDati()

        ' Defaults: a non-leap year of days per month, no combo selection, empty numeric fields,
        ' and a full share of 1000 thousandths.
        txtDescrizione.Text = ""

        'Giorni
        txtGiorniGen.Text = "31"
        ' The integer is converted to text implicitly, just as the quoted "31" above is stored as
        ' text.
        txtGiorniFeb.Text = 28
        txtGiorniMar.Text = 31
        txtGiorniApr.Text = 30
        txtGiorniMag.Text = 31
        txtGiorniGiu.Text = 30
        txtGiorniLug.Text = 31
        txtGiorniAgo.Text = 31
        txtGiorniSet.Text = 30
        txtGiorniOtt.Text = 31
        txtGiorniNov.Text = 30
        txtGiorniDic.Text = 31

        'Dati
        cboCategoria.SelectedIndex = -1
        cboTipoImpianto.SelectedIndex = -1
        txtNumPasseggeri.Text = ""
        txtTbv.Text = ""
        txtTav.Text = ""
        txtTAuto.Text = ""
        txtTAttesa.Text = ""
        txtVelocita.Text = ""
        txtWSC.Text = ""
        txtAlfa.Text = ""
        txtH.Text = ""
        txtL.Text = ""
        txtEAltri.Text = ""

        ' 1000 thousandths is saved as FC = 1 by SalvaXMLScala.
        txtFc.Text = "1000"

    End Sub

    ''' <summary>
    ''' Copies the node's values into the fields. A node with no children is skipped, so the
    ''' defaults from resettaDati stay visible.
    ''' </summary>
    Private Sub caricaDati()

        'Carico i valori dato XML
        If xmlElem IsNot Nothing AndAlso xmlElem.NumChildren <> 0 Then

            'Array per il salvataggio
            Dim arrayGG(12) As Double

            txtDescrizione.Text = mFunctionXml.XMLValueFromPath(xmlElem, "Descrizione")

            'Giorni
            mFunctionXml.XMLIncrementArrayByAttributes12(arrayGG, xmlElem.FindChild("Numero_Giorni"))
            txtGiorniGen.Text = arrayGG(0).ToString
            txtGiorniFeb.Text = arrayGG(1).ToString
            txtGiorniMar.Text = arrayGG(2).ToString
            txtGiorniApr.Text = arrayGG(3).ToString
            txtGiorniMag.Text = arrayGG(4).ToString
            txtGiorniGiu.Text = arrayGG(5).ToString
            txtGiorniLug.Text = arrayGG(6).ToString
            txtGiorniAgo.Text = arrayGG(7).ToString
            txtGiorniSet.Text = arrayGG(8).ToString
            txtGiorniOtt.Text = arrayGG(9).ToString
            txtGiorniNov.Text = arrayGG(10).ToString
            txtGiorniDic.Text = arrayGG(11).ToString

            ' The stored code is one more than the combo index: Codice 3 gives index 2. Setting it
            ' raises cboCategoria_SelectionChanged, which for index 2 disables cboTipoImpianto and
            ' forces its index.
            cboCategoria.SelectedIndex = mGlobalFunctions.LoadNum( _
                                        mFunctionXml.XMLValueFromPath(xmlElem, "Categoria|Codice")) - 1
            txtNumPasseggeri.Text = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElem, "Numero_Passeggeri")).ToString
            ' Waiting and auto-start times are shown as stored, without rounding; the other times
            ' keep two decimals.
            txtTAttesa.Text = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElem, "Tempo_Attesa")).ToString
            txtTAuto.Text = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElem, "Tempo_Auto")).ToString
            txtTbv.Text = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElem, "Tempo_BV")).ToString("N02")
            txtTav.Text = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElem, "Tempo_AV")).ToString("N02")
            txtVelocita.Text = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElem, "Velocita")).ToString("N02")
            txtWSC.Text = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElem, "WCSC")).ToString("N02")
            txtAlfa.Text = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElem, "Alfa")).ToString("N02")
            txtH.Text = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElem, "Altezza")).ToString("N02")
            txtL.Text = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElem, "Lunghezza")).ToString("N02")
            ' This runs after the category is set, so the stored plant type overrides any index
            ' forced by cboCategoria_SelectionChanged.
            cboTipoImpianto.SelectedIndex = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElem, "Tipo_Impianto|Codice")) - 1
            ' F2 gives two decimals without group separators, unlike the N02 used above.
            txtEAltri.Text = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElem, "Altri_Sistemi")).ToString("F2")

            ' FC is stored as a fraction and shown in thousandths, for example 0.25 is shown as
            ' 250.
            txtFc.Text = (mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElem, "FC")) * 1000).ToString

        End If

    End Sub

    ''' <summary>
    ''' When the speed is exactly 0.5, the no-load power is computed and locked. At any other speed
    ''' the user types it. It is called only from ValidateForm, so the computed value is refreshed
    ''' at validation time.
    ''' </summary>
    Private Sub ControlloCalcoloWCsc()

        'Se velocità 0,50 (0 default) posso abilitare calcolo WCsc
        If mGlobalFunctions.LoadNum(txtVelocita.Text) = 0.5 Then

            txtWSC.IsEnabled = False

            'Valorizzo WCsc in base a categoria
            If cboCategoria.SelectedIndex < 2 Then 'scala o marc.inclinato

                ' The second argument is the category code (index + 1). An unselected category
                ' (-1) also takes this branch, with code 0.
                txtWSC.Text = mTrasporto.CalcoloWcsc(mGlobalFunctions.LoadNum(txtH.Text), cboCategoria.SelectedIndex + 1)

            Else ' marc.orizz

                ' The horizontal walkway uses the length instead of the height.
                txtWSC.Text = mTrasporto.CalcoloWcsc(mGlobalFunctions.LoadNum(txtL.Text), cboCategoria.SelectedIndex + 1)
            End If

        Else 'Per tutti gli altri casi posso modificare manualmente il dato

            txtWSC.IsEnabled = True

        End If

    End Sub

    ''' <summary>
    ''' Returns True when at least one error was found, so True means the data is invalid. Every
    ''' check runs, so all messages and highlights appear together. It also has side effects: an
    ''' empty share is set to 1000 and the no-load power may be recomputed.
    ''' </summary>
    Private Function ValidateForm() As Boolean

        'Memorizzo se ci sono errori
        Dim error1 As Boolean = False

        'Azzero i messaggi da visualizzare
        mVariabili.ucMsg.CancellaMessaggi()

        'Backgroung dei txt reimpostato
        txtDescrizione.Background = Brushes.White
        txtNumPasseggeri.Background = Brushes.White
        txtTAttesa.Background = Brushes.White
        txtTAuto.Background = Brushes.White
        txtTbv.Background = Brushes.White
        txtTav.Background = Brushes.White
        txtVelocita.Background = Brushes.White
        txtWSC.Background = Brushes.White
        txtAlfa.Background = Brushes.White
        txtH.Background = Brushes.White
        txtL.Background = Brushes.White
        txtFc.Background = Brushes.White

        txtGiorniGen.Background = Brushes.White
        txtGiorniFeb.Background = Brushes.White
        txtGiorniMar.Background = Brushes.White
        txtGiorniApr.Background = Brushes.White
        txtGiorniMag.Background = Brushes.White
        txtGiorniGiu.Background = Brushes.White
        txtGiorniLug.Background = Brushes.White
        txtGiorniAgo.Background = Brushes.White
        txtGiorniSet.Background = Brushes.White
        txtGiorniOtt.Background = Brushes.White
        txtGiorniNov.Background = Brushes.White
        txtGiorniDic.Background = Brushes.White

        ' Restores the normal grey border. ClearValue removes the local thickness of 4 set on
        ' error, so the control's default thickness applies again.
        cboTipoImpianto.BorderBrush = New SolidColorBrush(Color.FromArgb(255, 172, 172, 172))
        cboTipoImpianto.ClearValue(Control.BorderThicknessProperty)
        cboCategoria.BorderBrush = New SolidColorBrush(Color.FromArgb(255, 172, 172, 172))
        cboCategoria.ClearValue(Control.BorderThicknessProperty)

        ' Case-insensitive comparison under Option Compare Text. Trim treats a description of
        ' spaces only as empty.
        If Trim(txtDescrizione.Text) = "" Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire la Descrizione!")
            txtDescrizione.Background = Brushes.Salmon
            error1 = True
        End If

        If cboTipoImpianto.SelectedIndex = -1 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare il Tipo di impianto!")
            cboTipoImpianto.BorderBrush = Brushes.Salmon
            cboTipoImpianto.BorderThickness = New Thickness(4)
            error1 = True
        End If

        If cboCategoria.SelectedIndex = -1 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare la Categoria d'uso!")
            cboCategoria.BorderBrush = Brushes.Salmon
            cboCategoria.BorderThickness = New Thickness(4)
            error1 = True
        End If

        ' The value is held as Single, so very large inputs lose precision before the range
        ' checks.
        Dim valore As Single = LoadNum(txtNumPasseggeri.Text)
        If valore <= 0 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Numero di passeggeri al giorno!")
            txtNumPasseggeri.Background = Brushes.Salmon
            error1 = True
        End If

        ' Each daily time must lie between 0 and 24 hours inclusive.
        valore = LoadNum(txtTAttesa.Text)
        If valore < 0 Or valore > 24 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Tempo giornaliero trascorso dall'impianto nella condizione di attesa!")
            txtTAttesa.Background = Brushes.Salmon
            error1 = True
        End If

        valore = LoadNum(txtTAuto.Text)
        If valore < 0 Or valore > 24 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Tempo giornaliero trascorso dall'impianto nella condizione di avviamento automatico!")
            txtTAuto.Background = Brushes.Salmon
            error1 = True
        End If

        valore = LoadNum(txtTbv.Text)
        If valore < 0 Or valore > 24 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Tempo giornaliero trascorso dall'impianto nella condizione operativa di moto a bassa velocità!")
            txtTbv.Background = Brushes.Salmon
            error1 = True
        End If

        valore = LoadNum(txtTav.Text)
        If valore < 0 Or valore > 24 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Tempo giornaliero trascorso dall'impianto a velocità nominale!")
            txtTav.Background = Brushes.Salmon
            error1 = True
        End If

        'Controllo tempo totale

        If Not error1 Then
            If LoadNum(txtTAttesa.Text) + LoadNum(txtTAuto.Text) + LoadNum(txtTbv.Text) + LoadNum(txtTav.Text) > 24 Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Attenzione: la somma dei tempi inseriti supera le 24 ore!")
                error1 = True
            End If
        End If

        valore = LoadNum(txtVelocita.Text)
        ' The speed must be above 0 and below 999999.
        If valore <= 0 Or valore >= 999999 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Velocità!")
            txtVelocita.Background = Brushes.Salmon
            error1 = True
        End If

        ' At 0.5 the power is computed by ControlloCalcoloWCsc, so the manual range check is
        ' skipped.
        If LoadNum(txtVelocita.Text) <> 0.5 Then 'Non eseguo il controllo se 0,5

            valore = LoadNum(txtWSC.Text)
            If valore <= 0 Or valore >= 999999 Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Potenza in condizione operativa senza carico!")
                txtWSC.Background = Brushes.Salmon
                error1 = True
            End If

        End If

        valore = LoadNum(txtAlfa.Text)
        ' The angle must be strictly between 0 and 90 degrees.
        If valore <= 0 Or valore >= 90 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per l' Angolo di inclinazione!")
            txtAlfa.Background = Brushes.Salmon
            error1 = True
        End If

        valore = LoadNum(txtH.Text)
        If valore <= 0 Or valore >= 999999 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Dislivello!")
            txtH.Background = Brushes.Salmon
            error1 = True
        End If

        valore = LoadNum(txtL.Text)
        If valore <= 0 Or valore >= 999999 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Lunghezza del marciapiede orizzontale!")
            txtL.Background = Brushes.Salmon
            error1 = True
        End If

        valore = LoadNum(txtFc.Text)
        ' A share of zero or less, including an empty field, is not an error; it is reset to the
        ' full share of 1000. The valid range is therefore 1 to 1000 after defaulting.
        If valore <= 0 Then
            'Se lasciato vuoto = 1 (1000 x mille)
            txtFc.Text = "1000"
        ElseIf valore > 1000 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Quota millesimale!")
            txtFc.Background = Brushes.Salmon
            error1 = True
        End If

        'Controllo velocità e WCSC
        ControlloCalcoloWCsc()

        ' Days per month are checked only when everything else is valid. Each month must lie
        ' between 0 and GGMese of the same index, where 0 is January and 11 is December.
        If error1 = False Then

            'Controllo occupazione mesi
            If LoadNum(txtGiorniGen.Text) < 0 Or LoadNum(txtGiorniGen.Text) > GGMese(0) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Gennaio!")
                txtGiorniGen.Background = Brushes.Salmon
                error1 = True
            End If

            If LoadNum(txtGiorniFeb.Text) < 0 Or LoadNum(txtGiorniFeb.Text) > GGMese(1) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Febbraio!")
                txtGiorniFeb.Background = Brushes.Salmon
                error1 = True
            End If

            If LoadNum(txtGiorniMar.Text) < 0 Or LoadNum(txtGiorniMar.Text) > GGMese(2) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Marzo!")
                txtGiorniMar.Background = Brushes.Salmon
                error1 = True
            End If

            If LoadNum(txtGiorniApr.Text) < 0 Or LoadNum(txtGiorniApr.Text) > GGMese(3) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Aprile!")
                txtGiorniApr.Background = Brushes.Salmon
                error1 = True
            End If

            If LoadNum(txtGiorniMag.Text) < 0 Or LoadNum(txtGiorniMag.Text) > GGMese(4) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Maggio!")
                txtGiorniMag.Background = Brushes.Salmon
                error1 = True
            End If

            If LoadNum(txtGiorniGiu.Text) < 0 Or LoadNum(txtGiorniGiu.Text) > GGMese(5) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Giugno!")
                txtGiorniGiu.Background = Brushes.Salmon
                error1 = True
            End If

            If LoadNum(txtGiorniLug.Text) < 0 Or LoadNum(txtGiorniLug.Text) > GGMese(6) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Luglio!")
                txtGiorniLug.Background = Brushes.Salmon
                error1 = True
            End If

            If LoadNum(txtGiorniAgo.Text) < 0 Or LoadNum(txtGiorniAgo.Text) > GGMese(7) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Agosto!")
                txtGiorniAgo.Background = Brushes.Salmon
                error1 = True
            End If

            If LoadNum(txtGiorniSet.Text) < 0 Or LoadNum(txtGiorniSet.Text) > GGMese(8) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Settembre!")
                txtGiorniSet.Background = Brushes.Salmon
                error1 = True
            End If

            If LoadNum(txtGiorniOtt.Text) < 0 Or LoadNum(txtGiorniOtt.Text) > GGMese(9) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Ottobre!")
                txtGiorniOtt.Background = Brushes.Salmon
                error1 = True
            End If

            If LoadNum(txtGiorniNov.Text) < 0 Or LoadNum(txtGiorniNov.Text) > GGMese(10) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Novembre!")
                txtGiorniNov.Background = Brushes.Salmon
                error1 = True
            End If

            If LoadNum(txtGiorniDic.Text) < 0 Or LoadNum(txtGiorniDic.Text) > GGMese(11) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Dicembre!")
                txtGiorniDic.Background = Brushes.Salmon
                error1 = True
            End If

        End If

        'Esito del controllo
        Return error1

    End Function

    ''' <summary>
    ''' Expects validation to have passed and xmlElem to be set. It rewrites the node from scratch
    ''' in the same layout that caricaDati reads.
    ''' </summary>
    Private Sub SalvaXMLScala()

        'Utilizzo un array temporaneo
        Dim arrayGG(12) As Double

        'Se il nodo root aveva già dei figli, li cancello
        If xmlElem.NumChildren > 0 Then
            ' Old children are removed so that saving replaces the data rather than adding a
            ' second copy of each child.
            xmlElem.RemoveAllChildren()
        End If

        xmlElem.NewChild("Descrizione", txtDescrizione.Text)

        ' The twelve month values go in slots 0 to 11, matching the order read back in caricaDati.
        arrayGG(0) = mGlobalFunctions.LoadNum(txtGiorniGen.Text)
        arrayGG(1) = mGlobalFunctions.LoadNum(txtGiorniFeb.Text)
        arrayGG(2) = mGlobalFunctions.LoadNum(txtGiorniMar.Text)
        arrayGG(3) = mGlobalFunctions.LoadNum(txtGiorniApr.Text)
        arrayGG(4) = mGlobalFunctions.LoadNum(txtGiorniMag.Text)
        arrayGG(5) = mGlobalFunctions.LoadNum(txtGiorniGiu.Text)
        arrayGG(6) = mGlobalFunctions.LoadNum(txtGiorniLug.Text)
        arrayGG(7) = mGlobalFunctions.LoadNum(txtGiorniAgo.Text)
        arrayGG(8) = mGlobalFunctions.LoadNum(txtGiorniSet.Text)
        arrayGG(9) = mGlobalFunctions.LoadNum(txtGiorniOtt.Text)
        arrayGG(10) = mGlobalFunctions.LoadNum(txtGiorniNov.Text)
        arrayGG(11) = mGlobalFunctions.LoadNum(txtGiorniDic.Text)

        mFunctionXml.XMLSaveArray12N(xmlElem, "Numero_Giorni", arrayGG)

        Dim nodo As Chilkat.Xml

        nodo = xmlElem.NewChild("Categoria", "")
        ' The code is stored as index + 1 and caricaDati subtracts 1. The visible text is stored
        ' alongside it.
        nodo.NewChild("Codice", cboCategoria.SelectedIndex + 1)
        nodo.NewChild("Descrizione", cboCategoria.Text)

        ' The values are written as the text in the fields, passed through ReplaceComma, and read
        ' back with LoadNum.
        xmlElem.NewChild("Numero_Passeggeri", mFunctionXml.ReplaceComma(txtNumPasseggeri.Text))
        xmlElem.NewChild("Tempo_Attesa", mFunctionXml.ReplaceComma(txtTAttesa.Text))
        xmlElem.NewChild("Tempo_Auto", mFunctionXml.ReplaceComma(txtTAuto.Text))
        xmlElem.NewChild("Tempo_BV", mFunctionXml.ReplaceComma(txtTbv.Text))
        xmlElem.NewChild("Tempo_AV", mFunctionXml.ReplaceComma(txtTav.Text))
        xmlElem.NewChild("Velocita", mFunctionXml.ReplaceComma(txtVelocita.Text))
        xmlElem.NewChild("WCSC", mFunctionXml.ReplaceComma(txtWSC.Text))
        xmlElem.NewChild("Alfa", mFunctionXml.ReplaceComma(txtAlfa.Text))
        xmlElem.NewChild("Altezza", mFunctionXml.ReplaceComma(txtH.Text))
        xmlElem.NewChild("Lunghezza", mFunctionXml.ReplaceComma(txtL.Text))

        nodo = xmlElem.NewChild("Tipo_Impianto", "")
        nodo.NewChild("Codice", cboTipoImpianto.SelectedIndex + 1)
        nodo.NewChild("Descrizione", cboTipoImpianto.Text)

        xmlElem.NewChild("Altri_Sistemi", mFunctionXml.ReplaceComma(txtEAltri.Text))

        ' The thousandths are turned back into a fraction, for example 250 becomes 0.25. ToString
        ' depends on the current culture, so the result goes through ReplaceComma like the other
        ' numbers.
        xmlElem.NewChild("FC", mFunctionXml.ReplaceComma((mGlobalFunctions.LoadNum(txtFc.Text) / 1000).ToString))

    End Sub

    ''' <summary>
    ''' Public entry point for saving. The node is changed only when the form is valid; otherwise it
    ''' keeps its previous content and the errors stay shown.
    ''' </summary>
    Public Sub Salva()

        'Eseguo il salvataggio solo se non ci sono errori di compilazione
        If Applica() Then

            Call SalvaXMLScala()

        End If

    End Sub

    Public Function Applica() As Boolean

        Dim ret As Boolean = False

        'Se la validazione ha rilevato degli errori, esco
        If Not (ValidateForm()) Then ret = True

        Return ret

    End Function

    ''' <summary>
    ''' Restores the default values in the fields without touching xmlElem.
    ''' </summary>
    Public Sub Azzera()

        Call resettaDati()

    End Sub

End Class
