' Holds a five-string record and supports data binding and transactional row editing. Each setter
' stores a value only when it differs from the current one, then raises PropertyChanged with the
' property's name. BeginEdit snapshots the object, CancelEdit writes the snapshot back through the
' setters, and EndEdit discards it; cancel or end outside an edit does nothing.
Option Compare Text
Imports System.ComponentModel

Public Class DClimPref
    Implements INotifyPropertyChanged, IEditableObject

    Private m_GUID As String
    Public Property GUID() As String
        Get
            Return m_GUID
        End Get
        Set(ByVal value As String)
            ' Option Compare Text makes this comparison case-insensitive, so setting "ABC" over
            ' "abc" neither stores nor notifies; VB string comparison also treats Nothing as equal
            ' to an empty string.
            If value <> m_GUID Then
                m_GUID = value
                OnPropertyChanged("GUID")
            End If
        End Set
    End Property


    Private m_Regione As String
    Public Property Regione() As String
        Get
            Return m_Regione
        End Get
        Set(ByVal value As String)
            If value <> m_Regione Then
                m_Regione = value
                OnPropertyChanged("Regione")
            End If
        End Set
    End Property

    Private m_Provincia As String
    Public Property Provincia() As String
        Get
            Return m_Provincia
        End Get
        Set(ByVal value As String)
            If value <> m_Provincia Then
                m_Provincia = value
                OnPropertyChanged("Provincia")
            End If
        End Set
    End Property
    Private m_SiglaProv As String
    Public Property SiglaProv() As String
        Get
            Return m_SiglaProv
        End Get
        Set(ByVal value As String)
            If value <> m_SiglaProv Then
                m_SiglaProv = value
                OnPropertyChanged("SiglaProv")
            End If
        End Set
    End Property

    Private m_Comune As String
    Public Property Comune() As String
        Get
            Return m_Comune
        End Get
        Set(ByVal value As String)
            If value <> m_Comune Then
                m_Comune = value
                OnPropertyChanged("Comune")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Snapshot taken by BeginEdit; it is meaningful only while inEdit is True.
    ''' </summary>
    Private backupCopy As DClimPref
    Private inEdit As Boolean


    ''' <summary>
    ''' A second BeginEdit during an edit is ignored, so the first snapshot is kept.
    ''' </summary>
    Public Sub BeginEdit() Implements IEditableObject.BeginEdit
        If Not inEdit Then
            inEdit = True
            ' MemberwiseClone is a shallow copy, which is enough here because every property is an
            ' immutable String.
            backupCopy = Me.MemberwiseClone()
        End If
    End Sub

    Public Sub CancelEdit() Implements IEditableObject.CancelEdit
        If inEdit Then
            inEdit = False
            ' Restoring through the setters raises PropertyChanged only for fields that actually
            ' changed since BeginEdit, so bound views refresh just those.
            Me.GUID = backupCopy.GUID
            Me.Regione = backupCopy.Regione
            Me.Provincia = backupCopy.Provincia
            Me.SiglaProv = backupCopy.SiglaProv
            Me.Comune = backupCopy.Comune
        End If
    End Sub
    ''' <summary>
    ''' Accepts the current values by dropping the snapshot; nothing else needs committing because
    ''' setters already wrote the fields.
    ''' </summary>
    Public Sub EndEdit() Implements IEditableObject.EndEdit
        If inEdit Then
            inEdit = False
            backupCopy = Nothing
        End If
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached, so this is safe to call before binding.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class
