' Holds one node of a bindable tree: eight string values, each kept in a private field and
' published through PropertyChanged, plus an ObservableCollection of DistVTratto1 children that
' the constructor creates, so it is never Nothing right after construction. Each of those setters
' compares the incoming value with the stored one and stores and notifies only when they differ,
' so listeners get one event per real change. Under Option Compare Text the comparison ignores
' letter case. VB string equality also treats Nothing and "" as equal, so a case-only edit, or
' swapping Nothing for "", is dropped without storing anything or raising an event.
Option Compare Text
Imports System.ComponentModel
Imports System.Collections
Imports System.Collections.ObjectModel


Public Class DistVTratto
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' These fields start as Nothing, and the getters return Nothing until a setter stores a value
    ''' that compares unequal under the text comparison.
    ''' </summary>
    Private m_Guid As String
    Private m_descrizione As String
    Private m_padre As String
    Private m_Guidpadre As String
    Private m_portata As String
    Private m_wve As String
    Private m_lunghezza As String
    Private m_trasmittanza As String

    Public Property Guid As String
        Get
            Return Me.m_Guid
        End Get
        Set(value As String)
            ' Example: with m_Guid = "ab12", setting "AB12" compares equal here, so the field
            ' keeps "ab12" and no event is raised.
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
            Return Me.m_Guidpadre
        End Get
        Set(value As String)
            If Not Me.m_Guidpadre = value Then
                Me.m_Guidpadre = value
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
    ''' The constructor fills this, but the setter is automatic, so assigning a new collection
    ''' raises no PropertyChanged and listeners bound to the old collection keep it.
    ''' </summary>
    Public Property TrattiFigli1 As ObservableCollection(Of DistVTratto1)

    Public Property ImageV As String
    Public Property ColoreV As String
    Public Sub New()

        Me.TrattiFigli1 = New Collections.ObjectModel.ObservableCollection(Of DistVTratto1)
    End Sub

    ''' <summary>
    ''' Starts True and, like ImageV and ColoreV, is an automatic property that raises no change
    ''' event.
    ''' </summary>
    Public Property IsExpanded As Boolean = True
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Friend, so code in the same assembly can write it directly; doing so skips the IsSelected
    ''' setter and its notification.
    ''' </summary>
    Friend m_IsSelected As Boolean

    Public Overridable Property IsSelected() As Boolean
        Get
            Return m_IsSelected
        End Get
        Set(value As Boolean)
            ' The early return keeps a repeated assignment of the same value from raising a
            ' redundant event.
            If value = m_IsSelected Then

                Return

            End If
            m_IsSelected = value
            NotifyPropertyChanged("IsSelected")
        End Set
    End Property
    ''' <summary>
    ''' Public, so callers can raise the event for any name; RaiseEvent does nothing when no handler
    ''' is attached.
    ''' </summary>
    Public Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

End Class
