' Tree node between DistVTratto and DistVTratto2, holding the same eight notifying string values,
' two plain strings ImageV and ColoreV kept in explicit fields, and an ObservableCollection of
' DistVTratto2 children created in the constructor. Setters store and notify only when the new
' value differs under Option Compare Text, which ignores case. VB string equality also treats
' Nothing as "", so those swaps are silent. IsSelected follows the same early-return pattern,
' while IsExpanded, ImageV, ColoreV and TrattiFigli2 raise nothing when assigned.
Option Compare Text
Imports System.ComponentModel
Imports System.Collections
Imports System.Collections.ObjectModel


Public Class DistVTratto1
    Implements INotifyPropertyChanged

    Private m_Guid As String
    Private m_descrizione As String
    Private m_padre As String
    Private m_GuidPadre As String
    Private m_portata As String
    Private m_wve As String
    Private m_lunghezza As String
    Private m_trasmittanza As String
    Private _ImageV As String
    Private _ColoreV As String

    Public Property Guid As String
        Get
            Return Me.m_Guid
        End Get
        Set(value As String)
            ' Case-only edits are ignored: with m_Guid = "x1", setting "X1" keeps "x1" and raises
            ' nothing, so a display bound to Guid keeps showing the lowercase form.
            If Not m_Guid = value Then
                Me.m_Guid = value
                Me.NotifyPropertyChanged("Guid")
            End If
        End Set
    End Property
    Public Property Descrizione As String
        Get
            Return Me.m_descrizione
        End Get
        Set(value As String)
            If Not m_descrizione = value Then
                Me.m_descrizione = value
                Me.NotifyPropertyChanged("Descrizione")
            End If
        End Set
    End Property
    Public Property Padre As String
        Get
            Return Me.m_padre
        End Get
        Set(value As String)
            If Not m_padre = value Then
                Me.m_padre = value
                Me.NotifyPropertyChanged("Padre")
            End If
        End Set
    End Property
    Public Property GuidPadre As String
        Get
            Return Me.m_GuidPadre
        End Get
        Set(value As String)
            If Not m_GuidPadre = value Then
                Me.m_GuidPadre = value
                Me.NotifyPropertyChanged("GuidPadre")
            End If
        End Set
    End Property
    Public Property Portata As String
        Get
            Return Me.m_portata
        End Get
        Set(value As String)
            If Not m_portata = value Then
                Me.m_portata = value
                Me.NotifyPropertyChanged("Portata")
            End If
        End Set
    End Property
    Public Property Wve As String
        Get
            Return Me.m_wve
        End Get
        Set(value As String)
            If Not m_wve = value Then
                Me.m_wve = value
                Me.NotifyPropertyChanged("Wve")
            End If
        End Set
    End Property
    Public Property Lunghezza As String
        Get
            Return Me.m_lunghezza
        End Get
        Set(value As String)
            If Not m_lunghezza = value Then
                Me.m_lunghezza = value
                Me.NotifyPropertyChanged("Lunghezza")
            End If
        End Set
    End Property
    Public Property Trasmittanza As String
        Get
            Return Me.m_trasmittanza
        End Get
        Set(value As String)
            If Not m_trasmittanza = value Then
                Me.m_trasmittanza = value
                Me.NotifyPropertyChanged("Trasmittanza")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Unlike the properties above, this setter always overwrites the field and never calls
    ''' NotifyPropertyChanged, so a bound view sees a new ImageV only when it next reads the
    ''' property on its own.
    ''' </summary>
    Public Property ImageV As String
        Get
            Return _ImageV
        End Get
        Set(ByVal Value As String)
            _ImageV = Value
        End Set
    End Property
    ''' <summary>
    ''' Works like ImageV: the value is stored as given, case-only changes included, and no event is
    ''' raised.
    ''' </summary>
    Public Property ColoreV As String
        Get
            Return _ColoreV
        End Get
        Set(ByVal Value As String)
            _ColoreV = Value
        End Set
    End Property

    ''' <summary>
    ''' TrattiFigli2 is declared further down as an automatic property; creating it here lets
    ''' children be added to a new node right away.
    ''' </summary>
    Public Sub New()
        Me.TrattiFigli2 = New Collections.ObjectModel.ObservableCollection(Of DistVTratto2)
    End Sub

    Public Property IsExpanded As Boolean = True
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Friend field: writes from the same assembly bypass the setter below, so no IsSelected event
    ''' fires for them.
    ''' </summary>
    Friend m_IsSelected As Boolean

    Public Overridable Property IsSelected() As Boolean
        Get
            Return m_IsSelected
        End Get
        Set(value As Boolean)
            ' Setting the same value twice raises one event, not two.
            If value = m_IsSelected Then

                Return

            End If
            m_IsSelected = value
            NotifyPropertyChanged("IsSelected")
        End Set
    End Property
    ''' <summary>
    ''' The setter raises no notification, so replacing the collection goes unseen by listeners;
    ''' adding or removing items is reported by the collection's own CollectionChanged event.
    ''' </summary>
    Public Property TrattiFigli2 As Global.System.Collections.ObjectModel.ObservableCollection(Of DistVTratto2)
    ''' <summary>
    ''' Raises PropertyChanged with this instance as sender; with no subscribers RaiseEvent does
    ''' nothing.
    ''' </summary>
    Public Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
End Class
