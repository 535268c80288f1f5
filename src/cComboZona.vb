' Holds four string values as a bindable object: each setter stores its value and raises
' PropertyChanged only when the value actually differs. The IEditableObject members let a caller
' snapshot the object with BeginEdit, roll back through the setters with CancelEdit, or keep the
' edits and drop the snapshot with EndEdit. Option Compare Text makes every string test in the
' setters case-insensitive.
Option Compare Text
Imports System.ComponentModel

Public Class cComboZona
    Implements IEditableObject
    Implements INotifyPropertyChanged
#Region "Implement INotifyPropertyChanged interface"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

#Region "Properties"
    Private m_guid As String
    Private m_descrizione As String
    Private m_icona As String
    Private m_colore As String

    Public Property Guid As String
        Get
            Return m_guid
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing as equal to "", and Option Compare Text ignores
            ' case, so assigning "" over Nothing or "ABC" over "abc" leaves the field unchanged
            ' and raises no event.
            If (m_guid <> value) Then
                m_guid = value
                OnPropertyChanged("Guid")
            End If

        End Set
    End Property
    Public Property Descrizione As String
        Get
            Return m_descrizione
        End Get
        Set(value As String)
            If (m_descrizione <> value) Then
                m_descrizione = value
                OnPropertyChanged("Descrizione")
            End If

        End Set
    End Property
    Public Property Icona As String
        Get
            Return m_icona
        End Get
        Set(value As String)
            If (m_icona <> value) Then
                m_icona = value
                OnPropertyChanged("Icona")
            End If

        End Set
    End Property
    Public Property Colore As String
        Get
            Return m_colore
        End Get
        Set(value As String)
            If (m_colore <> value) Then
                m_colore = value
                OnPropertyChanged("Colore")
            End If

        End Set
    End Property

#End Region


#Region "Implement IEditableObject interface"
    ''' <summary>
    ''' Snapshot taken by BeginEdit; it holds meaningful values only while inEdit is True.
    ''' </summary>
    Private backupCopy As cComboZona
    Private inEdit As Boolean
    Public Sub BeginEdit() Implements IEditableObject.BeginEdit
        If inEdit Then
            Return
        End If

        inEdit = True
        ' A shallow copy is enough because every property field is an immutable string.
        backupCopy = Me.MemberwiseClone()
    End Sub

    Public Sub CancelEdit() Implements IEditableObject.CancelEdit
        If Not inEdit Then
            Return
        End If


        inEdit = False
        ' Restoring through the properties instead of the fields raises PropertyChanged for each
        ' value the edit had changed, so bound views refresh.
        Me.Descrizione = backupCopy.Descrizione
        Me.Guid = backupCopy.Guid
        Me.Icona = backupCopy.Icona
        Me.Colore = backupCopy.Colore
    End Sub

    Public Sub EndEdit() Implements IEditableObject.EndEdit
        If Not inEdit Then
            Return
        End If

        inEdit = False
        ' Committing only forgets the snapshot, because the edited values already live in the
        ' fields.
        backupCopy = Nothing
    End Sub
#End Region
End Class
