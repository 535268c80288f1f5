''' <summary>
''' Two node types for a bindable tree: each ElementoConfinante owns a collection of
''' AmbienteConfinante children, and each AmbienteConfinante can nest further AmbienteConfinante
''' items in Sottrazioni, so the hierarchy can go to any depth. Both child lists are
''' ObservableCollection, so a bound view sees items being added or removed. IsSelected is the only
''' property that raises PropertyChanged; the auto-properties, including IsExpanded, change without
''' notifying a bound view.
''' </summary>
Public Class ElementoConfinante
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Property Nome As String
    Public Property ImageV As String
    Public Property ColoreV As String
    Public Property Confinanti As System.Collections.ObjectModel.ObservableCollection(Of AmbienteConfinante)
    Public Property IsExpanded As Boolean

    Public Sub New(name As String)
        Nome = name
        ' The child list is created here, so callers can add to Confinanti right after
        ' construction without a null check.
        Confinanti = New System.Collections.ObjectModel.ObservableCollection(Of AmbienteConfinante)
    End Sub
    Public Event PropertyChanged(ByVal obj As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Friend access lets code in the same assembly write this field directly, which skips the
    ''' setter and raises no PropertyChanged.
    ''' </summary>
    Friend m_IsSelected As Boolean
    Public Overridable Property IsSelected() As Boolean
        Get
            Return m_IsSelected
        End Get
        Set(value As Boolean)
            ' Assigning the current value again raises nothing, so a two-way binding that writes
            ' back the same value does not fire a fresh notification.
            If value <> m_IsSelected Then
                m_IsSelected = value
                NotifyPropertyChanged("IsSelected")
            End If
        End Set
    End Property

End Class
Public Class AmbienteConfinante
    Implements System.ComponentModel.INotifyPropertyChanged
    Public Property sGuid As String
    Public Property Codice As String
    Public Property Descrizione As String
    Public Property Livello As String
    Public Property Confinante As Integer
    Public Property Tipo As Integer
    Public Property ImageV As String
    Public Property ColoreV As String
    Public Property Misura As String
    Public Property UMisura As String
    Public Property TipMisura As String
    Public Property Esposizione As String
    Public Property UMTrasmittanza As String
    Public Property Trasmittanza As Double
    Public Property Trasmmedia As Double
    Public Property bRisc As Boolean
    Public Property ValRisc As Double
    Public Property bRaff As Boolean
    Public Property ValRaff As Double
    Public Property TempCostante As Double = 0
    Public Property Sottrazioni As System.Collections.ObjectModel.ObservableCollection(Of AmbienteConfinante)
    Public Property IsExpanded As Boolean

    Public Sub New(Optional code As String = "")
        Codice = code
        ' Sottrazioni starts as an empty list rather than Nothing, and both bRisc and bRaff start
        ' True unless a caller clears them.
        Sottrazioni = New System.Collections.ObjectModel.ObservableCollection(Of AmbienteConfinante)
        bRaff = True
        bRisc = True
    End Sub
    Public Event PropertyChanged(ByVal obj As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub
    Friend m_IsSelected As Boolean
    Public Overridable Property IsSelected() As Boolean
        Get
            Return m_IsSelected
        End Get
        Set(value As Boolean)
            ' As in ElementoConfinante, only a real change of selection raises the event.
            If value <> m_IsSelected Then
                m_IsSelected = value
                NotifyPropertyChanged("IsSelected")
            End If
        End Set
    End Property

End Class
