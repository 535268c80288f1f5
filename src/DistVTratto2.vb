' Tree node one level below DistVTratto1, holding the same eight string values and an
' ObservableCollection of DistVTratto3 children that the constructor creates. Each string setter
' compares the new value with the stored one. Only when they differ does it store the value and
' raise PropertyChanged with the property's name, which must match the property name exactly for
' bindings to refresh. Option Compare Text makes the comparison case-insensitive, so a case-only
' edit is neither stored nor announced.
Option Compare Text
Imports System.ComponentModel
Imports System.Collections
Imports System.Collections.ObjectModel


Public Class DistVTratto2
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' All eight fields stay Nothing until they are set; assigning "" to one of them at that point
    ''' counts as no change, because VB string equality treats Nothing and "" as equal.
    ''' </summary>
    Private m_Guid As String
    Private m_descrizione As String
    Private m_padre As String
    Private m_guidPadre As String
    Private m_portata As String
    Private m_wve As String
    Private m_lunghezza As String
    Private m_trasmittanza As String


    Public Property Guid As String
        Get
            Return Me.m_Guid
        End Get
        Set(value As String)
            If Not Me.m_Guid = value Then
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
            If Not Me.m_descrizione = value Then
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
            If Not Me.m_padre = value Then
                Me.m_padre = value
                Me.NotifyPropertyChanged("Padre")
            End If
        End Set
    End Property
    Public Property GuidPadre As String
        Get
            Return Me.m_guidPadre
        End Get
        Set(value As String)
            ' Example: with m_guidPadre = Nothing and value = "", the two compare equal, so the
            ' field stays Nothing and GuidPadre still returns Nothing.
            If Not Me.m_guidPadre = value Then
                Me.m_guidPadre = value
                Me.NotifyPropertyChanged("GuidPadre")
            End If
        End Set
    End Property
    Public Property Portata As String
        Get
            Return Me.m_portata
        End Get
        Set(value As String)
            If Not Me.m_portata = value Then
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
            If Not Me.m_wve = value Then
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
            If Not Me.m_lunghezza = value Then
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
            If Not Me.m_trasmittanza = value Then
                Me.m_trasmittanza = value
                Me.NotifyPropertyChanged("Trasmittanza")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The constructor fills this, and reassigning it raises no event; ImageV and ColoreV below are
    ''' also automatic properties with no notification.
    ''' </summary>
    Public Property TrattiFigli3 As ObservableCollection(Of DistVTratto3)
    Public Property ImageV As String
    Public Property ColoreV As String
    Public Sub New()
        Me.TrattiFigli3 = New Collections.ObjectModel.ObservableCollection(Of DistVTratto3)
    End Sub

    ''' <summary>
    ''' Defaults to True; assignments raise no PropertyChanged.
    ''' </summary>
    Public Property IsExpanded As Boolean = True
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Friend: writes from within the assembly skip the IsSelected setter and its event.
    ''' </summary>
    Friend m_IsSelected As Boolean

    Public Overridable Property IsSelected() As Boolean
        Get
            Return m_IsSelected
        End Get
        Set(value As Boolean)
            ' Returning on an unchanged value keeps listeners from getting an event when the
            ' selection did not change.
            If value = m_IsSelected Then

                Return

            End If
            m_IsSelected = value
            NotifyPropertyChanged("IsSelected")
        End Set
    End Property
    ''' <summary>
    ''' Every notifying setter here calls this; the string passed becomes PropertyName on the event
    ''' args.
    ''' </summary>
    Public Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

End Class
