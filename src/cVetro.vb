' Holds the properties of one glass entry (name, code, conductivity, emissivity, thickness and a
' gas index) for data binding. Each setter stores a value and raises PropertyChanged only when it
' differs. BeginEdit snapshots the object and CancelEdit writes the snapshot back through the
' setters, so bound views see the reverted values. Shared arrays provide the emissivity presets
' and the gas names that GasID indexes into.
Option Compare Text

Public Class cVetro
    Implements ComponentModel.IEditableObject
    Implements ComponentModel.INotifyPropertyChanged

    Private m_nome As String
    Private m_codice As String
    Private m_codVisible As String
    Private m_conduttivita As Double
    Private m_emissivita As Double
    Private m_spessore As Double
    Private m_idGas As Integer
    Private m_gasVisible As String

    ''' <summary>
    ''' Public and mutable, and GetEmissivita returns this same array, so a change made through
    ''' either is seen by every caller.
    ''' </summary>
    Public Shared m_emis As Double() = {0.837, 0.4, 0.2, 0.1} 'aggiungere ulteriori elementi se necessario
    ''' <summary>
    ''' GasID stores a position in this array, so stored values keep their meaning only if existing
    ''' entries stay in place. Index 0 is the empty entry, and a new object's Gas starts there
    ''' because m_idGas defaults to 0.
    ''' </summary>
    Public Shared m_tipiGas As String() = {"", "Aria", "Argon", "SF6", "Cripto", "Xeno"} 'aggiungere/modificare/riordinare solo alla fine

    Public Property Nome As String
        Get
            Return m_nome
        End Get
        Set(value As String)
            ' Option Compare Text makes this comparison case-insensitive, so changing only the
            ' letter case (for example from "float" to "FLOAT") neither stores the value nor
            ' raises an event.
            If m_nome <> value Then
                m_nome = value
                Me.OnPropertyChanged("Nome")
            End If
        End Set
    End Property
    Public Property Codice As String
        Get
            Return m_codice
        End Get
        Set(value As String)
            If m_codice <> value Then
                m_codice = value
                Me.OnPropertyChanged("Codice")
            End If
        End Set
    End Property
    Public Property CodVisible As String
        Get
            Return m_codVisible
        End Get
        Set(value As String)
            If m_codVisible <> value Then
                m_codVisible = value
                Me.OnPropertyChanged("CodVisible")
            End If
        End Set
    End Property
    Public Property Conduttivita As Double
        Get
            Return m_conduttivita
        End Get
        Set(value As Double)
            If m_conduttivita <> value Then
                m_conduttivita = value
                Me.OnPropertyChanged("Conduttivita")
            End If
        End Set
    End Property
    Public Property Emissivita As Double
        Get
            Return m_emissivita
        End Get
        Set(value As Double)
            If m_emissivita <> value Then
                m_emissivita = value
                Me.OnPropertyChanged("Emissivita")
            End If
        End Set
    End Property
    Public Property Spessore As Double
        Get
            Return m_spessore
        End Get
        Set(value As Double)
            If m_spessore <> value Then
                m_spessore = value
                Me.OnPropertyChanged("Spessore")
            End If
        End Set
    End Property
    Public ReadOnly Property Gas As String
        Get
            ' Indexing is always in range because the GasID setter rejects indices outside the
            ' array.
            Return m_tipiGas(m_idGas)
        End Get
    End Property
    Public Property GasID As Integer
        Get
            Return m_idGas
        End Get
        Set(value As Integer)
            ' Out-of-range values are silently ignored. With the six gas names, 6 or -1 leaves the
            ' current index unchanged.
            If value <> m_idGas AndAlso value > -1 AndAlso value < m_tipiGas.Length Then
                m_idGas = value
                Me.OnPropertyChanged("GasID")
            End If
        End Set
    End Property
    Public Property GasVisible As String
        Get
            Return m_gasVisible
        End Get
        Set(value As String)
            If m_gasVisible <> value Then
                m_gasVisible = value
                Me.OnPropertyChanged("GasVisible")
            End If
        End Set
    End Property

    Public Shared Function GetEmissivita() As Double()
        Return m_emis
    End Function
    Public Shared Function GetGas() As String()
        Return m_tipiGas
    End Function
#Region "INotifyPropertyChanged"
    Private backupCopy As cVetro
    Private inEdit As Boolean

    ''' <inheritdoc />
    Public Sub BeginEdit() Implements ComponentModel.IEditableObject.BeginEdit
        ' A repeated BeginEdit during an edit is ignored, so the snapshot keeps the state from the
        ' first call.
        If (Not Me.inEdit) Then
            Me.inEdit = True
            ' MemberwiseClone is a shallow copy. That is enough here because every field is a
            ' string, a Double or an Integer.
            Me.backupCopy = CType(Me.MemberwiseClone(), cVetro)
        End If
    End Sub

    ''' <inheritdoc />
    Public Sub CancelEdit() Implements ComponentModel.IEditableObject.CancelEdit
        If Me.inEdit Then
            Me.inEdit = False
            ' Restoring through the setters raises PropertyChanged only for the values that
            ' actually changed during the edit.
            Me.Nome = Me.backupCopy.Nome
            Me.Codice = Me.backupCopy.Codice
            Me.Conduttivita = Me.backupCopy.Conduttivita
            Me.Emissivita = Me.backupCopy.Emissivita
            Me.Spessore = Me.backupCopy.Spessore
            Me.GasID = Me.backupCopy.GasID
        End If
    End Sub

    ''' <inheritdoc />
    Public Sub EndEdit() Implements ComponentModel.IEditableObject.EndEdit
        If Me.inEdit Then
            Me.inEdit = False
            ' Dropping the snapshot commits the edit. A later CancelEdit does nothing until
            ' BeginEdit is called again.
            Me.backupCopy = Nothing
        End If
    End Sub

    ''' <inheritdoc />
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(propertyName As String)
        ' RaiseEvent does nothing when no handler is attached.
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
#End Region
End Class
