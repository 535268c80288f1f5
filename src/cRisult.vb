' Holds nine text values as a bindable object. Each setter stores its value and raises
' PropertyChanged only when the new string differs, using a case-insensitive test under Option
' Compare Text. The IEditableObject members implement a single-level edit: BeginEdit snapshots the
' object once, and CancelEdit copies all nine values back through the setters so listeners see the
' rollback. EndEdit keeps the edited values and drops the snapshot.
Option Compare Text
Imports System.ComponentModel

Public Class cRisult
    Implements IEditableObject
    Implements INotifyPropertyChanged
#Region "Implement INotifyPropertyChanged interface"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Every field is a String, including the ones that may carry numbers. Values are stored and
    ''' compared as text, so any number formatting must happen before assignment.
    ''' </summary>
    Private m_simbolo As String
    Private m_descrizione As String
    Private m_um As String
    Private m_reale As String
    Private m_riferimento As String
    Private m_standard As String
    Private m_imgVer As String
    Private m_colVer As String
    Private m_visVer As String

    Public Property Simbolo As String
        Get
            Return m_simbolo
        End Get
        Set(value As String)
            ' Nothing and "" compare equal in VB, so assigning one over the other changes nothing
            ' and raises no event.
            If (m_simbolo <> value) Then
                m_simbolo = value
                OnPropertyChanged("Simbolo")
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
    Public Property Um As String
        Get
            Return m_um
        End Get
        Set(value As String)
            If (m_um <> value) Then
                m_um = value
                OnPropertyChanged("Um")
            End If

        End Set
    End Property
    Public Property Reale As String
        Get
            Return m_reale
        End Get
        Set(value As String)
            If (m_reale <> value) Then
                m_reale = value
                OnPropertyChanged("Reale")
            End If

        End Set
    End Property
    Public Property Riferimento As String
        Get
            Return m_riferimento
        End Get
        Set(value As String)
            If (m_riferimento <> value) Then
                m_riferimento = value
                OnPropertyChanged("Riferimento")
            End If

        End Set
    End Property
    Public Property Standard As String
        Get
            Return m_standard
        End Get
        Set(value As String)
            If (m_standard <> value) Then
                m_standard = value
                OnPropertyChanged("Standard")
            End If

        End Set
    End Property
    Public Property ImgVer As String
        Get
            Return m_imgVer
        End Get
        Set(value As String)
            If (m_imgVer <> value) Then
                m_imgVer = value
                OnPropertyChanged("ImgVer")
            End If

        End Set
    End Property
    Public Property ColVer As String
        Get
            Return m_colVer
        End Get
        Set(value As String)
            If (m_colVer <> value) Then
                m_colVer = value
                OnPropertyChanged("ColVer")
            End If

        End Set
    End Property
    Public Property VisVer As String
        Get
            Return m_visVer
        End Get
        Set(value As String)
            If (m_visVer <> value) Then
                m_visVer = value
                OnPropertyChanged("VisVer")
            End If

        End Set
    End Property
#End Region


#Region "Implement IEditableObject interface"
    ''' <summary>
    ''' Holds a value only between BeginEdit and the matching CancelEdit or EndEdit.
    ''' </summary>
    Private backupCopy As cRisult
    Private inEdit As Boolean
    Public Sub BeginEdit() Implements IEditableObject.BeginEdit
        ' Repeated BeginEdit calls do nothing, so the snapshot always reflects the values from
        ' before the first call.
        If inEdit Then
            Return
        End If

        inEdit = True
        ' A shallow copy is enough because all nine property fields are immutable strings.
        backupCopy = Me.MemberwiseClone()
    End Sub

    Public Sub CancelEdit() Implements IEditableObject.CancelEdit
        If Not inEdit Then
            Return
        End If


        inEdit = False
        ' The order of restoration only sets the order of the PropertyChanged events, because each
        ' property is restored independently.
        Me.Descrizione = backupCopy.Descrizione
        Me.Simbolo = backupCopy.Simbolo
        Me.Um = backupCopy.Um
        Me.Reale = backupCopy.Reale
        Me.Riferimento = backupCopy.Riferimento
        Me.Standard = backupCopy.Standard
        Me.ImgVer = backupCopy.ImgVer
        Me.ColVer = backupCopy.ColVer
        Me.VisVer = backupCopy.VisVer
    End Sub

    Public Sub EndEdit() Implements IEditableObject.EndEdit
        If Not inEdit Then
            Return
        End If

        inEdit = False
        ' Releases the snapshot; the edited values stay as the committed state.
        backupCopy = Nothing
    End Sub
#End Region
End Class
