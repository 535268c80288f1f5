' Holds the text values of one tree node, its own identifier and the identifier and name of its
' parent, for binding to a view through INotifyPropertyChanged. The setters in the first region
' and IsSelected pass through NotifyPropertyChanged and raise PropertyChanged only when the value
' actually changes. ImageV, ColoreV and IsExpanded are stored without raising anything, so a bound
' view sees their later changes only when it reads them again. New instances start expanded.
Option Compare Text

Imports System.ComponentModel

Public Class DistVTratto3
    Implements INotifyPropertyChanged

#Region "Proprietà dinamiche"

    Public Property Guid() As String
        Get
            Return m_Guid
        End Get
        Set(ByVal value As String)
            ' Option Compare Text makes this comparison case-insensitive, so assigning "ABC" over
            ' "abc" neither stores the new casing nor raises PropertyChanged. The same holds for
            ' every string setter in this region.
            If (m_Guid <> value) Then
                m_Guid = value
                NotifyPropertyChanged("Guid")
            End If
        End Set
    End Property
    Private m_Guid As String
    Public Property Descrizione() As String
        Get
            Return m_descrizione
        End Get
        Set(ByVal value As String)
            If (m_descrizione <> value) Then
                m_descrizione = value
                NotifyPropertyChanged("Descrizione")
            End If
        End Set
    End Property
    Private m_descrizione As String

    Public Property Padre() As String
        Get
            Return m_padre
        End Get
        Set(ByVal value As String)
            If (m_padre <> value) Then
                m_padre = value
                NotifyPropertyChanged("Padre")
            End If
        End Set
    End Property
    Private m_padre As String


    Public Property GuidPadre() As String
        Get
            Return m_guidPadre
        End Get
        Set(ByVal value As String)
            If (m_guidPadre <> value) Then
                m_guidPadre = value
                NotifyPropertyChanged("GuidPadre")
            End If
        End Set
    End Property
    Private m_guidPadre As String


    Public Property Portata() As String
        Get
            Return m_portata
        End Get
        Set(ByVal value As String)
            If (m_portata <> value) Then
                m_portata = value
                NotifyPropertyChanged("Portata")
            End If
        End Set
    End Property
    Private m_portata As String
    Public Property Wve() As String
        Get
            Return m_wve
        End Get
        Set(ByVal value As String)
            If (m_wve <> value) Then
                m_wve = value
                NotifyPropertyChanged("Wve")
            End If
        End Set
    End Property
    Private m_wve As String
    Public Property Lunghezza() As String
        Get
            Return m_lunghezza
        End Get
        Set(ByVal value As String)
            If (m_lunghezza <> value) Then
                m_lunghezza = value
                NotifyPropertyChanged("Lunghezza")
            End If
        End Set
    End Property
    Private m_lunghezza As String
    Public Property Trasmittanza() As String
        Get
            Return m_trasmittanza
        End Get
        Set(ByVal value As String)
            If (m_trasmittanza <> value) Then
                m_trasmittanza = value
                NotifyPropertyChanged("Trasmittanza")
            End If
        End Set
    End Property
    Private m_trasmittanza As String
#End Region

    Public Property ImageV() As String
        Get
            Return _ImageV
        End Get
        Set(value As String)
            ' Unlike the region above, there is no change check and no notification here;
            ' assigning the same value is harmless, but a different one goes unseen by bindings.
            _ImageV = value
        End Set
    End Property
    Private _ImageV As String
    Public Property ColoreV() As String
        Get
            Return _ColoreV
        End Get
        Set(value As String)
            _ColoreV = value
        End Set
    End Property
    Private _ColoreV As String

    Public Property IsExpanded As Boolean
        Get
            Return _IsExpanded
        End Get
        Set(value As Boolean)
            _IsExpanded = value
        End Set
    End Property
    Private _IsExpanded As Boolean

    Public Sub New()
        ' Assigning through the property only sets the backing field, so nothing is raised during
        ' construction.
        Me.IsExpanded = True

    End Sub

    ''' <summary>
    ''' Code in the same assembly can assign this field directly, which changes selection without
    ''' raising PropertyChanged, unlike going through IsSelected.
    ''' </summary>
    Friend m_IsSelected As Boolean

    ''' <summary>
    ''' Being Overridable, a derived class can replace this logic. The base setter raises only on a
    ''' real change, so setting the same value twice notifies once.
    ''' </summary>
    Public Overridable Property IsSelected() As Boolean
        Get
            Return m_IsSelected
        End Get
        Set(ByVal value As Boolean)
            If value <> m_IsSelected Then
                m_IsSelected = value
                NotifyPropertyChanged("IsSelected")
            End If
        End Set
    End Property

#Region "Member"

    '' Implementazione dell’interfaccia INotifyPropertyChanged per la gestione dinamica 
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    '' Metodo Helper per l'invocazione dell'evento
    Public Sub NotifyPropertyChanged(ByVal propName As String)
        ' Raised synchronously on the caller's thread; with no subscribers RaiseEvent does
        ' nothing. The name passed must match a property name exactly for bindings to refresh that
        ' property.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

End Class
