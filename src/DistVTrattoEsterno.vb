' Tree node above DistVTratto: it carries the same eight notifying string values and owns an
' ObservableCollection of DistVTratto nodes. Those nodes hold DistVTratto1, which holds
' DistVTratto2, so one instance roots that whole chain. Setters store and notify only when the
' values differ as judged by Option Compare Text, which ignores letter case. Selection uses the
' same early-return pattern, while IsExpanded, ImageV, ColoreV and the child collection raise no
' events.
Option Compare Text
Imports System.ComponentModel
Imports System.Collections
Imports System.Collections.ObjectModel


Public Class DistVTrattoEsterno
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The strings start as Nothing; because Nothing equals "" under VB string comparison, setting
    ''' a never-set value to "" is ignored.
    ''' </summary>
    Private m_Guid As String
    Private m_descrizione As String
    Private m_padre As String
    Private m_guidpadre As String
    Private m_portata As String
    Private m_wve As String
    Private m_lunghezza As String
    Private m_trasmittanza As String

    Public Property Guid As String
        Get
            Return Me.m_Guid
        End Get
        Set(value As String)
            ' Example: with m_Guid = "abc", the value "ABC" compares equal under Option Compare
            ' Text, so the stored text stays "abc" and no Guid event is raised.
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
            Return Me.m_guidpadre
        End Get
        Set(value As String)
            If Not Me.m_guidpadre = value Then
                Me.m_guidpadre = value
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
    Public Property ImageV As String
    Public Property ColoreV As String
    ''' <summary>
    ''' The constructor creates this, and each child DistVTratto creates its own TrattiFigli1, so a
    ''' freshly built node can be filled level by level without creating collections first.
    ''' </summary>
    Public Property TrattiFigli As ObservableCollection(Of DistVTratto)
    Public Sub New()
        Me.TrattiFigli = New Collections.ObjectModel.ObservableCollection(Of DistVTratto)
    End Sub

    ''' <summary>
    ''' Starts True; no event is raised when it changes.
    ''' </summary>
    Public Property IsExpanded As Boolean = True
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Friend, so code in the same assembly may set it directly, bypassing the event in the
    ''' IsSelected setter.
    ''' </summary>
    Friend m_IsSelected As Boolean

    Public Overridable Property IsSelected() As Boolean
        Get
            Return m_IsSelected
        End Get
        Set(value As Boolean)
            ' An equal value means there is nothing to report, so the setter leaves without
            ' touching the field.
            If value = m_IsSelected Then

                Return

            End If
            m_IsSelected = value
            NotifyPropertyChanged("IsSelected")
        End Set
    End Property
    Public Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

End Class
