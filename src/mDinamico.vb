' Holds hourly climate series in module-level lists, derives monthly temperature statistics from
' them, and splits a wall's material layers into conduction nodes. ImportaDatiClimaticiOrari
' refills the lists from XML and must run before TempMedieMensiliCollection, which cuts the
' temperature list at fixed hour offsets. StratigrafiaDinamico turns CMat layers into
' CLayerDinamico objects, each owning a CNodiLayer collection. Their nodes are numbered
' continuously across layers between an external and an internal surface node.
Imports System.Collections.ObjectModel
Imports System.Windows.Forms
Module mDinamico

#Region "Properties"

    ''' <summary>
    ''' These are parallel series: index i of each list filled by ImportaDatiClimaticiOrari belongs
    ''' to the same record. That method clears those lists first, so a new import replaces the old
    ''' one instead of appending to it.
    ''' </summary>
    Public TempEsterna_List As New List(Of Double)
    Public RadG_List As New List(Of Double)
    Public RadDir_List As New List(Of Double)
    Public RadDif_List As New List(Of Double)
    Public UR_List As New List(Of Double)
    Public PVap_List As New List(Of Double)
    Public VelV_List As New List(Of Double)
    Public OraGiorno_List As New List(Of Integer)
    Public GiornoMese_List As New List(Of Integer)
    Public MeseAnno_List As New List(Of Integer)

#End Region

    Public Sub ImportaDatiClimaticiOrari(fileclima_xml As Chilkat.Xml)

        TempEsterna_List.Clear()
        RadG_List.Clear()
        RadDir_List.Clear()
        RadDif_List.Clear()
        UR_List.Clear()
        PVap_List.Clear()
        VelV_List.Clear()

        ' Reading starts at the first child tagged dati and then follows NextSibling regardless of
        ' tag, so every later sibling is read as a record. Without a dati child the lists stay
        ' empty.
        Dim xn1 As Chilkat.Xml = fileclima_xml.GetChildWithTag("dati")

        Do While xn1 IsNot Nothing

            TempEsterna_List.Add(LoadNum(xn1.GetAttrValue("temp")))
            RadG_List.Add(LoadNum(xn1.GetAttrValue("radg")))
            RadDir_List.Add(LoadNum(xn1.GetAttrValue("raddir")))
            RadDif_List.Add(LoadNum(xn1.GetAttrValue("raddif")))
            UR_List.Add(LoadNum(xn1.GetAttrValue("UR")))
            PVap_List.Add(LoadNum(xn1.GetAttrValue("pvap")))
            VelV_List.Add(LoadNum(xn1.GetAttrValue("vv")))

            xn1 = xn1.NextSibling

        Loop

        ' Setting the ByVal parameter to Nothing only drops this method's own reference; the
        ' caller's object is unaffected.
        xn1 = Nothing
        fileclima_xml = Nothing

    End Sub

    ''' <summary>
    ''' Needs at least 8760 temperatures, one per hour from 1 January of a 365-day year. GetRange
    ''' throws ArgumentException on a shorter list, and values from index 8760 onward are ignored.
    ''' </summary>
    Public Function TempMedieMensiliCollection() As ObservableCollection(Of CDatiClimaD)

        Dim list As New ObservableCollection(Of CDatiClimaD)
        Dim temp As CDatiClimaD

        Dim tmax, tmin, tmed As Double

        For month As Integer = 1 To 12

            temp = New CDatiClimaD

            Dim listmonth As List(Of Double)

            Select Case month

                Case 1

                    ' Each offset is the hour total of the earlier months, and each count is days
                    ' times 24. February starts at 744 = 31 * 24 and spans 672 = 28 * 24; December
                    ' ends at 8016 + 744 = 8760.
                    listmonth = TempEsterna_List.GetRange(0, 744)
                    temp.mese = "Gennaio"

                Case 2

                    listmonth = TempEsterna_List.GetRange(744, 672)
                    temp.mese = "Febbrario"

                Case 3

                    listmonth = TempEsterna_List.GetRange(1416, 744)
                    temp.mese = "Marzo"

                Case 4

                    listmonth = TempEsterna_List.GetRange(2160, 720)
                    temp.mese = "Aprile"

                Case 5

                    listmonth = TempEsterna_List.GetRange(2880, 744)
                    temp.mese = "Maggio"

                Case 6

                    listmonth = TempEsterna_List.GetRange(3624, 720)
                    temp.mese = "Giugno"

                Case 7

                    listmonth = TempEsterna_List.GetRange(4344, 744)
                    temp.mese = "Luglio"

                Case 8

                    listmonth = TempEsterna_List.GetRange(5088, 744)
                    temp.mese = "Agosto"

                Case 9

                    listmonth = TempEsterna_List.GetRange(5832, 720)
                    temp.mese = "Settembre"

                Case 10

                    listmonth = TempEsterna_List.GetRange(6552, 744)
                    temp.mese = "Ottobre"

                Case 11

                    listmonth = TempEsterna_List.GetRange(7296, 720)
                    temp.mese = "Novembre"

                Case 12

                    listmonth = TempEsterna_List.GetRange(8016, 744)
                    temp.mese = "Dicembre"

            End Select

            tmax = listmonth.Max
            tmin = listmonth.Min
            ' Only the mean is rounded, to one decimal with banker's rounding, so 5.25 becomes
            ' 5.2. Maximum, minimum and escursione (their difference) keep full precision.
            tmed = listmonth.Average

            temp.tempmassima = tmax
            temp.tempminima = tmin
            temp.escursione = tmax - tmin
            temp.tempmedia = Math.Round(tmed, 1)

            list.Add(temp)

        Next

        Return list

    End Function


#Region "Funzioni ISO13786"

    Public Class CLayerDinamico

        Private m_codice As String
        Private m_descrizione As String
        Private m_spessore As Double
        Private m_densita As Double
        Private m_conduttivita As Double
        Private m_capacita As Double
        Private m_NFourier As Double
        Private m_NNodi As Integer
        Private m_dx As Double

        Private m_nodi As ObservableCollection(Of CNodiLayer)

#Region "Properties"

        Public Property Codice() As String
            Get
                Return m_codice
            End Get
            Set(value As String)
                m_codice = value
            End Set
        End Property

        Public Property Descrizione() As String
            Get
                Return m_descrizione
            End Get
            Set(value As String)
                m_descrizione = value
            End Set
        End Property

        Public Property Spessore() As Double
            Get
                Return m_spessore
            End Get
            Set(value As Double)
                m_spessore = value
            End Set
        End Property

        Public Property Densita() As Double
            Get
                Return m_densita
            End Get
            Set(value As Double)
                m_densita = value
            End Set
        End Property

        Public Property Conduttivita() As Double
            Get
                Return m_conduttivita
            End Get
            Set(value As Double)
                m_conduttivita = value
            End Set
        End Property

        Public Property Capacita() As Double
            Get
                Return m_capacita
            End Get
            Set(value As Double)
                m_capacita = value
            End Set
        End Property

        Public Property NFourier() As Double
            Get
                Return m_NFourier
            End Get
            Set(value As Double)
                m_NFourier = value
            End Set
        End Property

        Public Property NNodi() As Integer
            Get
                Return m_NNodi
            End Get
            Set(value As Integer)
                m_NNodi = value
            End Set
        End Property

        Public Property Dx() As Double
            Get
                Return m_dx
            End Get
            Set(value As Double)
                m_dx = value
            End Set
        End Property

        Public Property Nodi() As ObservableCollection(Of CNodiLayer)
            Get
                Return m_nodi
            End Get
            Set(value As ObservableCollection(Of CNodiLayer))
                m_nodi = value
            End Set
        End Property

#End Region


    End Class

    ''' <summary>
    ''' As StratigrafiaDinamico fills it, NNodo counts within its layer's collection and NNodolayer
    ''' counts across the whole wall. CapacitaSpec is density times capacity times slice thickness.
    ''' Conduttanza is the inverse resistance toward the next node, and it is zero on the internal
    ''' surface.
    ''' </summary>
    Public Class CNodiLayer

        Private m_nnodo As Integer
        Private m_nnodolayer As Integer
        Private m_capacitaspec As Double
        Private m_conduttanza As Double
        Private m_posizione As String

#Region "Properties"

        Public Property NNodo() As Integer
            Get
                Return m_nnodo
            End Get
            Set(value As Integer)
                m_nnodo = value
            End Set
        End Property

        Public Property NNodolayer() As Integer
            Get
                Return m_nnodolayer
            End Get
            Set(value As Integer)
                m_nnodolayer = value
            End Set
        End Property

        Public Property CapacitaSpec() As Double
            Get
                Return m_capacitaspec
            End Get
            Set(value As Double)
                m_capacitaspec = value
            End Set
        End Property

        Public Property Conduttanza() As Double
            Get
                Return m_conduttanza
            End Get
            Set(value As Double)
                m_conduttanza = value
            End Set
        End Property

        Public Property Posizione() As String
            Get
                Return m_posizione
            End Get
            Set(value As String)
                m_posizione = value
            End Set
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Returns the layers in reverse input order, so the external surface node is attached to the
    ''' last CMat layer. totnodi is ByRef and is only increased, by interior nodes alone, so the
    ''' caller must set its start value. An empty input returns an empty collection.
    ''' </summary>
    Public Function StratigrafiaDinamico(listStrati As ObservableCollection(Of CMat), ByRef totnodi As Integer) As ObservableCollection(Of CLayerDinamico)

        Dim conta As Integer = listStrati.Count - 1

        Dim _layerdinamico As CLayerDinamico
        Dim list As New ObservableCollection(Of CLayerDinamico)

        'inverto ordine dallo strato interno versa quello esterno
        For i = listStrati.Count - 1 To 0 Step -1
            _layerdinamico = New CLayerDinamico
            _layerdinamico.Codice = listStrati.Item(i).Codice
            _layerdinamico.Descrizione = listStrati.Item(i).Descrizione
            _layerdinamico.Spessore = listStrati.Item(i).Spessore
            _layerdinamico.Densita = listStrati.Item(i).MassaVolumica
            _layerdinamico.Capacita = listStrati.Item(i).CapacitaTS
            ' Without a conductivity, an equivalent one is taken as conductance times thickness:
            ' conductance 5 and thickness 0.04 give 0.2.
            If listStrati.Item(i).Conduttivita = 0 Then
                _layerdinamico.Conduttivita = listStrati.Item(i).Conduttanza * listStrati.Item(i).Spessore
            Else
                _layerdinamico.Conduttivita = listStrati.Item(i).Conduttivita
            End If

            'n nodi su ogni layer
            _layerdinamico.NFourier = 3600 * (_layerdinamico.Conduttivita / (_layerdinamico.Densita * _layerdinamico.Capacita) / (_layerdinamico.Spessore ^ 2))

            ' NFourier is conductivity over density times capacity (the thermal diffusivity),
            ' scaled by 3600 and divided by thickness squared. For example, 0.8, 2000, 1000 and
            ' 0.2 give 4e-7 * 3600 / 0.04 = 0.036. Then sqrt(0.5 / 0.036 + 0.999999) ≈ 3.86 rounds
            ' to 4 nodes with Dx 0.05. Thinner or more conductive layers push x toward 1, and
            ' Math.Max keeps at least one node. Zero density or capacity makes NFourier infinite
            ' and yields one node.
            Dim x As Double = Math.Max(1, Math.Sqrt(0.5 / _layerdinamico.NFourier + 0.999999))

            _layerdinamico.NNodi = Math.Round(x)
            _layerdinamico.Dx = _layerdinamico.Spessore / _layerdinamico.NNodi

            totnodi = totnodi + _layerdinamico.NNodi

            list.Add(_layerdinamico)

        Next

        ' Starts at 2 because NNodolayer 1 belongs to the external surface node created with the
        ' first layer.
        Dim nnodolayer As Integer = 2
        'coll nodi sopra a list di layer
        For j = 0 To conta

            ' With two layers of 2 and 1 nodes, NNodolayer runs 1 (external surface), 2 and 3,
            ' then 4, then 5 (internal surface), while totnodi rises by 3. A single layer holds
            ' both surface nodes.
            Dim nodi As New ObservableCollection(Of CNodiLayer)

            If j = 0 Then
                Dim _nodo1 As New CNodiLayer
                _nodo1.NNodo = 1
                _nodo1.NNodolayer = 1
                _nodo1.CapacitaSpec = 0.0
                ' The surface node has no capacity and couples to the first interior node through
                ' half a slice: 0.2 / 0.8 / 4 / 2 = 0.03125 gives 32.
                _nodo1.Conduttanza = 1 / (list(0).Spessore / list(0).Conduttivita / list(0).NNodi / 2.0)
                _nodo1.Posizione = "Superficie Esterna"
                nodi.Add(_nodo1)
            End If

            For k = 1 To list(j).NNodi

                Dim _nodi As New CNodiLayer
                _nodi.NNodolayer = nnodolayer
                _nodi.CapacitaSpec = list(j).Densita * list(j).Capacita * list(j).Dx
                _nodi.Posizione = "Interno"
                If j = 0 Then
                    ' In the first layer the surface node already holds NNodo 1, so interior nodes
                    ' start at 2.
                    _nodi.NNodo = k + 1
                Else
                    _nodi.NNodo = k
                End If

                If k = list(j).NNodi Then

                    If j = conta Then

                        _nodi.Conduttanza = 1 / (list(j).Spessore / list(j).Conduttivita / list(j).NNodi / 2.0)
                        nodi.Add(_nodi)

                        ' Once the last interior node is added, _nodi becomes the internal surface
                        ' node, so the shared Add below appends it with NNodolayer one past the
                        ' last interior node.
                        _nodi = New CNodiLayer
                        _nodi.NNodo = nodi(nodi.Count - 1).NNodo + 1
                        _nodi.NNodolayer = nnodolayer + 1
                        _nodi.CapacitaSpec = 0.0
                        _nodi.Conduttanza = 0.0
                        _nodi.Posizione = "Superficie Interna"

                    Else

                        ' At an interface the resistance is half a slice of each layer:
                        ' thickness-over-conductivity slices of 0.0625 and 0.1 give 1 / (0.03125 +
                        ' 0.05) ≈ 12.3.
                        _nodi.Conduttanza = 1 / (list(j).Spessore / list(j).Conduttivita / list(j).NNodi / 2.0 + (list(j + 1).Spessore / list(j + 1).Conduttivita / list(j + 1).NNodi) / 2.0)

                    End If

                ElseIf k = 1 And list(j).NNodi = 1 Then
                    _nodi.Conduttanza = 1 / ((list(j - 1).Spessore / list(j - 1).Conduttivita / list(j - 1).NNodi) / 2.0 + (list(j).Spessore / list(j).Conduttivita / list(j).NNodi) / 2.0)
                Else
                    ' Between two nodes inside a layer the full slice resistance applies, so a
                    ' slice of 0.0625 gives 16.
                    _nodi.Conduttanza = 1 / (list(j).Spessore / list(j).Conduttivita / list(j).NNodi)
                End If

                nnodolayer = nnodolayer + 1

                nodi.Add(_nodi)

            Next

            list(j).Nodi = nodi

        Next

        Return list

    End Function

#End Region

End Module
