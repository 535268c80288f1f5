' A WPF control that hosts one of three component editors, chosen by the type string given to the
' constructor, and adds a pick-list of sunspace zones read from the shared unheated-zone XML.
' Callers set xmlElemento and livello before the control loads. On Loaded it rebuilds the child
' editor and passes it both values, resets the form, then fills it from xmlElemento. Salva
' validates the child and the pick-list, then writes its own node and lets the child write its
' part. Option Compare Text makes every string comparison here, including Select Case,
' case-insensitive.
Option Compare Text
Imports Chilkat
Class ucSerraSolare
#Region "Dichiarazione variabili"
    ''' <summary>
    ''' Untyped, so calls such as uc1.CaricaDati bind at run time; each of the three editor types
    ''' must expose the members called here.
    ''' </summary>
    Public uc1
    Public xmlElemento As Chilkat.Xml
    Public livello As String
    Public bSaved As Boolean

    ''' <summary>
    ''' True only while the Loaded handler runs, so selection changes made while loading do not
    ''' clear bSaved.
    ''' </summary>
    Private bCarica As Boolean
    Private tipoComp As String = ""
#End Region

#Region "Costruttore"
    Sub New(ByVal tipoComponente As String)

        InitializeComponent()

        tipoComp = tipoComponente
    End Sub
#End Region

#Region "Eventi"
    Private Sub ucSerraSolare_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        bCarica = True
        ' The grid is cleared and a new editor is built on every Loaded event, so children never
        ' pile up.
        Call grdComp.Children.Clear()
        uc1 = Nothing

        ' Any other type string leaves uc1 Nothing; CaricaDati and ValidateForm then skip the
        ' child.
        Select Case tipoComp

            Case "Opaco"
                uc1 = New ucTrasmOpaco()
                uc1.xmlElemento = xmlElemento
                uc1.livello = livello
                Call grdComp.Children.Add(uc1)

            Case "Trasparente"
                uc1 = New ucTrasmTrasparente()
                uc1.xmlElemento = xmlElemento
                uc1.livello = livello
                Call grdComp.Children.Add(uc1)

            Case "Ponte termico"
                uc1 = New ucTrasmPT()
                uc1.xmlElemento = xmlElemento
                uc1.livello = livello
                Call grdComp.Children.Add(uc1)
        End Select
        ' Resetting before loading lets saved values replace the defaults, and fills the combo so
        ' CaricaDati can select an existing item.
        inizializza()

        Call CaricaDati()
        bCarica = False
        bSaved = True

    End Sub

    Private Sub cmbSerraSolare_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbSerraSolare.SelectionChanged
        If Not bCarica Then bSaved = False
        ' After the combo is cleared SelectedValue is Nothing, which VB compares equal to "", so
        ' no lookup runs.
        If cmbSerraSolare.SelectedValue <> "" Then
            txtGuid.Text = GuidDaSerraSolare(cmbSerraSolare.SelectedValue)
        End If
    End Sub

    Private Sub btnAggiorna_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnAggiorna.Click
        If Not bCarica Then bSaved = False
        popolaComboBox()
    End Sub

    Private Sub grdComp_PreviewMouseWheel(sender As Object, e As System.Windows.Input.MouseWheelEventArgs) Handles grdComp.PreviewMouseWheel

        ' A wheel notch up (Delta 120) lowers the outer ScrollViewer offset by 120.
        scr.ScrollToVerticalOffset(scr.ContentVerticalOffset - e.Delta)

    End Sub
#End Region

#Region "Metodi"
    Private Sub inizializza()
        txtGuid.Text = ""
        cmbOrigineDati.SelectedIndex = 0
        popolaComboBox()

        ' livello is a string; VB converts it for the numeric comparison, so "1" hides the
        ' sunspace group.
        If livello = 1 Then
            GBoxSs.Visibility = Windows.Visibility.Collapsed
        Else
            GBoxSs.Visibility = Windows.Visibility.Visible
        End If

    End Sub

    Private Sub popolaComboBox()
        ' Kept so a refresh reselects the same zone if it is still listed.
        Dim selectedValue As String = cmbSerraSolare.SelectedValue
        Dim xml2 As Chilkat.Xml
        cmbSerraSolare.Items.Clear()
        cmbSerraSolare.IsEnabled = True
        xmlZoneNC = XMLPointerToPath(xmlImpiantoNC, "Zone")
        If xmlZoneNC Is Nothing Then
            Exit Sub
        End If

        For i As Integer = 0 To xmlZoneNC.NumChildren - 1
            xml2 = xmlZoneNC.GetChild(i)
            ' Only zones flagged True are listed, by their Descrizione.
            If XMLValueFromPath(xml2, "Dati_Generali|Serra_Solare") = "True" Then
                cmbSerraSolare.Items.Add(XMLValueFromPath(xml2, "Descrizione"))
            End If
        Next

        If selectedValue <> "" Then
            cmbSerraSolare.SelectedValue = selectedValue
        End If
        xml2 = Nothing
    End Sub

    Private Sub CaricaDati()
        If xmlElemento Is Nothing Then Exit Sub


        If livello = 0 Then
            cmbSerraSolare.SelectedValue = XMLValueFromPath(xmlElemento, "Serra_Solare|Descrizione")
        End If

        ' Overrides the guid that the selection-changed handler set from the previous line.
        txtGuid.Text = xmlElemento.GetAttrValue("guid")

        If uc1 IsNot Nothing Then
            uc1.CaricaDati()
        End If
    End Sub

    ''' <summary>
    ''' Adds a new Serra_Solare child on each call, so calling it twice writes the node twice.
    ''' </summary>
    Public Sub creaXMLSerraSolare()

        Dim xn As Chilkat.Xml
        If livello = 0 Then
            xn = xmlElemento.NewChild("Serra_Solare", "")
            xn.NewChild("Origine_Dei_Dati", "0")
            xn.NewChild("Descrizione", cmbSerraSolare.Text)
        End If

        Select Case tipoComp
            Case "Opaco"
                uc1.creaXMLinvolucroOpaco()

            Case "Trasparente"
                uc1.CreaXMLinvolucroTrasparente()

            Case "Ponte termico"
                uc1.CreaXMLPontiTermici()

        End Select
    End Sub

    Private Function ValidateForm() As Boolean
        Dim bFrm As Boolean = False
        ' The child editor is checked first; the combo is required only at level 0.
        If uc1 Is Nothing OrElse uc1.ValidateForm Then

            If livello = 0 Then
                If cmbSerraSolare.SelectedIndex = -1 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore per la serra solare!")
                    bFrm = True
                End If
            End If

        Else
            bFrm = True
        End If

        ValidateForm = Not bFrm

    End Function

    ''' <summary>
    ''' If validation fails nothing is written and False is returned; otherwise the tree data is
    ''' saved before the XML nodes are added.
    ''' </summary>
    Public Function Salva(xn0 As Chilkat.Xml, confTmp As AmbienteConfinante, TipoC As String) As Boolean
        Dim bRet As Boolean = False
        If Applica() Then
            Call SalvaXmlTVW(xn0, confTmp, TipoC)
            Call creaXMLSerraSolare()
            bSaved = True
            bRet = True
        End If
        Salva = bRet
    End Function

    Public Function Applica() As Boolean
        Dim bRet As Boolean = False
        If ValidateForm() Then
            ' Marks the form unsaved even on success; Salva sets it back to True after writing.
            bSaved = False
            bRet = True
        End If
        Applica = bRet
    End Function

    Public Sub Azzera()
        inizializza()
        If uc1 IsNot Nothing Then
            uc1.Azzera()
        End If
        bSaved = False
    End Sub
#End Region

End Class
