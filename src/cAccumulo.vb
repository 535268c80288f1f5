' Holds one record of four string fields and reports changes through PropertyChanged so bound
' views can refresh. Each setter compares the old and new values and stores the value and raises
' the event only when they differ. A caller calls BeginEdit, then either EndEdit to keep the
' changes or CancelEdit to roll back to the snapshot taken at BeginEdit.
Option Compare Text

Imports System.ComponentModel

Public Class cAccumulo
    Implements System.ComponentModel.INotifyPropertyChanged,
           System.ComponentModel.IEditableObject

    Private m_Guid As String
    Private m_descrizione As String
    Private m_bRisc As String
    Private m_bAcs As String

    Public Property Guid As String
        Get
            Return m_Guid
        End Get
        Set(ByVal value As String)
            ' Under Option Compare Text this <> ignores case, so changing "ab" to "AB" is neither
            ' stored nor reported. VB also treats Nothing and an empty string as equal here.
            If m_Guid <> value Then
                m_Guid = value
                OnPropertyChanged("Guid")
            End If
        End Set
    End Property

    Public Property Descrizione As String
        Get
            Return m_descrizione
        End Get
        Set(ByVal value As String)
            ' This uses binary comparison, unlike the other setters, so a change of letter case
            ' alone, such as "abc" to "ABC", is stored and raises the event.
            If StrComp(m_descrizione, value, CompareMethod.Binary) <> 0 Then
                m_descrizione = value
                OnPropertyChanged("Descrizione")
            End If
        End Set
    End Property

    Public Property Risc As String
        Get
            Return m_bRisc
        End Get
        Set(ByVal value As String)
            If m_bRisc <> value Then
                m_bRisc = value
                OnPropertyChanged("Risc")
            End If
        End Set
    End Property

    Public Property Acs As String
        Get
            Return m_bAcs
        End Get
        Set(ByVal value As String)
            If m_bAcs <> value Then
                m_bAcs = value
                OnPropertyChanged("Acs")
            End If
        End Set
    End Property

    ' Used to keep track of whether or
    ' not the object is in an editing state
    Private backupCopy As cAccumulo
    Private inEdit As Boolean

    Public Sub BeginEdit() Implements _
      System.ComponentModel.IEditableObject.BeginEdit

        ' A second BeginEdit during an edit is ignored, so the first snapshot stays the rollback
        ' point.
        If Not inEdit Then
            inEdit = True
            backupCopy = CType(Me.MemberwiseClone, cAccumulo)
        End If
    End Sub

    Public Sub CancelEdit() Implements _
      System.ComponentModel.IEditableObject.CancelEdit

        If inEdit Then
            inEdit = False
            ' Restoring through the setters raises PropertyChanged for each field that differs
            ' from the snapshot. Guid is not rolled back.
            Me.Descrizione = backupCopy.Descrizione
            Me.Risc = backupCopy.Risc
            Me.Acs = backupCopy.Acs

        End If
    End Sub

    Public Sub EndEdit() Implements _
      System.ComponentModel.IEditableObject.EndEdit

        If inEdit Then
            inEdit = False
            ' Dropping the snapshot keeps every change made since BeginEdit.
            backupCopy = Nothing
        End If
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class
