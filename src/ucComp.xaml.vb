' Shows a popup grid where the user picks a building component, and exposes loaders that fill the
' grid from the project's structure XML or from the material archives. Opening the popup raises
' CaricaComponenti while bCarica is set, so that the host can refill the grid without the refill
' counting as a user selection. Every loader clears and refills the one shared list comp2 and then
' rebinds the grid to it. Picking a row stores it in xcomp, writes its code to the textbox, raises
' CaricaDati and closes the popup. Option Compare Text makes every string comparison here
' case-insensitive, including the Select Case branches and the CComp setters.
Option Compare Text
Imports System.Windows

Public Class ucComp

    Public codiceC As String 'codice del componente che sto esaminando
    ''' <summary>
    ''' The component currently picked in the grid: replaced by the selected row, or by a blank
    ''' CComp when the selection is cleared.
    ''' </summary>
    Public xcomp As New CComp
    ''' <summary>
    ''' The single list that every loader clears, refills and binds as the grid's ItemsSource;
    ''' loaders set ItemsSource to Nothing before reassigning it so the grid binds again to the
    ''' refilled contents.
    ''' </summary>
    Public comp2 As New List(Of CComp)

#Region "Eventi"

    ''' <summary>
    ''' Raised while bCarica is True, so any grid refill done by its handlers skips the selection
    ''' logic.
    ''' </summary>
    Public Event CaricaComponenti()
    ''' <summary>
    ''' Raised only after xcomp and the textbox reflect the newly selected row, and before the popup
    ''' closes.
    ''' </summary>
    Public Event CaricaDati()

#End Region
#Region "Variabili"
    ''' <summary>
    ''' True only during the popup-opening sequence in btnApri_Click, to mute
    ''' dataComponenti_SelectedItemChanged.
    ''' </summary>
    Private bCarica As Boolean

#End Region

    ''' <summary>
    ''' Toggles the popup: it closes the popup if it is open, and otherwise reloads the grid and
    ''' opens it with no row selected.
    ''' </summary>
    Private Sub btnApri_Click(sender As Object, e As RoutedEventArgs) Handles btnApri.Click
        If popComponenti.IsOpen Then
            NascondiGriglia()
        Else
            ' Must be set before clearing SelectedItem; otherwise clearing it would run the
            ' selection handler and reset xcomp.
            bCarica = True
            RaiseEvent CaricaComponenti()
            dataComponenti.SelectedItem = Nothing
            popComponenti.IsOpen = True
            bCarica = False
        End If
    End Sub
    ''' <summary>
    ''' Fixes the first column-header row at 30 units high once the grid is loaded.
    ''' </summary>
    Private Sub dataComponenti_Loaded(sender As Object, e As RoutedEventArgs) Handles dataComponenti.Loaded
        dataComponenti.ColumnHeaders.Rows(0).Height = 30
    End Sub
    ''' <summary>
    ''' Ignored while loading; otherwise a cleared selection only resets xcomp, while a real pick
    ''' updates the textbox, notifies the host and closes the popup.
    ''' </summary>
    Private Sub dataComponenti_SelectedItemChanged(sender As Object, e As EventArgs) Handles dataComponenti.SelectedItemChanged
        If bCarica Then
            Exit Sub
        End If
        ' The textbox and the popup are left as they are when the selection is cleared.
        If dataComponenti.SelectedItem Is Nothing Then
            'Pulisce i dati del componente
            xcomp = New CComp
        Else
            ' Rows are CComp items, because every loader binds comp2.
            xcomp = TryCast(dataComponenti.SelectedItem, CComp)
            txtBoxCodice.Text = xcomp.Codice
            RaiseEvent CaricaDati()
            NascondiGriglia()
        End If
    End Sub
    ''' <summary>
    ''' Decides whether a structure whose stored orientation code is giacituraAttuale passes the
    ''' filter giacitura: code 0 always passes, filters 1 to 6 defer to isGiacitura, and any other
    ''' filter lets everything through. Example: filter 2 with code 1 gives isGiacitura(2,1) = True,
    ''' while code 3 gives False; filter 7 returns True without calling isGiacitura.
    ''' </summary>
    Private Function ControlloGiacitura(ByVal giacitura As Integer, ByVal giacituraAttuale As Integer) As Boolean

        If (giacituraAttuale = 0) Then
            Return True


        ElseIf (giacitura = 2) Then
            If (isGiacitura(2, giacituraAttuale)) Then
                Return True
            Else
                Return False
            End If

        ElseIf (giacitura = 1) Then
            If (isGiacitura(1, giacituraAttuale)) Then
                Return True
            Else
                Return False
            End If

        ElseIf (giacitura = 4) Then
            If (isGiacitura(4, giacituraAttuale)) Then
                Return True
            Else
                Return False
            End If

        ElseIf (giacitura = 3) Then
            If (isGiacitura(3, giacituraAttuale)) Then
                Return True
            Else
                Return False
            End If

        ElseIf (giacitura = 5) Then
            If (isGiacitura(5, giacituraAttuale)) Then
                Return True
            Else
                Return False
            End If

        ElseIf (giacitura = 6) Then
            If (isGiacitura(6, giacituraAttuale)) Then
                Return True
            Else
                Return False
            End If

        Else
            ' Filter 0, negative values and values above 6 all land here, so isGiacitura's
            ' branches for 7, 8 and 9 are never reached through this function.
            Return True
        End If

    End Function

#Region "proprieta"

    ''' <summary>
    ''' Sets the displayed code only; xcomp stays the same and no event is raised.
    ''' </summary>
    Public Sub ScriviCodice(sname As String)

        txtBoxCodice.Text = sname

    End Sub

    ''' <summary>
    ''' Loads by the category in Componente1; an empty value gives opaque then transparent
    ''' structures, and an unrecognised value leaves the grid empty.
    ''' </summary>
    Public Sub CaricaXPontitermici(archivio As Integer, Componente1 As String, Componente2 As String, giacitura As Integer)
        comp2.Clear()
        dataComponenti.ItemsSource = Nothing
        Select Case Componente1
            Case "Opaco"
                Me.CaricaComponentiOpachi(giacitura)
            Case "Ponte termico"
                Me.CaricaComponentiPT()
            Case "Trasparente"
                Me.CaricaComponentiTrasparenti(giacitura)
            Case ""
                Me.CaricaComponentiOpachi(giacitura)
                ' Copy needed because CaricaComponentiTrasparenti clears comp2 before filling it.
                Dim opachi As New List(Of CComp)(comp2)
                Me.CaricaComponentiTrasparenti(giacitura)
                ' Puts the opaque rows ahead of the transparent ones: 3 opaque and 2 transparent
                ' give 5 rows, with the opaque rows at indices 0 to 2.
                comp2.InsertRange(0, opachi)
                dataComponenti.ItemsSource = Nothing
        End Select

        Select Case Componente2
            Case "Cassonetto"
            Case ""

        End Select
        dataComponenti.ItemsSource = comp2
    End Sub

    ''' <summary>
    ''' Same as CaricaXPontitermici but without a transparent-only branch; "Trasparente" matches
    ''' nothing here and leaves the grid empty.
    ''' </summary>
    Public Sub CaricaXPavimenti(archivio As Integer, Componente1 As String, Componente2 As String, giacitura As Integer)
        comp2.Clear()
        dataComponenti.ItemsSource = Nothing
        Select Case Componente1
            Case "Opaco"
                Me.CaricaComponentiOpachi(giacitura)
            Case "Ponte termico"
                Me.CaricaComponentiPT()
            Case ""
                Me.CaricaComponentiOpachi(giacitura)
                Dim opachi As New List(Of CComp)(comp2)
                Me.CaricaComponentiTrasparenti(giacitura)
                comp2.InsertRange(0, opachi)
                dataComponenti.ItemsSource = Nothing
        End Select

        Select Case Componente2
            Case "Cassonetto"
            Case ""

        End Select
        dataComponenti.ItemsSource = comp2
    End Sub

    ''' <summary>
    ''' Always lists opaque structures filtered by giacitura, whatever the other arguments are.
    ''' </summary>
    Public Sub CaricaXCapacitàTermica(archivio As Integer, Componente1 As String, Componente2 As String, giacitura As Integer)
        comp2.Clear()
        dataComponenti.ItemsSource = Nothing
        Me.CaricaComponentiOpachi(giacitura)
        dataComponenti.ItemsSource = comp2

    End Sub

    ''' <summary>
    ''' Lists materials instead of structures: 0 shows all of them and 1 only those flagged as
    ''' insulating, in each case user materials before built-in ones; any other value leaves the
    ''' grid empty.
    ''' </summary>
    Public Sub VisualizzaMateriali(visualizza As Integer)
        Dim listaMat As Chilkat.Xml = mFunctionXml.XMLPointerToPath(mFunctionXml.xmlMaterialiUtente, "Materiali")
        comp2.Clear()
        dataComponenti.ItemsSource = Nothing
        Select Case visualizza
            Case 0

                'i primi vengono dal file .mcm perchè prelevati dell'utente
                Do While listaMat IsNot Nothing
                    ' The conductivity is formatted to three decimals and converted back into the
                    ' Double Trasmittanza, so 0.0354 is stored as 0.035.
                    comp2.Add(New CComp With {.Codice = listaMat.GetAttrValue("id"),
                                               .Descrizione = XMLValueFromPath(listaMat, "Descrizione"),
                                               .Trasmittanza = Format(mGlobalFunctions.LoadNum(XMLValueFromPath(listaMat, "ConduttivitaCalcolo")), "0.000"),
                                             .Giacitura = ""})
                    listaMat = listaMat.NextSibling()
                Loop
                'il resto da intallDir\mcm perchè le ha inserite il programmatore
                listaMat = mFunctionXml.XMLPointerToPath(mFunctionXml.xmlMateriali, "Materiali")
                ' The built-in archive is appended after the user's materials, so user entries
                ' come first in the grid.
                Do While listaMat IsNot Nothing
                    comp2.Add(New CComp With {.Codice = listaMat.GetAttrValue("id"),
                                               .Descrizione = XMLValueFromPath(listaMat, "Descrizione"),
                                               .Trasmittanza = Format(mGlobalFunctions.LoadNum(XMLValueFromPath(listaMat, "ConduttivitaCalcolo")), "0.000"),
                                               .Giacitura = ""})
                    listaMat = listaMat.NextSibling()
                Loop
            Case 1
                'i primi vengono dal file .mcm perchè prelevati dell'utente
                Do While listaMat IsNot Nothing
                    Dim sIsolante As String = XMLValueFromPath(listaMat, "Isolante")
                    ' The empty check comes first because converting an empty string to Boolean
                    ' throws.
                    If sIsolante > "" Then
                        ' The string is converted to Boolean, so "True" or a non-zero number
                        ' includes the material and "False" or "0" skips it.
                        If sIsolante Then
                            comp2.Add(New CComp With {.Codice = listaMat.GetAttrValue("id"),
                                                    .Descrizione = XMLValueFromPath(listaMat, "Descrizione"),
                                                    .Trasmittanza = Format(mGlobalFunctions.LoadNum(XMLValueFromPath(listaMat, "ConduttivitaCalcolo")), "0.000"),
                                                    .Giacitura = ""})
                        End If
                    End If

                    listaMat = listaMat.NextSibling()
                Loop
                'il resto da intallDir\mcm perchè le ha inserite il programmatore
                listaMat = mFunctionXml.XMLPointerToPath(mFunctionXml.xmlMateriali, "Materiali")
                Do While listaMat IsNot Nothing
                    ' Same insulation filter for the built-in archive.
                    Dim sIsolante As String = mFunctionXml.XMLValueFromPath(listaMat, "Isolante")
                    If sIsolante > "" Then
                        If sIsolante Then
                            comp2.Add(New CComp With {.Codice = listaMat.GetAttrValue("id"),
                                                    .Descrizione = XMLValueFromPath(listaMat, "Descrizione"),
                                                    .Trasmittanza = Format(mGlobalFunctions.LoadNum(XMLValueFromPath(listaMat, "ConduttivitaCalcolo")), "0.000"),
                                                    .Giacitura = ""})
                        End If
                    End If
                    listaMat = listaMat.NextSibling()
                Loop

        End Select

        dataComponenti.ItemsSource = comp2

    End Sub

    ''' <summary>
    ''' Maps a filter code (esposizione) to the orientation codes it accepts; when no branch
    ''' returns, the function ends with the Boolean default False. Example: filter 3 accepts every
    ''' code except 1, 4 and 7, so code 2 gives True and code 4 gives False.
    ''' </summary>
    Public Function isGiacitura(ByVal esposizione As Integer, ByVal codiceGiacitura As Integer) As Boolean
        If (esposizione = 1) Then
            ' Filter 1 accepts codes 4 to 6 inclusive.
            If (codiceGiacitura >= 4 And codiceGiacitura <= 6) Then
                Return True
            End If
        ElseIf (esposizione = 2) Then
            'Sud
            If (codiceGiacitura = 1) Then
                Return True
            End If
        ElseIf (esposizione = 7) Then
            'Sud-est
            If (codiceGiacitura = 1 Or codiceGiacitura = 3 Or codiceGiacitura = 2 Or codiceGiacitura = 7 Or codiceGiacitura = 8) Then
                Return True
            End If
        ElseIf (esposizione = 4) Then
            'Sud-ovest
            If (codiceGiacitura = 1 Or codiceGiacitura = 4 Or codiceGiacitura = 7) Then
                Return True
            End If

        ElseIf (esposizione = 3) Then
            'caricamento componenti per tutti gli altri 
            If (codiceGiacitura <> 1 And codiceGiacitura <> 4 And codiceGiacitura <> 7) Then
                Return True
            End If
        ElseIf (esposizione = 5) Then
            If (codiceGiacitura = 3) Then
                Return True
            End If
        ElseIf (esposizione = 6) Then
            If (codiceGiacitura = 2) Then
                Return True
            End If
        ElseIf (esposizione = 9) Then
            If (codiceGiacitura = 5) Then
                Return True
            End If
        ElseIf (esposizione = 8) Then
            If (codiceGiacitura = 6) Then
                Return True
            End If
        End If

    End Function
    ''' <summary>
    ''' Walks the opaque structures of the project and keeps those whose stored orientation code
    ''' passes ControlloGiacitura; the grid's Giacitura column shows the first two characters of the
    ''' orientation description.
    ''' </summary>
    Public Sub CaricaComponentiOpachi(giacitura As Integer)
        Dim listaComp As Chilkat.Xml
        dataComponenti.ItemsSource = Nothing

        comp2.Clear()
        listaComp = mFunctionXml.XMLPointerToPath(mFunctionXml.xmlStrutturePRJ, "Opachi|Struttura")
        Do While listaComp IsNot Nothing
            ' The numeric orientation code is read from the structure itself, so structures stored
            ' with code 0 are always listed.
            If Me.ControlloGiacitura(giacitura, CInt(mGlobalFunctions.LoadNum(XMLValueFromPath(listaComp, "Dati_Componente|Giacitura|Codice")))) Then
                comp2.Add(New CComp With {.Codice = listaComp.GetAttrValue("id"),
                                   .Descrizione = listaComp.GetChildContent("Descrizione"),
                                   .Trasmittanza = mGlobalFunctions.LoadNum(XMLValueFromPath(listaComp, "Dati_Componente|Output|Trasmittanza_Termica")),
                                   .Giacitura = Left(XMLValueFromPath(listaComp, "Dati_Componente|Giacitura|Descrizione"), 2)})
            End If
            listaComp = listaComp.NextSibling
        Loop

        dataComponenti.ItemsSource = comp2

        ' Clears the displayed code after a reload, but xcomp keeps the previous selection.
        txtBoxCodice.Text = ""

    End Sub


    ''' <summary>
    ''' Like CaricaComponentiOpachi, but the XML section comes from tipo.
    ''' </summary>
    Public Sub caricaNONClimatizzati(ByVal tipo As String, giacitura As Integer)
        Dim listaComp As Chilkat.Xml

        comp2.Clear()
        dataComponenti.ItemsSource = Nothing


        listaComp = mFunctionXml.XMLPointerToPath(mFunctionXml.xmlStrutturePRJ, tipo & "|Struttura")
        Do While listaComp IsNot Nothing

            If Me.ControlloGiacitura(giacitura, CInt(mGlobalFunctions.LoadNum(XMLValueFromPath(listaComp, "Dati_Componente|Giacitura|Codice")))) Then
                comp2.Add(New CComp With {.Codice = listaComp.GetAttrValue("id"),
                                   .Descrizione = listaComp.GetChildContent("Descrizione"),
                                   .Trasmittanza = mGlobalFunctions.LoadNum(XMLValueFromPath(listaComp, "Dati_Componente|Output|Trasmittanza_Termica")),
                                   .Giacitura = Left(XMLValueFromPath(listaComp, "Dati_Componente|Giacitura|Descrizione"), 2)})
            End If
            listaComp = listaComp.NextSibling
        Loop

        txtBoxCodice.Text = ""
        dataComponenti.ItemsSource = comp2
    End Sub


    ''' <summary>
    ''' Same filtering as CaricaComponentiOpachi, applied to the transparent structures section.
    ''' </summary>
    Public Sub CaricaComponentiTrasparenti(giacitura As Integer)
        Dim listaComp As Chilkat.Xml

        comp2.Clear()
        dataComponenti.ItemsSource = Nothing


        listaComp = mFunctionXml.XMLPointerToPath(mFunctionXml.xmlStrutturePRJ, "Trasparenti|Struttura")
        Do While listaComp IsNot Nothing

            If Me.ControlloGiacitura(giacitura, CInt(mGlobalFunctions.LoadNum(XMLValueFromPath(listaComp, "Dati_Componente|Giacitura|Codice")))) Then
                comp2.Add(New CComp With {.Codice = listaComp.GetAttrValue("id"),
                                   .Descrizione = listaComp.GetChildContent("Descrizione"),
                                   .Trasmittanza = mGlobalFunctions.LoadNum(XMLValueFromPath(listaComp, "Dati_Componente|Output|Trasmittanza_Termica")),
                                   .Giacitura = Left(XMLValueFromPath(listaComp, "Dati_Componente|Giacitura|Descrizione"), 2)})
            End If
            listaComp = listaComp.NextSibling
        Loop
        dataComponenti.ItemsSource = comp2
        txtBoxCodice.Text = ""
    End Sub
    ''' <summary>
    ''' Thermal bridges use no orientation filter, and their transmittance is read directly under
    ''' Dati_Componente, with no Output level.
    ''' </summary>
    Public Sub CaricaComponentiPT()
        Dim listaComp As Chilkat.Xml

        comp2.Clear()
        dataComponenti.ItemsSource = Nothing


        listaComp = mFunctionXml.XMLPointerToPath(mFunctionXml.xmlStrutturePRJ, "Ponti_Termici|Struttura")
        Do While listaComp IsNot Nothing
            ' Entries with one child or none are skipped.
            If (listaComp.NumChildren > 1) Then

                comp2.Add(New CComp With {.Codice = listaComp.GetAttrValue("id"),
                                   .Descrizione = listaComp.GetChildContent("Descrizione"),
                                .Trasmittanza = mGlobalFunctions.LoadNum(XMLValueFromPath(listaComp, "Dati_Componente|Trasmittanza_Termica")),
                                .Giacitura = ""})
            End If
            listaComp = listaComp.NextSibling
        Loop
        dataComponenti.ItemsSource = comp2
        txtBoxCodice.Text = ""


    End Sub

    ''' <summary>
    ''' Every floor structure is listed, with no filter and an empty Giacitura column.
    ''' </summary>
    Public Sub CaricaComponentiPavimenti()
        Dim listaComp As Chilkat.Xml


        comp2.Clear()
        dataComponenti.ItemsSource = Nothing


        listaComp = mFunctionXml.XMLPointerToPath(mFunctionXml.xmlStrutturePRJ, "Pavimenti|Struttura")
        Do While listaComp IsNot Nothing


            comp2.Add(New CComp With {.Codice = listaComp.GetAttrValue("id"),
                               .Descrizione = listaComp.GetChildContent("Descrizione"),
                               .Trasmittanza = mGlobalFunctions.LoadNum(XMLValueFromPath(listaComp, "Dati_Componente|Output|Trasmittanza_Termica")),
                               .Giacitura = ""})

            listaComp = listaComp.NextSibling
        Loop
        dataComponenti.ItemsSource = comp2
        txtBoxCodice.Text = ""

    End Sub




#End Region

#Region "Funzion"

    ''' <summary>
    ''' Shared close step, used by the toggle button and after a row is picked.
    ''' </summary>
    Public Sub NascondiGriglia()
        popComponenti.IsOpen = False

    End Sub

#End Region

End Class

#Region "CLASSE COMP"

''' <summary>
''' A grid row item. Each setter assigns only when the new value differs; under Option Compare Text,
''' changing "ab" to "AB" keeps "ab", and assigning "" to a field that is Nothing leaves it Nothing.
''' </summary>
Public Class CComp

    Private m_codice As String
    Private m_descrizione As String
    Private m_trasmittanza As Double
    Private m_giacitura As String

    Public Property Codice As String
        Set(ByVal val_ As String)

            If (m_codice <> val_) Then
                m_codice = val_
            End If
        End Set
        Get
            Return Me.m_codice
        End Get
    End Property
    Public Property Descrizione As String
        Set(ByVal val_ As String)
            If (m_descrizione <> val_) Then
                m_descrizione = val_
            End If
        End Set
        Get
            Return Me.m_descrizione
        End Get
    End Property
    ''' <summary>
    ''' Holds a thermal conductivity rather than a transmittance for rows loaded by
    ''' VisualizzaMateriali.
    ''' </summary>
    Public Property Trasmittanza As Double
        Set(ByVal val_ As Double)
            If (m_trasmittanza <> val_) Then
                m_trasmittanza = val_
            End If
        End Set
        Get
            Return Me.m_trasmittanza
        End Get
    End Property
    Public Property Giacitura As String
        Set(ByVal val_ As String)
            If (m_giacitura <> val_) Then
                m_giacitura = val_
            End If
        End Set
        Get
            Return Me.m_giacitura
        End Get
    End Property


End Class

#End Region
