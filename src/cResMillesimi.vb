' Represents one row of the quota table built by ucRisultMillesimi. Zona and Guid come from a
' zone's id and guid attributes, the six service properties hold a formatted quota or "-", the six
' Fore properties hold the matching color name ("Black" or "Red"), and Bold marks the totals row.
' Every setter raises PropertyChanged only on a real change. BeginEdit snapshots the whole object,
' CancelEdit writes the snapshot back through the setters, and EndEdit drops it. Calls made
' outside an edit are ignored.
Option Compare Text
Imports System.ComponentModel

Public Class cResMillesimi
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
    Private m_zona As String
    ''' <summary>
    ''' Risc, Raff, Acs, Vent, Illu and Tras are text, not numbers. ucRisultMillesimi stores a
    ''' four-decimal string or "-" for each zone. On the totals row, a service whose total is zero
    ''' is left Nothing.
    ''' </summary>
    Private m_risc As String
    Private m_raff As String
    Private m_acs As String
    Private m_vent As String
    Private m_illu As String
    Private m_tras As String
    ''' <summary>
    ''' Each Fore field pairs with one service column (H with Risc, C with Raff, W with Acs, V with
    ''' Vent, L with Illu, T with Tras), as assigned in ucRisultMillesimi, and holds a color name.
    ''' </summary>
    Private m_foreH As String
    Private m_foreC As String
    Private m_foreW As String
    Private m_foreV As String
    Private m_foreL As String
    Private m_foreT As String
    ''' <summary>
    ''' Starts False; only the totals row sets it to True.
    ''' </summary>
    Private m_bold As Boolean = False

    Public Property Guid As String
        Get
            Return m_guid
        End Get
        Set(value As String)
            ' Option Compare Text makes this test case-insensitive, and VB treats Nothing as equal
            ' to "". Switching "black" to "Black", or "" to Nothing, therefore raises no
            ' PropertyChanged.
            If (m_guid <> value) Then
                m_guid = value
                OnPropertyChanged("Guid")
            End If

        End Set
    End Property

    Public Property Zona As String
        Get
            Return m_zona
        End Get
        Set(value As String)
            If (m_zona <> value) Then
                m_zona = value
                OnPropertyChanged("Zona")
            End If

        End Set
    End Property

    Public Property Risc As String
        Get
            Return m_risc
        End Get
        Set(value As String)
            If (m_risc <> value) Then
                m_risc = value
                OnPropertyChanged("Risc")
            End If

        End Set
    End Property
    Public Property Raff As String
        Get
            Return m_raff
        End Get
        Set(value As String)
            If (m_raff <> value) Then
                m_raff = value
                OnPropertyChanged("Raff")
            End If

        End Set
    End Property
    Public Property Acs As String
        Get
            Return m_acs
        End Get
        Set(value As String)
            If (m_acs <> value) Then
                m_acs = value
                OnPropertyChanged("Acs")
            End If

        End Set
    End Property
    Public Property Vent As String
        Get
            Return m_vent
        End Get
        Set(value As String)
            If (m_vent <> value) Then
                m_vent = value
                OnPropertyChanged("Vent")
            End If

        End Set
    End Property
    Public Property Illu As String
        Get
            Return m_illu
        End Get
        Set(value As String)
            If (m_illu <> value) Then
                m_illu = value
                OnPropertyChanged("Illu")
            End If

        End Set
    End Property
    Public Property Tras As String
        Get
            Return m_tras
        End Get
        Set(value As String)
            If (m_tras <> value) Then
                m_tras = value
                OnPropertyChanged("Tras")
            End If

        End Set
    End Property

    Public Property ForeH As String
        Get
            Return m_foreH
        End Get
        Set(value As String)
            If (m_foreH <> value) Then
                m_foreH = value
                OnPropertyChanged("ForeH")
            End If

        End Set
    End Property
    Public Property ForeC As String
        Get
            Return m_foreC
        End Get
        Set(value As String)
            If (m_foreC <> value) Then
                m_foreC = value
                OnPropertyChanged("ForeC")
            End If

        End Set
    End Property
    Public Property ForeW As String
        Get
            Return m_foreW
        End Get
        Set(value As String)
            If (m_foreW <> value) Then
                m_foreW = value
                OnPropertyChanged("ForeW")
            End If

        End Set
    End Property
    Public Property ForeV As String
        Get
            Return m_foreV
        End Get
        Set(value As String)
            If (m_foreV <> value) Then
                m_foreV = value
                OnPropertyChanged("ForeV")
            End If

        End Set
    End Property
    Public Property ForeL As String
        Get
            Return m_foreL
        End Get
        Set(value As String)
            If (m_foreL <> value) Then
                m_foreL = value
                OnPropertyChanged("ForeL")
            End If

        End Set
    End Property
    Public Property ForeT As String
        Get
            Return m_foreT
        End Get
        Set(value As String)
            If (m_foreT <> value) Then
                m_foreT = value
                OnPropertyChanged("ForeT")
            End If

        End Set
    End Property

    Public Property Bold As Boolean
        Get
            Return m_bold
        End Get
        Set(value As Boolean)
            ' This Boolean test is unaffected by Option Compare Text, so the event fires only on
            ' an actual True/False flip.
            If (m_bold <> value) Then
                m_bold = value
                OnPropertyChanged("Bold")
            End If

        End Set
    End Property

#End Region

#Region "Implement IEditableObject interface"
    ''' <summary>
    ''' Snapshot of the whole object taken when an edit begins. The inEdit guard keeps a second
    ''' BeginEdit from overwriting it with values that are already edited.
    ''' </summary>
    Private backupCopy As cResMillesimi
    Private inEdit As Boolean
    Public Sub BeginEdit() Implements IEditableObject.BeginEdit
        If inEdit Then
            Return
        End If

        inEdit = True
        ' A shallow copy is sufficient because the fields are immutable strings and one Boolean.
        backupCopy = Me.MemberwiseClone()
    End Sub

    Public Sub CancelEdit() Implements IEditableObject.CancelEdit
        If Not inEdit Then
            Return
        End If


        ' inEdit is cleared before restoring, so the object is already out of edit mode while the
        ' setter notifications below run.
        inEdit = False
        ' Every property, Bold included, is restored through its setter, so each reverted value
        ' raises its own PropertyChanged.
        Me.Guid = backupCopy.Guid
        Me.Zona = backupCopy.Zona
        Me.Risc = backupCopy.Risc
        Me.Raff = backupCopy.Raff
        Me.Acs = backupCopy.Acs
        Me.Vent = backupCopy.Vent
        Me.Illu = backupCopy.Illu
        Me.Tras = backupCopy.Tras
        Me.ForeH = backupCopy.ForeH
        Me.ForeC = backupCopy.ForeC
        Me.ForeW = backupCopy.ForeW
        Me.ForeV = backupCopy.ForeV
        Me.ForeL = backupCopy.ForeL
        Me.ForeT = backupCopy.ForeT
        Me.Bold = backupCopy.Bold
    End Sub

    Public Sub EndEdit() Implements IEditableObject.EndEdit
        If Not inEdit Then
            Return
        End If

        inEdit = False
        ' Commit keeps the current field values and simply releases the snapshot.
        backupCopy = Nothing
    End Sub
#End Region
End Class
