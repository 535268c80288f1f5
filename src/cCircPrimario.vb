' Holds one record's fields as notifying string and Double properties, with edit transactions for
' data binding. Each setter compares the new value with the stored one, and only when they differ
' stores it and raises PropertyChanged. BeginEdit takes a snapshot, CancelEdit writes it back
' through the setters, and EndEdit discards it. CancelEdit and EndEdit do nothing unless BeginEdit
' came first. Option Compare Text makes every string comparison in the setters case-insensitive.
Option Compare Text

Imports System.ComponentModel

Public Class cCircPrimario
    Implements IEditableObject
    Implements INotifyPropertyChanged

    Private m_Guid As String
    Public Property Guid As String
        Get
            Return m_Guid
        End Get
        Set(value As String)
            ' With text comparison, "Abc" and "abc" count as equal, so a change of case alone is
            ' neither stored nor reported; VB also treats Nothing and "" as equal here.
            If m_Guid <> value Then
                m_Guid = value
                OnPropertyChanged("Guid")
            End If
        End Set
    End Property

    Private m_descrizione As String
    Public Property Descrizione As String
        Get
            Return m_descrizione
        End Get
        Set(value As String)
            If m_descrizione <> value Then
                m_descrizione = value
                OnPropertyChanged("Descrizione")
            End If

        End Set
    End Property

    Private m_tipo As String
    Public Property Tipo As String
        Get
            Return m_tipo
        End Get
        Set(value As String)
            If m_tipo <> value Then
                m_tipo = value
                OnPropertyChanged("Tipo")
            End If
        End Set
    End Property

    Private m_image As String
    Public Property Image As String
        Get
            Return m_image
        End Get
        Set(value As String)
            If m_image <> value Then
                m_image = value
                OnPropertyChanged("Image")
            End If
        End Set
    End Property

    Private m_bRisc As String
    Public Property Risc As String
        Get
            Return m_bRisc
        End Get
        Set(value As String)
            If m_bRisc <> value Then
                m_bRisc = value
                OnPropertyChanged("Risc")
            End If
        End Set
    End Property

    Private m_bAcs As String
    Public Property Acs As String
        Get
            Return m_bAcs
        End Get
        Set(value As String)
            If m_bAcs <> value Then
                m_bAcs = value
                OnPropertyChanged("Acs")
            End If
        End Set
    End Property

    Private m_wpo As Double
    Public Property Wpo As Double
        Get
            Return m_wpo
        End Get
        Set(value As Double)
            ' NaN never equals itself, so assigning NaN always raises the event, even when Wpo is
            ' already NaN.
            If m_wpo <> value Then
                m_wpo = value
                OnPropertyChanged("Wpo")
            End If
        End Set
    End Property

    Private m_funzionamento As String
    Public Property Funzionamento As String
        Get
            Return m_funzionamento
        End Get
        Set(value As String)
            If m_funzionamento <> value Then
                m_funzionamento = value
                OnPropertyChanged("Funzionamento")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A second BeginEdit while editing keeps the first snapshot, so a later cancel returns to the
    ''' state at the outermost call.
    ''' </summary>
    Public Sub BeginEdit() Implements IEditableObject.BeginEdit
        If Not inEdit Then
            inEdit = True
            backupCopy = DirectCast(MemberwiseClone(), cCircPrimario)
        End If
    End Sub

    ''' <summary>
    ''' Restoring through the setters raises PropertyChanged only for properties that actually
    ''' changed: set Tipo from "A" to "B", then cancel, and Tipo returns to "A" with one event. Guid
    ''' is not among the restored values.
    ''' </summary>
    Public Sub CancelEdit() Implements IEditableObject.CancelEdit
        If inEdit Then
            inEdit = False
            Me.Descrizione = backupCopy.Descrizione
            Me.Tipo = backupCopy.Tipo
            Me.Image = backupCopy.Image
            Me.Risc = backupCopy.Risc
            Me.Acs = backupCopy.Acs
            Me.Wpo = backupCopy.Wpo
            Me.Funzionamento = backupCopy.Funzionamento
        End If
    End Sub

    ''' <summary>
    ''' Committing only drops the snapshot, because edits were already written to the fields.
    ''' </summary>
    Public Sub EndEdit() Implements IEditableObject.EndEdit
        If inEdit Then
            inEdit = False
            backupCopy = Nothing
        End If
    End Sub

    Dim backupCopy As cCircPrimario
    ''' <summary>
    ''' Guards all three edit methods, so calls out of order are ignored.
    ''' </summary>
    Dim inEdit As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The name passed must match the property's name, so bindings refresh the right member.
    ''' </summary>
    Private Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub


End Class
