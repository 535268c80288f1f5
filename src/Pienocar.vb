' Two bindable data classes: one holds an air temperature plus a collection of records, and each
' record holds an integer water temperature and four Double values. Every property setter stores
' the value first and then raises PropertyChanged with the property's name, so bound views re-read
' it. Replacing ValoriAcqua swaps the whole collection and notifies. Items added to or removed
' from the collection are reported by ObservableCollection's own CollectionChanged event.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Public Class PrestazionePienoCar
    Implements INotifyPropertyChanged

    Public Sub New()
       
    End Sub

#Region "PROPERTIES"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises the event with no equality check, so assigning the same value still notifies. The
    ''' string passed must match the property name exactly, or bindings on that property won't
    ''' refresh.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _tempAria As Integer
    Public Property TempAria() As Integer
        Get
            Return _tempAria
        End Get
        Set(ByVal value As Integer)
            _tempAria = value
            OnPropertyChanged("TempAria")
        End Set
    End Property

    ''' <summary>
    ''' Created with the object, so ValoriAcqua is never Nothing unless a caller assigns Nothing
    ''' through the setter.
    ''' </summary>
    Private _valoriAcqua As New ObservableCollection(Of ValorePrestazione)
    Public Overridable Property ValoriAcqua() As ObservableCollection(Of ValorePrestazione)
        Get
            Return _valoriAcqua
        End Get
        Set(ByVal value As ObservableCollection(Of ValorePrestazione))
            ' Handlers attached to the old collection's CollectionChanged stay on the old
            ' instance. The notification below lets bindings switch to the new one.
            _valoriAcqua = value
            OnPropertyChanged("ValoriAcqua")
        End Set
    End Property
#End Region

End Class

Public Class ValorePrestazione
    Implements INotifyPropertyChanged

    Public Sub New()

    End Sub

#Region "PROPERTIES"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Same notification pattern as in PrestazionePienoCar: no equality check, and the name must
    ''' match the property.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _tempAcqua As Integer
    Public Property TempAcqua() As Integer
        Get
            Return _tempAcqua
        End Get
        Set(ByVal value As Integer)
            _tempAcqua = value
            OnPropertyChanged("TempAcqua")
        End Set
    End Property

    ''' <summary>
    ''' The Double values are stored as given, with no range or NaN checks.
    ''' </summary>
    Private _ph As Double
    Public Property Ph() As Double
        Get
            Return _ph
        End Get
        Set(ByVal value As Double)
            _ph = value
            OnPropertyChanged("Ph")
        End Set
    End Property

    Private _copGue As Double
    Public Property CopGue() As Double
        Get
            Return _copGue
        End Get
        Set(ByVal value As Double)
            _copGue = value
            OnPropertyChanged("CopGue")
        End Set
    End Property

    Private _prh As Double
    Public Property Prh() As Double
        Get
            Return _prh
        End Get
        Set(ByVal value As Double)
            _prh = value
            OnPropertyChanged("Prh")
        End Set
    End Property

    Private _paux As Double
    Public Property Paux() As Double
        Get
            Return _paux
        End Get
        Set(ByVal value As Double)
            _paux = value
            OnPropertyChanged("Paux")
        End Set
    End Property

#End Region

End Class
