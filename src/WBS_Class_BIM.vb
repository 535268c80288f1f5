' Models a four-level tree of building data for data binding: an EdificioFabbricato holds
' ZonaFabbricato items in Zone, each zone holds AmbienteFabbricato items in Ambienti, and each of
' those holds ElementoFabbricato items in Elementi. Every class raises PropertyChanged only when
' its Nome or Descrizione text or its IsSelected flag actually changes. sGuid, ImageV, ColoreV,
' IsExpanded and the child collections are plain auto-properties that announce nothing when
' reassigned, while the ObservableCollection children report their own adds and removes.
Option Compare Text

Imports System.ComponentModel
Imports System.Collections.ObjectModel

Public Class EdificioFabbricato : Implements INotifyPropertyChanged
    Private m_Nome As String = String.Empty
    Public Property Nome As String
        Get
            Return m_Nome
        End Get
        Set(value As String)
            ' Because Option Compare Text is on, this equality check ignores letter case, so
            ' changing "Atrio" to "ATRIO" keeps the old text and raises no event; the same holds
            ' for every Nome and Descrizione setter in this file.
            If value = m_Nome Then Return
            m_Nome = value
            NotifyPropertyChanged("Nome")
        End Set
    End Property

    Public Property sGuid As String

    Public Property ImageV As String

    Public Property ColoreV As String
    ''' <summary>
    ''' Both constructors start Zone as an empty collection; assigning a different collection later
    ''' raises no PropertyChanged, so listeners are not told about the new instance.
    ''' </summary>
    Public Property Zone As ObservableCollection(Of ZonaFabbricato)
    Public Property IsExpanded As Boolean
    ''' <summary>
    ''' Friend backing field: code in the same assembly that writes it directly changes the
    ''' selection without any IsSelected notification.
    ''' </summary>
    Friend m_IsSelected As Boolean
    Public Overridable Property IsSelected As Boolean
        Get
            Return m_IsSelected
        End Get
        Set(value As Boolean)
            ' The inequality guard keeps repeated writes of the same value silent, so each real
            ' change raises exactly one notification.
            If value <> m_IsSelected Then
                m_IsSelected = value
                NotifyPropertyChanged("IsSelected")
            End If
        End Set
    End Property
    ' Parameterless, so the vmMainImpianto resource in Application.xaml can be created.
    Sub New()
        Me.New("")
    End Sub
    ''' <summary>
    ''' Setting Nome through the property would raise PropertyChanged, but no handler can be
    ''' attached yet inside the constructor; with an empty name the setter returns early because it
    ''' equals the initial String.Empty.
    ''' </summary>
    Sub New(ByVal name As String)
        Me.Nome = name
        Me.Zone = New ObservableCollection(Of ZonaFabbricato)
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

End Class

Public Class ZonaFabbricato
    Implements INotifyPropertyChanged
    Private m_Nome As String = String.Empty
    Public Property Nome As String
        Get
            Return m_Nome
        End Get
        Set(value As String)
            If value = m_Nome Then Return
            m_Nome = value
            NotifyPropertyChanged("Nome")
        End Set
    End Property
    Public Property sGuid As String
    Public Property ImageV As String
    Public Property ColoreV As String
    ''' <summary>
    ''' The constructor fills this with an empty collection, ready for AmbienteFabbricato items to
    ''' be added.
    ''' </summary>
    Public Property Ambienti As ObservableCollection(Of AmbienteFabbricato)
    Public Property IsExpanded As Boolean
    Friend m_IsSelected As Boolean
    Public Overridable Property IsSelected As Boolean
        Get
            Return m_IsSelected
        End Get
        Set(value As Boolean)
            If value <> m_IsSelected Then
                m_IsSelected = value
                NotifyPropertyChanged("IsSelected")
            End If
        End Set
    End Property
    Sub New(ByVal name As String)
        Me.Nome = name
        Me.Ambienti = New ObservableCollection(Of AmbienteFabbricato)
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
End Class

Public Class AmbienteFabbricato
    Implements INotifyPropertyChanged
    Private m_Nome As String = String.Empty
    Public Property Nome As String
        Get
            Return m_Nome
        End Get
        Set(value As String)
            If value = m_Nome Then Return
            m_Nome = value
            NotifyPropertyChanged("Nome")
        End Set
    End Property
    Public Property sGuid As String
    Public Property ImageV As String
    Public Property ColoreV As String
    Public Property Elementi As ObservableCollection(Of ElementoFabbricato)
    Public Property IsExpanded As Boolean
    Friend m_IsSelected As Boolean
    Public Overridable Property IsSelected As Boolean
        Get
            Return m_IsSelected
        End Get
        Set(value As Boolean)
            If value <> m_IsSelected Then
                m_IsSelected = value
                NotifyPropertyChanged("IsSelected")
            End If
        End Set
    End Property
    Sub New(ByVal name As String)
        Me.Nome = name
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
End Class

Public Class ElementoFabbricato
    Implements INotifyPropertyChanged

    Private m_desrizione As String = String.Empty
    ''' <summary>
    ''' Descrizione plays the role Nome has in the other three classes; this leaf class has no child
    ''' collection, although it still carries IsExpanded.
    ''' </summary>
    Public Property Descrizione As String
        Get
            Return m_desrizione
        End Get
        Set(value As String)
            If value = m_desrizione Then Return
            m_desrizione = value
            NotifyPropertyChanged("Descrizione")
        End Set
    End Property

    Public Property sGuid As String

    Public Property ImageV As String

    Public Property ColoreV As String

    Public Property IsExpanded As Boolean
    ''' <summary>
    ''' As in the other classes, writing this field directly skips the notification raised by the
    ''' IsSelected setter.
    ''' </summary>
    Friend m_IsSelected As Boolean
    Public Overridable Property IsSelected As Boolean
        Get
            Return m_IsSelected
        End Get
        Set(value As Boolean)
            If value <> m_IsSelected Then
                m_IsSelected = value
                NotifyPropertyChanged("IsSelected")
            End If
        End Set
    End Property
    Sub New(ByVal descr As String)
        Me.Descrizione = descr
    End Sub


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Public, so outside code can raise a change for any property name, for example after
    ''' reassigning ImageV or ColoreV, which their auto-properties never announce.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
End Class
