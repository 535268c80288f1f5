' Holds data objects for components. TipoComponente is a named group that owns an
' ObservableCollection of DettaglioComponente entries. Each entry carries string properties in
' Verifica*, Ico*, Colore* and ico*Visible groups plus a Double Trasmittanza, and
' RisultatoComponente holds one named Double value with description, Um and Ttip text.
' DettaglioComponente and RisultatoComponente implement INotifyPropertyChanged: most of their
' setters compare the new value with the stored one, and only on a difference store it and call
' NotifyPropertyChanged with the property name. The remaining properties, and all of
' TipoComponente, are plain storage that raise nothing. Option Compare Text makes every String <>
' in those setters a case-insensitive text comparison.
Option Compare Text

'''<summary>
'''Classe dell'oggetto Componente
'''</summary>
Public Class TipoComponente

    '###########################################################################################################################################
    '###########################################################################################################################################
    '###########################################################################################################################################
    'PROPERTY
    '###########################################################################################################################################

#Region "Property"
#Region "Campi Oggetto"

    Private _Nome As String
    Private _ImageV As String
    Private _ColoreV As String
    ''' <summary>
    ''' Backing store for the child entries; the constructor always fills it with an empty
    ''' collection, so it is non-null until someone assigns Nothing through the setter.
    ''' </summary>
    Private _DettaglioComponente1 As ObjectModel.ObservableCollection(Of DettaglioComponente)

    ''' <summary>
    ''' Plain flags with no change notification, so listeners are not told when code changes them.
    ''' </summary>
    Private _IsExpanded As Boolean
    Private _IsSelected As Boolean

#End Region

#Region "Proprietà Pubbliche"

    ''' <summary>
    ''' Assigns the name directly and creates the child collection, so a new group is ready for Add
    ''' calls without further setup.
    ''' </summary>
    Public Sub New(ByVal name As String)
        MyBase.New()
        Nome = name
        ' Creating the collection here lets callers add entries at once; adding or removing items
        ' raises the collection's own change events, which TipoComponente itself does not.
        DettaglioComponente1 = New ObjectModel.ObservableCollection(Of DettaglioComponente)()
    End Sub

    ''' <summary>
    ''' Unlike the same-named property in the classes below, this setter stores every value, even
    ''' one differing only in letter case, and notifies nobody.
    ''' </summary>
    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            _Nome = value
        End Set
    End Property
    Public Property ImageV() As String
        Get
            Return _ImageV
        End Get
        Set(ByVal value As String)
            _ImageV = value
        End Set
    End Property
    Public Property ColoreV() As String
        Get
            Return _ColoreV
        End Get
        Set(ByVal value As String)
            _ColoreV = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning a new collection raises no event, so anything subscribed to the old instance's
    ''' CollectionChanged keeps watching the old one; assigning Nothing makes later Add calls on
    ''' this property throw NullReferenceException.
    ''' </summary>
    Public Property DettaglioComponente1() As ObjectModel.ObservableCollection(Of DettaglioComponente)
        Get
            Return _DettaglioComponente1
        End Get
        Set(ByVal value As ObjectModel.ObservableCollection(Of DettaglioComponente))
            _DettaglioComponente1 = value
        End Set
    End Property


    Public Property IsExpanded() As Boolean
        Get
            Return _IsExpanded
        End Get
        Set(ByVal value As Boolean)
            _IsExpanded = value
        End Set
    End Property
    Public Property IsSelected() As Boolean
        Get
            Return _IsSelected
        End Get
        Set(ByVal value As Boolean)
            _IsSelected = value
        End Set
    End Property

#End Region

#End Region '/PROPERTY


End Class
''' <summary>
''' Change-notifying detail entry; only the setters that call NotifyPropertyChanged are visible to
''' listeners, the rest change silently.
''' </summary>
Public Class DettaglioComponente
    Implements System.ComponentModel.INotifyPropertyChanged
    ' Declare the property changed event
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ' OnPropertyChanged function. Accepts a string whose value represents a property being changed.
    ' Raises the PropertyChanged event if any handlers are actually registered.
    Public Sub NotifyPropertyChanged(ByVal propertyName As String)
        'If called in constructor then OnPropertyChanged handler may be nothing (no data binding specified yet)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

#Region "Declare all locals variables, setting them to null value"
    ''' <summary>
    ''' These fields start as String.Empty, so every guarded setter has a non-null value to compare
    ''' against on its first call; the private fields declared later beside their properties start
    ''' as Nothing instead.
    ''' </summary>
    Private m_Nome As String = String.Empty
    Private m_VerificaMassa As String = String.Empty
    Private m_IcoVerificaMassa As String = String.Empty

    Private m_VerificaTPeriodica As String = String.Empty
    Private m_IcoVerificaTPeriodica As String = String.Empty

    Private m_VerificaIgroSup As String = String.Empty
    Private m_IcoVerificaIgroSup As String = String.Empty

    ''' <summary>
    ''' Each check keeps a value string and an icon string as separate fields, with its colour and
    ''' visibility strings declared further down, and each is set and notified on its own.
    ''' </summary>
    Private m_VerificaIgroInter As String = String.Empty
    Private m_IcoVerificaIgroInter As String = String.Empty

    Private m_Descrizione As String = String.Empty
    Private m_Codice As String = String.Empty

    Private m_ColoreVerificaT As String = String.Empty

    Private m_lblTrasmittanza As String = String.Empty
    Private m_ColoreVerificaMassa As String = String.Empty
    Private m_ColoreVerificaTPeriodica As String = String.Empty
    Private m_ColoreVerificaIgroSup As String = String.Empty
    Private m_ColoreVerificaIgroInter As String = String.Empty

    Private m_icoMsVisible As String = String.Empty
    Private m_icoTpVisible As String = String.Empty
    Private m_icoTrasmVisible As String = String.Empty

    Private m_icoVIgroSupVisible As String = String.Empty
    Private m_icoVIgroIntVisible As String = String.Empty
    ''' <summary>
    ''' 0.0F is a Single literal widened to Double zero.
    ''' </summary>
    Private m_Trasmittanza As Double = 0.0F
#End Region

    ' Public Properties follow
    Public Property VerificaMassa() As String
        Get
            Return m_VerificaMassa
        End Get
        Set(ByVal value As String)

            ' Because of Option Compare Text this comparison ignores letter case: with "OK"
            ' stored, setting "ok" counts as equal, so the field keeps "OK" and no event is
            ' raised.
            If value <> m_VerificaMassa Then

                m_VerificaMassa = value
                ' The field is updated before the event, so a handler that reads VerificaMassa
                ' back sees the new value; the same order holds in every guarded setter.
                NotifyPropertyChanged("VerificaMassa")
            End If
        End Set
    End Property

    Public Property IcoVerificaMassa() As String
        Get
            Return m_IcoVerificaMassa
        End Get
        Set(ByVal value As String)

            ' Same guard as VerificaMassa: a value equal apart from letter case is neither stored
            ' nor announced.
            If value <> m_IcoVerificaMassa Then

                m_IcoVerificaMassa = value
                NotifyPropertyChanged("IcoVerificaMassa")
            End If
        End Set
    End Property

    Public Property VerificaTPeriodica() As String
        Get
            Return m_VerificaTPeriodica
        End Get
        Set(ByVal value As String)

            If value <> m_VerificaTPeriodica Then

                m_VerificaTPeriodica = value
                NotifyPropertyChanged("VerificaTPeriodica")
            End If
        End Set
    End Property

    Public Property IcoVerificaTPeriodica() As String
        Get
            Return m_IcoVerificaTPeriodica
        End Get
        Set(ByVal value As String)

            If value <> m_IcoVerificaTPeriodica Then

                m_IcoVerificaTPeriodica = value
                NotifyPropertyChanged("IcoVerificaTPeriodica")
            End If
        End Set
    End Property

    Public Property VerificaIgroSup() As String
        Get
            Return m_VerificaIgroSup
        End Get
        Set(ByVal value As String)

            ' Each guarded setter raises at most one event per call, and none when the value
            ' compares equal.
            If value <> m_VerificaIgroSup Then

                m_VerificaIgroSup = value
                NotifyPropertyChanged("VerificaIgroSup")
            End If
        End Set
    End Property

    Public Property IcoVerificaIgroSup() As String
        Get
            Return m_IcoVerificaIgroSup
        End Get
        Set(ByVal value As String)

            If value <> m_IcoVerificaIgroSup Then

                m_IcoVerificaIgroSup = value
                NotifyPropertyChanged("IcoVerificaIgroSup")
            End If
        End Set
    End Property

    Public Property VerificaIgroInter() As String
        Get
            Return m_VerificaIgroInter
        End Get
        Set(ByVal value As String)

            If value <> m_VerificaIgroInter Then

                m_VerificaIgroInter = value
                NotifyPropertyChanged("VerificaIgroInter")
            End If
        End Set
    End Property

    Public Property IcoVerificaIgroInter() As String
        Get
            Return m_IcoVerificaIgroInter
        End Get
        Set(ByVal value As String)

            If value <> m_IcoVerificaIgroInter Then

                m_IcoVerificaIgroInter = value
                NotifyPropertyChanged("IcoVerificaIgroInter")
            End If
        End Set
    End Property

    Public Property Nome() As String
        Get
            Return m_Nome
        End Get
        Set(ByVal value As String)

            ' The string passed must match the property name exactly, because listeners use it to
            ' know which property changed; renaming the property without editing the literal
            ' silently breaks notifications.
            If value <> m_Nome Then

                m_Nome = value
                NotifyPropertyChanged("Nome")
            End If
        End Set
    End Property
    Public Property Codice() As String
        Get
            Return m_Codice
        End Get
        Set(ByVal value As String)

            If value <> m_Codice Then

                m_Codice = value
                NotifyPropertyChanged("Codice")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The visibility values are held as strings, so they follow the same case-insensitive text
    ''' comparison as the other strings rather than a Boolean test.
    ''' </summary>
    Public Property icoMsVisible() As String
        Get
            Return m_icoMsVisible
        End Get
        Set(ByVal value As String)

            If value <> m_icoMsVisible Then

                m_icoMsVisible = value
                NotifyPropertyChanged("icoMsVisible")
            End If
        End Set
    End Property

    Public Property icoVIgroSupVisible() As String
        Get
            Return m_icoVIgroSupVisible
        End Get
        Set(ByVal value As String)

            If value <> m_icoVIgroSupVisible Then

                m_icoVIgroSupVisible = value
                NotifyPropertyChanged("icoVIgroSupVisible")
            End If
        End Set
    End Property

    Public Property icoVIgroIntVisible() As String
        Get
            Return m_icoVIgroIntVisible
        End Get
        Set(ByVal value As String)

            If value <> m_icoVIgroIntVisible Then

                m_icoVIgroIntVisible = value
                NotifyPropertyChanged("icoVIgroIntVisible")
            End If
        End Set
    End Property

    Public Property icoTpVisible() As String
        Get
            Return m_icoTpVisible
        End Get
        Set(ByVal value As String)

            If value <> m_icoTpVisible Then

                m_icoTpVisible = value
                NotifyPropertyChanged("icoTpVisible")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Repeating the current value, in any letter case, produces no PropertyChanged event.
    ''' </summary>
    Public Property icoTrasmVisible() As String
        Get
            Return m_icoTrasmVisible
        End Get
        Set(ByVal value As String)

            If value <> m_icoTrasmVisible Then

                m_icoTrasmVisible = value
                NotifyPropertyChanged("icoTrasmVisible")
            End If
        End Set
    End Property


    Public Property Descrizione() As String
        Get
            Return m_Descrizione
        End Get
        Set(ByVal value As String)

            If value <> m_Descrizione Then

                m_Descrizione = value
                NotifyPropertyChanged("Descrizione")
            End If
        End Set
    End Property

    ''' <summary>
    ''' sGuid, id, Tipo, ImageV and ColoreV are plain storage: setting them raises no
    ''' PropertyChanged event, so listeners never learn of the change.
    ''' </summary>
    Private _sGuid As String
    Public Property sGuid() As String
        Get
            Return _sGuid
        End Get
        Set(ByVal value As String)
            _sGuid = value
        End Set
    End Property


    Private _id As String
    Public Property id() As String
        Get
            Return _id
        End Get
        Set(ByVal value As String)
            _id = value
        End Set
    End Property

    Private _Tipo As String
    Public Property Tipo() As String
        Get
            Return _Tipo
        End Get
        Set(ByVal value As String)
            _Tipo = value
        End Set
    End Property
    Private _ImageV As String
    Public Property ImageV() As String
        Get
            Return _ImageV
        End Get
        Set(ByVal value As String)
            _ImageV = value
        End Set
    End Property
    Private _ColoreV As String
    Public Property ColoreV() As String
        Get
            Return _ColoreV
        End Get
        Set(ByVal value As String)
            _ColoreV = value
        End Set
    End Property


    ''' <summary>
    ''' Numeric property with the same guard but a Double comparison, so letter case plays no part
    ''' here.
    ''' </summary>
    Public Property Trasmittanza() As Double
        Get
            Return m_Trasmittanza
        End Get
        Set(ByVal value As Double)

            ' Setting the current value raises nothing, but NaN compares unequal to itself, so
            ' once the field holds NaN, every further assignment of NaN is stored and notified
            ' again.
            If value <> m_Trasmittanza Then

                m_Trasmittanza = value
                NotifyPropertyChanged("Trasmittanza")
            End If
        End Set
    End Property
    ''' <summary>
    ''' IsExpanded and IsSelected copy TipoComponente's flags and likewise raise no notification.
    ''' </summary>
    Private _IsExpanded As Boolean
    Public Property IsExpanded() As Boolean
        Get
            Return _IsExpanded
        End Get
        Set(ByVal value As Boolean)
            _IsExpanded = value
        End Set
    End Property
    Private _IsSelected As Boolean
    Public Property IsSelected() As Boolean
        Get
            Return _IsSelected
        End Get
        Set(ByVal value As Boolean)
            _IsSelected = value
        End Set
    End Property

    ''' <summary>
    ''' VerificaT and IcoVerificaT change silently, while ColoreVerificaT below raises
    ''' PropertyChanged; code that updates all three sees only the colour change announced.
    ''' </summary>
    Private _VerificaT As String
    Public Property VerificaT() As String
        Get
            Return _VerificaT
        End Get
        Set(ByVal value As String)
            _VerificaT = value
        End Set
    End Property
    Private _IcoVerificaT As String
    Public Property IcoVerificaT() As String
        Get
            Return _IcoVerificaT
        End Get
        Set(ByVal value As String)
            _IcoVerificaT = value
        End Set
    End Property
    ''' <summary>
    ''' Guarded and notified like the other Colore* properties.
    ''' </summary>
    Public Property ColoreVerificaT() As String
        Get
            Return m_ColoreVerificaT
        End Get
        Set(ByVal value As String)

            If value <> m_ColoreVerificaT Then

                m_ColoreVerificaT = value
                NotifyPropertyChanged("ColoreVerificaT")
            End If
        End Set
    End Property

    Public Property lblTrasmittanza() As String
        Get
            Return m_lblTrasmittanza
        End Get
        Set(ByVal value As String)

            ' With Option Compare Text, a label differing from the stored one only by letter case
            ' is neither stored nor announced.
            If value <> m_lblTrasmittanza Then

                m_lblTrasmittanza = value
                NotifyPropertyChanged("lblTrasmittanza")
            End If
        End Set
    End Property
    Public Property ColoreVerificaMassa() As String
        Get
            Return m_ColoreVerificaMassa
        End Get
        Set(ByVal value As String)

            If value <> m_ColoreVerificaMassa Then

                m_ColoreVerificaMassa = value
                NotifyPropertyChanged("ColoreVerificaMassa")
            End If
        End Set
    End Property
    Public Property ColoreVerificaTPeriodica() As String
        Get
            Return m_ColoreVerificaTPeriodica
        End Get
        Set(ByVal value As String)

            If value <> m_ColoreVerificaTPeriodica Then

                m_ColoreVerificaTPeriodica = value
                NotifyPropertyChanged("ColoreVerificaTPeriodica")
            End If
        End Set
    End Property

    Public Property ColoreVerificaIgroSup() As String
        Get
            Return m_ColoreVerificaIgroSup
        End Get
        Set(ByVal value As String)

            If value <> m_ColoreVerificaIgroSup Then

                m_ColoreVerificaIgroSup = value
                NotifyPropertyChanged("ColoreVerificaIgroSup")
            End If
        End Set
    End Property
    Public Property ColoreVerificaIgroInter() As String
        Get
            Return m_ColoreVerificaIgroInter
        End Get
        Set(ByVal value As String)

            If value <> m_ColoreVerificaIgroInter Then

                m_ColoreVerificaIgroInter = value
                NotifyPropertyChanged("ColoreVerificaIgroInter")
            End If
        End Set
    End Property

    ' Constructor. Performs field initializations.
    Public Sub New(ByVal name As String)
        MyBase.New()
        ' The name goes through the guarded Nome setter, and no handler can be attached yet, so
        ' RaiseEvent does nothing here; a name that compares equal to the initial empty field is
        ' skipped entirely.
        Nome = name
    End Sub

End Class

''' <summary>
''' Change-notifying holder for one result; every public property here uses the compare-then-notify
''' setter, so all changes after construction are announced.
''' </summary>
Public Class RisultatoComponente
    Implements System.ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' The String fields start as String.Empty, giving the first comparison in each setter a
    ''' non-null baseline.
    ''' </summary>
    Private m_Nome As String = String.Empty
    Private m_Descrizione As String = String.Empty
    Private m_Um As String = String.Empty
    Private m_Ttip As String = String.Empty
    ''' <summary>
    ''' Starts at Double zero through a widened Single literal, so setting Valore to 0 on a fresh
    ''' object raises no event.
    ''' </summary>
    Private m_Valore As Double = 0.0F
    ' Declare the property changed event
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ' OnPropertyChanged function. Accepts a string whose value represents a property being changed.
    ' Raises the PropertyChanged event if any handlers are actually registered.
    Public Sub NotifyPropertyChanged(ByVal propertyName As String)
        'If called in constructor then OnPropertyChanged handler may be nothing (no data binding specified yet)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

    Public Property Nome() As String
        Get
            Return m_Nome
        End Get
        Set(ByVal value As String)

            If value <> m_Nome Then

                m_Nome = value
                NotifyPropertyChanged("Nome")
            End If
        End Set
    End Property

    Public Property Descrizione() As String
        Get
            Return m_Descrizione
        End Get
        Set(ByVal value As String)

            If value <> m_Descrizione Then

                m_Descrizione = value
                NotifyPropertyChanged("Descrizione")
            End If
        End Set
    End Property


    Public Property Um() As String
        Get
            Return m_Um
        End Get
        Set(ByVal value As String)

            ' A unit string that differs only in letter case is treated as unchanged.
            If value <> m_Um Then

                m_Um = value
                NotifyPropertyChanged("Um")
            End If
        End Set
    End Property


    Public Property Ttip() As String
        Get
            Return m_Ttip
        End Get
        Set(ByVal value As String)

            ' Same case-insensitive guard; the tooltip text keeps its old letter case when the new
            ' value differs only by case.
            If value <> m_Ttip Then

                m_Ttip = value
                NotifyPropertyChanged("Ttip")
            End If
        End Set
    End Property


    Public Property Valore() As Double
        Get
            Return m_Valore
        End Get
        Set(ByVal value As Double)

            ' Double comparison: equal values are skipped, while NaN never compares equal, so
            ' assigning NaN always stores it and raises the event.
            If value <> m_Valore Then

                m_Valore = value
                ' The field is written before the event, so a handler reading Valore sees the new
                ' number.
                NotifyPropertyChanged("Valore")
            End If
        End Set
    End Property
End Class
