' Holds one record of code, description, origin, surface, capacity, background and an automatic
' flag, and tells bound listeners when any property changes. Each setter stores a new value only
' when it differs from the current one, then raises PropertyChanged through OnPropertyChanged.
' BeginEdit snapshots the record, CancelEdit restores it through the setters, and EndEdit keeps
' the edits and drops the snapshot. Option Compare Text makes every string comparison here ignore
' case.
Option Compare Text
Imports System.ComponentModel
Public Class cCapacita
    Implements IEditableObject
    Implements INotifyPropertyChanged

    Private m_Guid As String
    Private m_origine As String
    Private m_codice As String
    Private m_descrizione As String
    Private m_automatico As Boolean
    Private m_superficie As Double
    Private m_capacita As Double
    Private m_sfondo As String

    ''' <summary>
    ''' Shallow snapshot made by BeginEdit. Every field is a String, Boolean or Double, so the copy
    ''' is enough to restore all values. inEdit marks an open edit.
    ''' </summary>
    Private backupCopy As cCapacita
    Private inEdit As Boolean

    Public Property Guid As String
        Get
            Return m_Guid
        End Get
        Set(ByVal value As String)
            ' Option Compare Text makes this test ignore case, so setting "abc" over "ABC" keeps
            ' the old text and raises no event. The same holds for every String setter.
            If m_Guid <> value Then
                m_Guid = value
                OnPropertyChanged("Guid")
            End If
        End Set
    End Property

    Public Property Origine As String
        Get
            Return m_origine
        End Get
        Set(ByVal value As String)
            If m_origine <> value Then
                m_origine = value
                OnPropertyChanged("Origine")
            End If
        End Set
    End Property

    Public Property Codice As String
        Get
            Return m_codice
        End Get
        Set(ByVal value As String)
            If m_codice <> value Then
                m_codice = value
                OnPropertyChanged("Codice")
            End If
        End Set
    End Property

    Public Property Descrizione As String
        Get
            Return m_descrizione
        End Get
        Set(ByVal value As String)
            If m_descrizione <> value Then
                m_descrizione = value
                OnPropertyChanged("Descrizione")
            End If
        End Set
    End Property

    Public Property Automatico As Boolean
        Get
            Return m_automatico
        End Get
        Set(ByVal value As Boolean)
            If m_automatico <> value Then
                m_automatico = value
                OnPropertyChanged("Automatico")
            End If
        End Set
    End Property

    Public Property Superficie As Double
        Get
            Return m_superficie
        End Get
        Set(ByVal value As Double)
            ' Any numeric difference counts as a change here, e.g. 10 to 10.0001 raises the event.
            If m_superficie <> value Then
                m_superficie = value
                OnPropertyChanged("Superficie")
            End If
        End Set
    End Property

    Public Property Capacita As Double
        Get
            Return m_capacita
        End Get
        Set(ByVal value As Double)
            If m_capacita <> value Then
                m_capacita = value
                OnPropertyChanged("Capacita")
            End If
        End Set
    End Property


    Public Property Sfondo As String
        Get
            Return m_sfondo
        End Get
        Set(ByVal value As String)
            If m_sfondo <> value Then
                m_sfondo = value
                OnPropertyChanged("Sfondo")
            End If
        End Set
    End Property

#Region " IEditableObject Members "

    Public Sub BeginEdit() Implements System.ComponentModel.IEditableObject.BeginEdit
        ' Only the first call while not editing takes a snapshot. Repeated calls keep it, so
        ' CancelEdit returns to the state before the first BeginEdit.
        If Not inEdit Then
            inEdit = True
            backupCopy = CType(Me.MemberwiseClone, cCapacita)
        End If

    End Sub

    Public Sub CancelEdit() Implements System.ComponentModel.IEditableObject.CancelEdit
        If inEdit Then
            inEdit = False
            ' Restores through the public setters, not the fields, so listeners hear
            ' PropertyChanged only for properties that differ from the snapshot.
            Guid = backupCopy.Guid
            Origine = backupCopy.Origine
            Codice = backupCopy.Codice
            Descrizione = backupCopy.Descrizione
            Automatico = backupCopy.Automatico
            Superficie = backupCopy.Superficie
            Capacita = backupCopy.Capacita
            Sfondo = backupCopy.Sfondo
        End If

    End Sub
    Public Sub EndEdit() Implements System.ComponentModel.IEditableObject.EndEdit
        If inEdit Then
            inEdit = False
            ' Keeps the current values and discards the snapshot. Without an open edit, this and
            ' CancelEdit do nothing.
            backupCopy = Nothing
        End If

    End Sub
#End Region

#Region " INotifyPropertyChanged Members "

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Callers pass literal names, so renaming a property means updating its string too, or bound
    ''' listeners will miss the change.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region
End Class
