' Event handlers for a WPF user control that gathers pipe-distribution inputs. The pipe-position
' combo drives the grid layout, the default recovery percentage, the default ground conductivity
' and the contents of the pipe-type combo. The pipe-type combo then sets SceltaTubazione and
' decides whether the layer count and figure button can be used, so the position must be chosen
' before the type. Buttons open frmProspettoNew on a named table or figure, and the modal ones
' copy the returned number into a text box. Option Compare Text makes string comparisons in this
' file case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Partial Public Class ucAppendiceA
    Inherits System.Windows.Controls.UserControl

    Private Const INTERNO As String = "Interno"
    Private Const ESTERNO As String = "Esterno"

    Public provenienza As Integer
    Public modFunzionamento As MODALITA_FUNZIONAMENTO
    ''' <summary>
    ''' Set by the position handler: ESTERNO for positions 2, 3 and 5, INTERNO for every other
    ''' position.
    ''' </summary>
    Private IntEst As String
    ''' <summary>
    ''' Zero means no pipe type is selected; otherwise it holds one of the type constants mapped
    ''' from cboTipoTubazioni.
    ''' </summary>
    Private SceltaTubazione As Integer



    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub ucAppendiceA_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Loaded can fire again when the control re-enters the visual tree, and each time it
        ' replaces appA with a fresh object. ReDim kappa(11) gives twelve elements, indices 0 to
        ' 11.
        appA = New mDistribuzione.AppendiceA()
        appA.tAmbiente = New List(Of Single)
        ReDim appA.calcTrasm.kappa(11)
    End Sub

    Private Sub cboPosTubazioni_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboPosTubazioni.SelectionChanged
        ' Rows 2 and 3 are restored and grdPT row 2 is hidden before the Select, so every
        ' selection starts from the same layout. The Select then decides row 4 and grdPT row 2.
        grdAppA.RowDefinitions(2).Height = GridLength.Auto
        grdAppA.RowDefinitions(3).Height = GridLength.Auto
        grdPT.RowDefinitions(2).Height = New GridLength(0)
        ' The recovery percentage and checkbox are reset first, then overwritten per position. For
        ' example, position 0 gives 100, positions 1 and 4 give 95, position 2 gives 5, and the
        ' rest give 0.
        txtPercentualeRec.Value = 0
        chkRecupero.IsChecked = False
        Select Case cboPosTubazioni.SelectedIndex
            Case 0
                grdAppA.RowDefinitions(4).Height = New GridLength(0)
                txtPercentualeRec.Value = 100
            Case 1, 4
                grdAppA.RowDefinitions(4).Height = New GridLength(0)
                txtPercentualeRec.Value = 95
            Case 6, 7
                grdAppA.RowDefinitions(4).Height = GridLength.Auto
                txtPercentualeRec.Value = 0
            Case 9
                grdAppA.RowDefinitions(4).Height = New GridLength(0)
                grdPT.RowDefinitions(2).Height = GridLength.Auto
                txtPercentualeRec.Value = 0
            Case 2
                grdAppA.RowDefinitions(4).Height = New GridLength(0)
                txtPercentualeRec.Value = 5
            Case 3, 5, 8
                grdAppA.RowDefinitions(4).Height = New GridLength(0)
                txtPercentualeRec.Value = 0
            ' With no selection (-1), row 4 keeps its previous height.
            Case Else
        End Select

        If cboPosTubazioni.SelectedIndex = 8 Then
            btnLambdaG.Visibility = Visibility.Visible
        Else
            btnLambdaG.Visibility = Visibility.Collapsed
        End If

        ' This call runs before the loop that copies gArrayTipoTubazioni into cboTipoTubazioni.
        ' The array is read from 0 to UBound inclusive.
        Call CambiaArrayTipoTubazione(cboPosTubazioni.SelectedIndex)

        ' Clearing the items drops any current type selection, which sends cboTipoTubazioni
        ' through its -1 case and resets SceltaTubazione to 0.
        cboTipoTubazioni.Items.Clear()
        For i = 0 To UBound(gArrayTipoTubazioni)
            cboTipoTubazioni.Items.Add(gArrayTipoTubazioni(i))
        Next

        ' The layer controls stay disabled until a pipe type is picked in
        ' cboTipoTubazioni_SelectionChanged.
        txtNumStrati.IsEnabled = False
        btnFigure.IsEnabled = False
        grdLambdZ.Visibility = Visibility.Collapsed
        grdTabellaStrati.Visibility = Visibility.Collapsed

        If cboPosTubazioni.SelectedIndex = 2 Or cboPosTubazioni.SelectedIndex = 3 Or cboPosTubazioni.SelectedIndex = 5 Then
            grdTrasmittanza.Visibility = Visibility.Visible
        End If

        If cboPosTubazioni.SelectedIndex = 2 Or cboPosTubazioni.SelectedIndex = 3 Or cboPosTubazioni.SelectedIndex = 5 Then
            IntEst = ESTERNO
        Else
            IntEst = INTERNO
        End If

        ' The default conductivity is written only when the origin combo is at index 0. It is 2.0
        ' for position 8 and 0.7 otherwise, so a value the user typed under index 1 is kept.
        If cboPosTubazioni.SelectedIndex = 8 Then
            If cboOrigineDatiLambdaG.SelectedIndex = 0 Then
                txtLambdaG.Text = "2.0"
            End If
        Else
            If cboOrigineDatiLambdaG.SelectedIndex = 0 Then
                txtLambdaG.Text = 0.7.ToString("N01")
            End If
        End If

    End Sub

    Private Sub chkRecupero_Checked(sender As Object, e As RoutedEventArgs) Handles chkRecupero.Checked

    End Sub

    Private Sub chkRecupero_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkRecupero.Unchecked

    End Sub

    Private Sub btnProspetto7_Click(sender As Object, e As RoutedEventArgs) Handles btnProspetto7.Click

        'Prospetto 7

        Dim frm As New frmProspettoNew()
        Dim Result As Boolean?
        Dim vet() As String

        frm.NomeFile = "11300-1_Prospetto_7.htm"
        frm.dimensionaFrm()
        Result = frm.ShowDialog()

        If Result Then
            ' ValoreP may hold several fields separated by "?mci?". Only the first field is parsed
            ' and shown with two decimals.
            vet = frm.ValoreP.Split(New String() {"?mci?"}, StringSplitOptions.None)

            Me.txtBtrx.Text = LoadNum(vet(0)).ToString("N02")
        End If

    End Sub

    Private Sub cboOrigineDatiTrasmittanza_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDatiTrasmittanza.SelectionChanged
        RidimensionaCrnTubi()
    End Sub

    Private Sub cboTipoTubazioni_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoTubazioni.SelectionChanged
        txtTrasmittanze.Text = ""

        ' The same index maps to different constants depending on position. For example, index 0
        ' gives SING_TERRA at position 8 and NON_ISO_ARIA elsewhere.
        Select Case cboTipoTubazioni.SelectedIndex
            Case -1
                SceltaTubazione = 0
            Case 0
                If cboPosTubazioni.SelectedIndex = 8 Then
                    SceltaTubazione = SING_TERRA
                Else
                    SceltaTubazione = NON_ISO_ARIA
                End If
            Case 1
                If cboPosTubazioni.SelectedIndex = 8 Then
                    SceltaTubazione = COPPIA_TERRA
                Else
                    SceltaTubazione = ISO_ARIA
                End If
            Case 2
                SceltaTubazione = SING_MURO
            Case 3
                SceltaTubazione = COPPIA_MURO
            Case Else
                SceltaTubazione = 0
        End Select

        grdInterasse.Visibility = Visibility.Collapsed
        grdTrasmittanza.Visibility = Visibility.Visible
        ' With no type or NON_ISO_ARIA, the layer count is forced to 0 and locked, and the layer
        ' table is hidden.
        If SceltaTubazione = NON_ISO_ARIA Or SceltaTubazione = 0 Then
            txtNumStrati.Value = 0
            txtNumStrati.IsEnabled = False
            btnFigure.IsEnabled = False

            grdTabellaStrati.Visibility = Visibility.Collapsed
            If cboPosTubazioni.SelectedIndex = 2 Or cboPosTubazioni.SelectedIndex = 3 Or cboPosTubazioni.SelectedIndex = 5 Then
                grdTrasmittanza.Visibility = Visibility.Visible
            End If
        Else
            ' Every other type needs at least one layer, so a zero count becomes 1.
            If txtNumStrati.Value = 0 Then
                txtNumStrati.Value = 1
            End If
            grdStrati.Visibility = Visibility.Visible
            grdTabellaStrati.Visibility = Visibility.Visible
            Select Case SceltaTubazione
                Case ISO_ARIA
                    txtNumStrati.IsEnabled = True
                    btnFigure.IsEnabled = True
                Case SING_MURO
                    txtNumStrati.IsEnabled = True
                    btnFigure.IsEnabled = True
                Case COPPIA_MURO
                    txtNumStrati.IsEnabled = True
                    btnFigure.IsEnabled = True
                Case SING_TERRA
                    txtNumStrati.IsEnabled = True
                    btnFigure.IsEnabled = True
                Case COPPIA_TERRA
                    txtNumStrati.IsEnabled = True
                    btnFigure.IsEnabled = True
            End Select

            ' This runs only after the layer count and visibility are set.
            RidimensionaCrnTubi()
        End If

    End Sub

    Private Sub btnFigure_Click(sender As Object, e As RoutedEventArgs) Handles btnFigure.Click

        Dim frm As New frmProspettoNew()

        ' Index 1 outside position 8 picks A3 when there is more than one layer, otherwise A2.
        ' Index 0 outside position 8 gets an empty name.
        Select Case cboTipoTubazioni.SelectedIndex
            Case -1
            Case 0
                If cboPosTubazioni.SelectedIndex = 8 Then
                    frm.NomeFile = "11300-2_Figura_A4.xaml"
                Else
                    frm.NomeFile = ""
                End If
            Case 1
                If cboPosTubazioni.SelectedIndex = 8 Then
                    frm.NomeFile = "11300-2_Figura_A5.xaml"
                Else
                    If txtNumStrati.Value > 1 Then
                        frm.NomeFile = "11300-2_Figura_A3.xaml"
                    Else
                        frm.NomeFile = "11300-2_Figura_A2.xaml"
                    End If
                End If
            Case 2
                frm.NomeFile = "11300-2_Figura_A4.xaml"
            Case 3
                frm.NomeFile = "11300-2_Figura_A5.xaml"

        End Select

        ' With an empty or unset name, no window opens. The figure is shown modeless, unlike the
        ' table dialogs.
        If frm.NomeFile <> "" Then
            frm.dimensionaFrm()
            frm.Show()
        End If

    End Sub

    Private Sub cboOrigineDatiLambdaG_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDatiLambdaG.SelectionChanged
        ' Index 0 locks the field and writes the position-dependent default. Index 1 only unlocks
        ' it and keeps the current text.
        Select Case cboOrigineDatiLambdaG.SelectedIndex
            Case 0
                txtLambdaG.IsEnabled = False
                If cboPosTubazioni.SelectedIndex = 8 Then
                    txtLambdaG.Text = 2.ToString("N01")
                Else
                    txtLambdaG.Text = 0.7.ToString("N01")

                End If
            Case 1
                txtLambdaG.IsEnabled = True
        End Select
    End Sub

    Private Sub btnLambdaG_Click(sender As Object, e As RoutedEventArgs) Handles btnLambdaG.Click
        Dim frm As New frmProspettoNew()
        frm.NomeFile = "11300-2_Conduttivita_Terreno.htm"
        frm.dimensionaFrm()
        Dim Result As Boolean? = frm.ShowDialog()

        If Result Then
            ' The whole returned value is parsed and shown with two decimals.
            txtLambdaG.Text = LoadNum(frm.ValoreP).ToString("N02")
        End If
    End Sub

    Private Sub cboOrigineDatiZ_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDatiZ.SelectionChanged
        Select Case cboOrigineDatiZ.SelectedIndex
            Case 0
                txtZ.IsEnabled = False
                ' Index 0 locks the field at 100, formatted with no decimals. Index 1 unlocks it
                ' and keeps the current text.
                txtZ.Text = 100.0.ToString("N00")

            Case 1
                txtZ.IsEnabled = True

        End Select

    End Sub

End Class
