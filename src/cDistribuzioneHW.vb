' Holds one item's descriptive and measurement values, all stored as strings, for a data-bound UI
' that edits and observes it. Each property setter compares the new value with the stored one and
' raises PropertyChanged only when they differ, so bindings refresh without redundant
' notifications. BeginEdit, CancelEdit and EndEdit form an edit transaction. BeginEdit snapshots
' the object, CancelEdit writes the snapshot back through the setters, and EndEdit discards it.
' CancelEdit and EndEdit do nothing unless a BeginEdit is open.
Option Compare Text

Imports System.ComponentModel

Public Class cDistribuzioneHW : Implements IEditableObject, INotifyPropertyChanged

    Private m_Guid As String
    Private m_descrizione As String
    Private m_metodo As String
    Private m_trasmittanza As String
    Private m_lunghezza As String
    Private m_posTubi As String
    Private m_tMedia As String
    Private m_wpo As String
    Private m_Image As String

    Public Property Guid As String
        Get
            Return m_Guid
        End Get
        Set(value As String)
            ' Because of Option Compare Text, this comparison ignores letter case. A value that
            ' differs only in case is not stored and raises no event. VB string equality also
            ' treats Nothing and an empty string as equal, so switching between them is skipped
            ' too. The same rule applies to every setter below.
            If Not (m_Guid = value) Then
                m_Guid = value
                OnPropertyChanged("Guid")
            End If
        End Set
    End Property

    Public Property Descrizione As String
        Get
            Return m_descrizione
        End Get
        Set(value As String)
            If Not m_descrizione = value Then
                m_descrizione = value
                OnPropertyChanged("Descrizione")
            End If
        End Set
    End Property

    Public Property Metodo As String
        Get
            Return m_metodo
        End Get
        Set(value As String)
            If Not m_metodo = value Then
                m_metodo = value
                OnPropertyChanged("Metodo")
            End If
        End Set
    End Property

    Public Property Trasmittanza As String
        Get
            Return m_trasmittanza
        End Get
        Set(value As String)
            If Not m_trasmittanza = value Then
                m_trasmittanza = value
                OnPropertyChanged("Trasmittanza")
            End If
        End Set
    End Property

    Public Property Lunghezza As String
        Get
            Return m_lunghezza
        End Get
        Set(value As String)
            If Not m_lunghezza = value Then
                m_lunghezza = value
                OnPropertyChanged("Lunghezza")
            End If
        End Set
    End Property

    Public Property PosTubi As String
        Get
            Return m_posTubi
        End Get
        Set(value As String)
            If Not m_posTubi = value Then
                m_posTubi = value
                OnPropertyChanged("PosTubi")
            End If
        End Set
    End Property

    Public Property tMedia As String
        Get
            Return m_tMedia
        End Get
        Set(value As String)
            If Not m_tMedia = value Then
                m_tMedia = value
                OnPropertyChanged("tMedia")
            End If
        End Set
    End Property

    Public Property Wpo As String
        Get
            Return m_wpo
        End Get
        Set(value As String)
            If Not m_wpo = value Then
                m_wpo = value
                OnPropertyChanged("Wpo")
            End If
        End Set
    End Property

    Public Property Image As String
        Get
            Return m_Image
        End Get
        Set(value As String)
            If Not m_Image = value Then
                m_Image = value
                OnPropertyChanged("Image")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Snapshot taken by BeginEdit. The inEdit flag marks an open edit, so repeated BeginEdit calls
    ''' keep the first snapshot instead of overwriting it.
    ''' </summary>
    Dim backupCopy As cDistribuzioneHW
    Dim inEdit As Boolean

    Public Sub BeginEdit() Implements System.ComponentModel.IEditableObject.BeginEdit
        If Not inEdit Then
            inEdit = True
            ' MemberwiseClone makes a shallow copy. That is enough here because every field is an
            ' immutable String, so later edits cannot alter the snapshot's values.
            backupCopy = CType(Me.MemberwiseClone, cDistribuzioneHW)
        End If
    End Sub

    Public Sub CancelEdit() Implements System.ComponentModel.IEditableObject.CancelEdit
        If inEdit Then
            inEdit = False
            ' Restoring through the setters raises PropertyChanged only for properties whose value
            ' changed during the edit. Guid is not among the restored properties.
            Me.Descrizione = backupCopy.Descrizione
            Me.Metodo = backupCopy.Metodo
            Me.Trasmittanza = backupCopy.Trasmittanza
            Me.Lunghezza = backupCopy.Lunghezza
            Me.PosTubi = backupCopy.PosTubi
            Me.tMedia = backupCopy.tMedia
            Me.Wpo = backupCopy.Wpo
            Me.Image = backupCopy.Image
        End If
    End Sub

    Public Sub EndEdit() Implements System.ComponentModel.IEditableObject.EndEdit
        If inEdit Then
            inEdit = False
            ' Dropping the snapshot keeps the edited values as they are. A later CancelEdit then
            ' has nothing to roll back to.
            backupCopy = Nothing
        End If
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(propertyName As String)
        ' Raising the event with no subscribers does nothing. Each notification carries the
        ' changed property's name.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class
