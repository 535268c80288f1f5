' Holds one emission/regulation record that a data-bound grid can edit and watch. Each setter
' stores a value only when it differs from the current one, then raises PropertyChanged with the
' property's name, so bound views refresh only on real changes. BeginEdit snapshots the object,
' CancelEdit writes the snapshot back through the setters so the restored values are announced
' too, and EndEdit discards the snapshot. CancelEdit or EndEdit without an open edit does nothing.
Option Compare Text

Public Class cEmisReg
    Implements ComponentModel.IEditableObject
    Implements ComponentModel.INotifyPropertyChanged
    'Dualismo tra copia di backup e attributi NotifyPropertyChanged

    Private m_Guid As String
    Private m_descrizione As String
    Private m_volume As Double
    Private m_tipoTerm As String
    Private m_tipoRego As String
    Private m_rendEmis As String
    Private m_rendRego As String
    Private m_image As String

#Region "Property dell'Emissione/Regolazione"
    Public Property Guid As String
        Get
            Return m_Guid
        End Get
        Set(value As String)
            ' Option Compare Text makes this comparison case-insensitive, and VB treats Nothing as
            ' equal to an empty string, so changing "abc" to "ABC", or Nothing to "", keeps the
            ' old value and raises no event.
            If m_Guid <> value Then
                m_Guid = value
                'NotifyPropertyChanged se utilizzi la classe cEmisReg privata
                'allora devi modificare la proprietà nella lista di CLASSI
                OnPropertyChanged("Guid")
            End If
        End Set
    End Property

    Public Property Descrizione As String
        Get
            Return m_descrizione
        End Get
        Set(value As String)
            If m_descrizione <> value Then
                m_descrizione = value
                'NotifyPropertyChanged se utilizzi la classe cEmisReg privata
                'allora devi modificare la proprietà nella lista di CLASSI
                OnPropertyChanged("Descrizione")
            End If
        End Set
    End Property

    Public Property Volume As Double
        Get
            Return m_volume
        End Get
        Set(value As Double)
            If m_volume <> value Then
                m_volume = value
                OnPropertyChanged("Volume")
            End If
        End Set
    End Property

    Public Property TipoTerm As String
        Get
            Return m_tipoTerm
        End Get
        Set(value As String)
            If m_tipoTerm <> value Then
                m_tipoTerm = value
                OnPropertyChanged("TipoTerm")
            End If
        End Set
    End Property

    Public Property TipoRego As String
        Get
            Return m_tipoRego
        End Get
        Set(value As String)
            If m_tipoRego <> value Then
                m_tipoRego = value
                OnPropertyChanged("TipoRego")
            End If
        End Set
    End Property

    Public Property RendEmis As String
        Get
            Return m_rendEmis
        End Get
        Set(value As String)
            If m_rendEmis <> value Then
                m_rendEmis = value
                OnPropertyChanged("RendEmis")
            End If
        End Set
    End Property

    Public Property RendRego As String
        Get
            Return m_rendRego
        End Get
        Set(value As String)
            If m_rendRego <> value Then
                m_rendRego = value
                OnPropertyChanged("RendRego")
            End If
        End Set
    End Property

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

#End Region 'Property dell'Emissione/Regolazione

#Region "ComponentModel.IEditableObject"
    'Risolve il problema di controllo delle proprietà nei datagrid
    Private backupCopy As cEmisReg
    ''' <summary>
    ''' True from BeginEdit until the matching EndEdit or CancelEdit.
    ''' </summary>
    Private inEdit As Boolean
    Public Sub BeginEdit() Implements ComponentModel.IEditableObject.BeginEdit
        ' A second BeginEdit during the same edit is ignored, so the backup keeps the values from
        ' the first call rather than partly edited ones.
        If inEdit Then Return
        inEdit = True
        ' MemberwiseClone copies every field at once without raising events, and because the
        ' setters replace field values, later edits do not reach the copy.
        backupCopy = Me.MemberwiseClone()
    End Sub
    Public Sub CancelEdit() Implements ComponentModel.IEditableObject.CancelEdit
        If Not inEdit Then Return
        ' Restoring through the setters rather than the fields raises PropertyChanged for each
        ' value that differs from the backup, so the grid shows the rolled-back state; Guid is not
        ' copied back.
        inEdit = False
        'NotifyPropertyChanged se utilizzi la classe cEmisReg privata
        'allora devi modificare la proprietà nella lista di CLASSI
        Me.Descrizione = backupCopy.Descrizione
        Me.Volume = backupCopy.Volume
        Me.TipoTerm = backupCopy.TipoTerm
        Me.TipoRego = backupCopy.TipoRego
        Me.RendEmis = backupCopy.RendEmis
        Me.RendRego = backupCopy.RendRego
        Me.Image = backupCopy.Image
    End Sub
    Public Sub EndEdit() Implements ComponentModel.IEditableObject.EndEdit
        If Not inEdit Then Return
        inEdit = False
        ' Dropping the snapshot makes the edited values final.
        backupCopy = Nothing
    End Sub
#End Region 'ComponentModel.IEditableObject

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(propertyName As String)
        ' The name passed must match the public property exactly for bindings to refresh it.
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

End Class
