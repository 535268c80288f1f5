' Holds one material record with thermal and vapour properties for grid editing. Each setter skips
' unchanged values and raises PropertyChanged with the property's name. IEditableObject keeps a
' shallow snapshot between BeginEdit and EndEdit so that CancelEdit can restore every property.
' Option Compare Text makes every String comparison here case-insensitive, which changes how the
' early exits in the string setters behave.
Option Compare Text
Imports System.ComponentModel

Public Class CMat
    Implements IEditableObject, INotifyPropertyChanged

    ''' <summary>
    ''' The parameterless constructor lets a new row be created empty; numeric fields start at zero
    ''' and Booleans at False.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Fields start as empty strings, so a fresh record binds as blank text rather than Nothing.
    ''' </summary>
    Private m_codice As String = ""
    Public Property Codice As String
        Get
            Return m_codice
        End Get
        Set(value As String)
            ' Under Option Compare Text, "abc" equals a stored "ABC", so a case-only change exits
            ' here and nothing is raised.
            If m_codice = value Then Exit Property
            ' Codes are always stored upper-case; for example, assigning "mur01" over "X" stores
            ' "MUR01".
            m_codice = value.ToUpper
            OnPropertyChanged("Codice")
        End Set
    End Property
    Private m_categoria As String = ""
    Public Property Categoria As String
        Get
            Return m_categoria
        End Get
        Set(value As String)
            ' A case-only edit such as "laterizi" over "Laterizi" counts as equal here, so the
            ' stored text keeps its old case.
            If m_categoria = value Then Exit Property
            m_categoria = value
            OnPropertyChanged("Categoria")
        End Set
    End Property
    Private m_descrizione As String = ""
    Public Property Descrizione As String
        Get
            Return m_descrizione
        End Get
        Set(value As String)
            If m_descrizione = value Then Exit Property
            m_descrizione = value
            OnPropertyChanged("Descrizione")
        End Set
    End Property
    Private m_intonaco As Boolean
    Public Property Intonaco As Boolean
        Get
            Return m_intonaco
        End Get
        Set(value As Boolean)
            If m_intonaco = value Then Exit Property
            m_intonaco = value
            OnPropertyChanged("Intonaco")
        End Set
    End Property
    Private m_isolante As Boolean
    Public Property Isolante As Boolean
        Get
            Return m_isolante
        End Get
        Set(value As Boolean)
            If m_isolante = value Then Exit Property
            m_isolante = value
            OnPropertyChanged("Isolante")
        End Set
    End Property
    Private m_conduttivita As Double
    Public Property Conduttivita As Double
        Get
            Return m_conduttivita
        End Get
        Set(value As Double)
            ' Doubles are compared exactly; NaN never equals itself, so assigning NaN raises
            ' PropertyChanged every time.
            If m_conduttivita = value Then Exit Property
            m_conduttivita = value
            OnPropertyChanged("Conduttivita")
        End Set
    End Property
    Private m_spessore As Double
    Public Property Spessore As Double
        Get
            Return m_spessore
        End Get
        Set(value As Double)
            If m_spessore = value Then Exit Property
            m_spessore = value
            OnPropertyChanged("Spessore")
        End Set
    End Property
    Private m_Enabled As Boolean
    Public Property Enabled As Boolean
        Get
            Return m_Enabled
        End Get
        Set(value As Boolean)
            If m_Enabled = value Then Exit Property
            m_Enabled = value
            OnPropertyChanged("Enabled")
        End Set
    End Property
    Private m_conduttanza As Double
    Public Property Conduttanza As Double
        Get
            Return m_conduttanza
        End Get
        Set(value As Double)
            If m_conduttanza = value Then Exit Property
            m_conduttanza = value
            OnPropertyChanged("Conduttanza")
        End Set
    End Property
    Private m_massavolumica As Double
    Public Property MassaVolumica As Double
        Get
            Return m_massavolumica
        End Get
        Set(value As Double)
            If m_massavolumica = value Then Exit Property
            m_massavolumica = value
            OnPropertyChanged("MassaVolumica")
        End Set
    End Property
    Private m_capacitaTS As Double
    Public Property CapacitaTS As Double
        Get
            Return m_capacitaTS
        End Get
        Set(value As Double)
            If m_capacitaTS = value Then Exit Property
            m_capacitaTS = value
            OnPropertyChanged("CapacitaTS")
        End Set
    End Property
    Private m_permeabilitavapore As Double
    Public Property PermeabilitaVapore As Double
        Get
            Return m_permeabilitavapore
        End Get
        Set(value As Double)
            If m_permeabilitavapore = value Then Exit Property
            m_permeabilitavapore = value
            OnPropertyChanged("PermeabilitaVapore")
        End Set
    End Property
    Private m_resistenzavapore As Double
    Public Property ResistenzaVapore As Double
        Get
            Return m_resistenzavapore
        End Get
        Set(value As Double)
            If m_resistenzavapore = value Then Exit Property
            m_resistenzavapore = value
            OnPropertyChanged("ResistenzaVapore")
        End Set
    End Property
    Private m_retino As String = ""
    Public Property Retino As String
        Get
            Return m_retino
        End Get
        Set(value As String)
            If m_retino = value Then Exit Property
            m_retino = value
            OnPropertyChanged("Retino")
        End Set
    End Property
    Private m_NFourier As Double
    Public Property NFourier As Double
        Get
            Return m_NFourier
        End Get
        Set(value As Double)
            If m_NFourier = value Then Exit Property
            m_NFourier = value
            OnPropertyChanged("NFourier")
        End Set
    End Property
    Private m_NNodi As Integer
    Public Property NNodi As Integer
        Get
            Return m_NNodi
        End Get
        Set(value As Integer)
            If m_NNodi = value Then Exit Property
            m_NNodi = value
            OnPropertyChanged("NNodi")
        End Set
    End Property
    Private m_Dx As Double
    Public Property Dx As Double
        Get
            Return m_Dx
        End Get
        Set(value As Double)
            If m_Dx = value Then Exit Property
            m_Dx = value
            OnPropertyChanged("Dx")
        End Set
    End Property
    Private m_CapacitaSpecifica As Double
    Public Property CapacitaSpecifica As Double
        Get
            Return m_CapacitaSpecifica
        End Get
        Set(value As Double)
            If m_CapacitaSpecifica = value Then Exit Property
            m_CapacitaSpecifica = value
            OnPropertyChanged("CapacitaSpecifica")
        End Set
    End Property

    ''' <summary>
    ''' The snapshot is taken at BeginEdit and is Nothing outside an edit.
    ''' </summary>
    Dim backupCopy As CMat
    ''' <summary>
    ''' Guards against nested BeginEdit calls and makes CancelEdit and EndEdit do nothing when no
    ''' edit is open.
    ''' </summary>
    Dim inEdit As Boolean
    ''' <summary>
    ''' Only the first call of an open edit takes the snapshot, so later calls cannot overwrite it
    ''' with already edited values.
    ''' </summary>
    Sub BeginEdit() Implements IEditableObject.BeginEdit
        If Not inEdit Then
            inEdit = True
            ' MemberwiseClone copies all fields at once; a shallow copy is enough because every
            ' property's backing field is a String or a value type.
            backupCopy = Me.MemberwiseClone()
        End If
    End Sub
    Sub CancelEdit() Implements IEditableObject.CancelEdit
        If inEdit Then
            inEdit = False
            ' Each value goes back through its setter, so only properties that differ from the
            ' snapshot raise PropertyChanged; a case-only difference in a string is not restored.
            Me.Codice = backupCopy.Codice
            Me.Categoria = backupCopy.Categoria
            Me.Descrizione = backupCopy.Descrizione
            Me.Intonaco = backupCopy.Intonaco
            Me.Conduttivita = backupCopy.Conduttivita
            Me.Conduttanza = backupCopy.Conduttanza
            Me.Spessore = backupCopy.Spessore
            Me.MassaVolumica = backupCopy.MassaVolumica
            Me.CapacitaTS = backupCopy.CapacitaTS
            Me.PermeabilitaVapore = backupCopy.PermeabilitaVapore
            Me.ResistenzaVapore = backupCopy.ResistenzaVapore
            Me.Retino = backupCopy.Retino
            Me.Isolante = backupCopy.Isolante
            Me.NNodi = backupCopy.NNodi
            Me.NFourier = backupCopy.NFourier
            Me.Dx = backupCopy.Dx
            Me.CapacitaSpecifica = backupCopy.CapacitaSpecifica
            ' The restore list names each property by hand; a property left out here keeps its
            ' edited value after CancelEdit.
            Me.Enabled = backupCopy.Enabled
        End If
    End Sub
    Sub EndEdit() Implements IEditableObject.EndEdit
        If inEdit Then
            inEdit = False
            ' Dropping the snapshot commits the edit, and the current values stay as they are.
            backupCopy = Nothing
        End If
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The name passed must match the property name exactly, or bindings on that property will not
    ''' refresh.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
