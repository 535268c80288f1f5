' Holds three kinds of editable result rows and a plain colour triple. In each of the three row
' classes, properties sit over private fields, and a setter writes its field and raises
' PropertyChanged only when the new value differs from the stored one. A binding layer therefore
' gets one notification per real change. Each row class also supports a one-level edit
' transaction. BeginEdit snapshots the object, CancelEdit copies the snapshot's fields back, and
' EndEdit drops the snapshot, so the expected order is BeginEdit followed by one of the other two.
' Under Option Compare Text every string comparison in the setters ignores letter case.
Option Compare Text
Imports System.ComponentModel

''' <summary>
''' Row with three location strings, an identifier string and four Single readings. Its edit
''' snapshot covers all eight backing fields. A field added here must also be copied back in
''' CancelEdit, or a cancelled edit keeps that field's new value.
''' </summary>
Public Class cResLocale
    Implements IEditableObject
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


    Private m_guid As String
    Property Guid() As String
        Get
            Return Me.m_guid
        End Get
        Set(ByVal value As String)
            ' VB's <> on strings treats Nothing and "" as equal and, under text comparison,
            ' ignores case. So changing "Aula 1" to "AULA 1", or assigning "" to a field never
            ' set, stores nothing and raises no event. The same holds for every string setter in
            ' this file.
            If (m_guid <> value) Then
                m_guid = value
                OnPropertyChanged("Guid")
            End If
        End Set

    End Property

    Private m_edificio As String
    Property Edificio() As String
        Get
            Return Me.m_edificio
        End Get
        Set(ByVal value As String)
            If (m_edificio <> value) Then
                m_edificio = value
                OnPropertyChanged("Edificio")
            End If
        End Set
    End Property

    Private m_zona As String
    Property Zona() As String
        Get
            Return Me.m_zona
        End Get
        Set(ByVal value As String)
            If (m_zona <> value) Then
                m_zona = value
                OnPropertyChanged("Zona")
            End If
        End Set
    End Property

    Private m_locale As String
    Property Locale() As String
        Get
            Return Me.m_locale
        End Get
        Set(ByVal value As String)
            If (m_locale <> value) Then
                m_locale = value
                OnPropertyChanged("Locale")
            End If
        End Set
    End Property

    Private m_valT As Single
    Property ValT() As Single
        Get
            Return Me.m_valT
        End Get
        Set(ByVal value As Single)
            ' Singles are compared by value, so setting 21.5 twice raises one event. NaN is
            ' unequal to itself, so assigning NaN again and again stores it and raises
            ' PropertyChanged each time.
            If (m_valT <> value) Then
                m_valT = value
                OnPropertyChanged("ValT")
            End If
        End Set
    End Property

    Private m_valH As Single
    Property ValH() As Single
        Get
            Return Me.m_valH
        End Get
        Set(ByVal value As Single)
            If (m_valH <> value) Then
                m_valH = value
                OnPropertyChanged("ValH")
            End If
        End Set
    End Property

    Private m_valRH As Single
    Property ValRH() As Single
        Get
            Return Me.m_valRH
        End Get
        Set(ByVal value As Single)
            If (m_valRH <> value) Then
                m_valRH = value
                OnPropertyChanged("ValRH")
            End If
        End Set
    End Property

    Private m_valHL As Single
    Property ValHL() As Single
        Get
            Return Me.m_valHL
        End Get
        Set(ByVal value As Single)
            If (m_valHL <> value) Then
                m_valHL = value
                OnPropertyChanged("ValHL")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Snapshot written by BeginEdit and read only by CancelEdit. It is Nothing whenever no edit is
    ''' open.
    ''' </summary>
    Private backupCopy As cResLocale
    ''' <summary>
    ''' True from BeginEdit until the next CancelEdit or EndEdit. It makes a nested BeginEdit a
    ''' no-op and stops CancelEdit or EndEdit from acting without an open edit.
    ''' </summary>
    Private inEdit As Boolean
    Public Sub BeginEdit() Implements IEditableObject.BeginEdit
        ' A second BeginEdit during an edit is ignored, so the snapshot remains the state from the
        ' first call. Example: Zona "A", BeginEdit, "B", BeginEdit, "C", CancelEdit gives "A".
        If (inEdit) Then Return

        inEdit = True
        ' MemberwiseClone makes a shallow copy, which is enough because every backing field is an
        ' immutable String or a Single value. inEdit is set before cloning, so the clone also
        ' holds True, but only its data fields are read back.
        backupCopy = CType(MemberwiseClone(), cResLocale)
    End Sub
    Public Sub CancelEdit() Implements IEditableObject.CancelEdit
        ' With no open edit, backupCopy is Nothing, so returning here avoids reading fields
        ' through a null reference.
        If Not inEdit Then Return

        inEdit = False
        ' Fields are restored directly rather than through the properties, so no PropertyChanged
        ' is raised for the reverted values. Bound views are not told by this class that the data
        ' went back.
        m_guid = backupCopy.m_guid
        m_edificio = backupCopy.m_edificio
        m_zona = backupCopy.m_zona
        m_locale = backupCopy.m_locale
        m_valT = backupCopy.m_valT
        m_valH = backupCopy.m_valH
        m_valRH = backupCopy.m_valRH
        m_valHL = backupCopy.m_valHL
        backupCopy = Nothing
    End Sub
    Public Sub EndEdit() Implements IEditableObject.EndEdit
        If Not inEdit Then
            Return
        End If

        inEdit = False
        ' Committing leaves the current field values as they are and only releases the snapshot,
        ' so no event is raised here.
        backupCopy = Nothing
    End Sub

    ''' <summary>
    ''' Called by every setter with the property's own name, which a binding uses to match the
    ''' changed member. If no handler is attached, RaiseEvent does nothing.
    ''' </summary>
    Private Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class

''' <summary>
''' Row of fifteen String columns using the same notification and edit pattern as cResLocale. Every
''' value is text, so the setters compare them as text: "0.5" to "0.50" counts as a change and
''' raises an event, while "abc" to "ABC" does not.
''' </summary>
Public Class cResComp
    Implements IEditableObject
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private m_tipo As String
    Property Tipo() As String
        Get
            Return Me.m_tipo
        End Get
        Set(ByVal value As String)
            ' As in the other rows, a case-only change or a switch between Nothing and "" is
            ' treated as no change.
            If (m_tipo <> value) Then
                m_tipo = value
                OnPropertyChanged("Tipo")
            End If
        End Set

    End Property

    Private m_codice As String
    Property Codice() As String
        Get
            Return Me.m_codice
        End Get
        Set(ByVal value As String)
            If (m_codice <> value) Then
                m_codice = value
                OnPropertyChanged("Codice")
            End If
        End Set
    End Property

    Private m_conf As String
    Property Conf() As String
        Get
            Return Me.m_conf
        End Get
        Set(ByVal value As String)
            If (m_conf <> value) Then
                m_conf = value
                OnPropertyChanged("Conf")
            End If
        End Set
    End Property

    Private m_esp As String
    Property Esp() As String
        Get
            Return Me.m_esp
        End Get
        Set(ByVal value As String)
            If (m_esp <> value) Then
                m_esp = value
                OnPropertyChanged("Esp")
            End If
        End Set
    End Property

    Private m_descr As String
    Property Descr() As String
        Get
            Return Me.m_descr
        End Get
        Set(ByVal value As String)
            If (m_descr <> value) Then
                m_descr = value
                OnPropertyChanged("Descr")
            End If
        End Set
    End Property

    Private m_trasmTer As String
    Property TrasmTer() As String
        Get
            Return Me.m_trasmTer
        End Get
        Set(ByVal value As String)
            If (m_trasmTer <> value) Then
                m_trasmTer = value
                OnPropertyChanged("TrasmTer")
            End If
        End Set
    End Property

    Private m_gradi As String
    Property Gradi() As String
        Get
            Return Me.m_gradi
        End Get
        Set(ByVal value As String)
            If (m_gradi <> value) Then
                m_gradi = value
                OnPropertyChanged("Gradi")
            End If
        End Set
    End Property

    Private m_fg1 As String
    Property Fg1() As String
        Get
            Return Me.m_fg1
        End Get
        Set(ByVal value As String)
            If (m_fg1 <> value) Then
                m_fg1 = value
                OnPropertyChanged("Fg1")
            End If
        End Set
    End Property

    Private m_fg2 As String
    Property Fg2() As String
        Get
            Return Me.m_fg2
        End Get
        Set(ByVal value As String)
            If (m_fg2 <> value) Then
                m_fg2 = value
                OnPropertyChanged("Fg2")
            End If
        End Set
    End Property
    Private m_gw As String
    Property Gw() As String
        Get
            Return Me.m_gw
        End Get
        Set(ByVal value As String)
            If (m_gw <> value) Then
                m_gw = value
                OnPropertyChanged("Gw")
            End If
        End Set
    End Property

    Private m_ek As String
    Property Ek() As String
        Get
            Return Me.m_ek
        End Get
        Set(ByVal value As String)
            If (m_ek <> value) Then
                m_ek = value
                OnPropertyChanged("Ek")
            End If
        End Set
    End Property

    Private m_bu As String
    Property Bu() As String
        Get
            Return Me.m_bu
        End Get
        Set(ByVal value As String)
            If (m_bu <> value) Then
                m_bu = value
                OnPropertyChanged("Bu")
            End If
        End Set
    End Property

    Private m_areaLung As String
    Property AreaLung() As String
        Get
            Return Me.m_areaLung
        End Get
        Set(ByVal value As String)
            If (m_areaLung <> value) Then
                m_areaLung = value
                OnPropertyChanged("AreaLung")
            End If
        End Set
    End Property

    Private m_dispTerm As String
    Property DispTerm() As String
        Get
            Return Me.m_dispTerm
        End Get
        Set(ByVal value As String)
            If (m_dispTerm <> value) Then
                m_dispTerm = value
                OnPropertyChanged("DispTerm")
            End If
        End Set
    End Property

    Private m_perc As String
    Property Perc() As String
        Get
            Return Me.m_perc
        End Get
        Set(ByVal value As String)
            If (m_perc <> value) Then
                m_perc = value
                OnPropertyChanged("Perc")
            End If
        End Set
    End Property

    Private backupCopy As cResComp
    Private inEdit As Boolean
    Public Sub BeginEdit() Implements IEditableObject.BeginEdit
        ' A nested begin keeps the first snapshot, so a later cancel reverts everything since that
        ' first call.
        If (inEdit) Then Return

        inEdit = True
        ' The clone preserves all fifteen backing fields that CancelEdit copies back.
        backupCopy = CType(MemberwiseClone(), cResComp)
    End Sub
    Public Sub CancelEdit() Implements IEditableObject.CancelEdit
        If Not inEdit Then Return

        inEdit = False
        ' Restoration bypasses the setters, so the order of these assignments does not matter and
        ' no events fire. All fifteen fields must be listed for a cancel to be complete.
        m_tipo = backupCopy.m_tipo
        m_codice = backupCopy.m_codice
        m_conf = backupCopy.m_conf
        m_esp = backupCopy.m_esp
        m_descr = backupCopy.m_descr
        m_trasmTer = backupCopy.m_trasmTer
        m_gradi = backupCopy.m_gradi
        m_fg1 = backupCopy.m_fg1
        m_fg2 = backupCopy.m_fg2
        m_gw = backupCopy.m_gw
        m_ek = backupCopy.m_ek
        m_bu = backupCopy.m_bu
        m_areaLung = backupCopy.m_areaLung
        m_dispTerm = backupCopy.m_dispTerm
        m_perc = backupCopy.m_perc
        backupCopy = Nothing
    End Sub
    Public Sub EndEdit() Implements IEditableObject.EndEdit
        If Not inEdit Then
            Return
        End If

        inEdit = False
        ' Discarding the snapshot is the whole commit, because the setters already wrote the new
        ' values to the fields.
        backupCopy = Nothing
    End Sub

    ''' <summary>
    ''' Raises the single PropertyChanged event that all fifteen setters report through.
    ''' </summary>
    Private Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class

''' <summary>
''' Row of nine String columns. Eight of its property names also appear in cResComp, plus
''' Esposizione here. The two classes are unrelated types, so nothing in this code moves values
''' between them.
''' </summary>
Public Class cResEspos
    Implements IEditableObject
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private m_esposizione As String
    Property Esposizione() As String
        Get
            Return Me.m_esposizione
        End Get
        Set(ByVal value As String)
            ' Under text comparison a change in letter case alone is not stored.
            If (m_esposizione <> value) Then
                m_esposizione = value
                OnPropertyChanged("Esposizione")
            End If
        End Set

    End Property

    Private m_codice As String
    Property Codice() As String
        Get
            Return Me.m_codice
        End Get
        Set(ByVal value As String)
            If (m_codice <> value) Then
                m_codice = value
                OnPropertyChanged("Codice")
            End If
        End Set
    End Property

    Private m_conf As String
    Property Conf() As String
        Get
            Return Me.m_conf
        End Get
        Set(ByVal value As String)
            If (m_conf <> value) Then
                m_conf = value
                OnPropertyChanged("Conf")
            End If
        End Set
    End Property

    Private m_tipo As String
    Property Tipo() As String
        Get
            Return Me.m_tipo
        End Get
        Set(ByVal value As String)
            If (m_tipo <> value) Then
                m_tipo = value
                OnPropertyChanged("Tipo")
            End If
        End Set
    End Property

    Private m_descr As String
    Property Descr() As String
        Get
            Return Me.m_descr
        End Get
        Set(ByVal value As String)
            If (m_descr <> value) Then
                m_descr = value
                OnPropertyChanged("Descr")
            End If
        End Set
    End Property

    Private m_trasmTer As String
    Property TrasmTer() As String
        Get
            Return Me.m_trasmTer
        End Get
        Set(ByVal value As String)
            If (m_trasmTer <> value) Then
                m_trasmTer = value
                OnPropertyChanged("TrasmTer")
            End If
        End Set
    End Property


    Private m_areaLung As String
    Property AreaLung() As String
        Get
            Return Me.m_areaLung
        End Get
        Set(ByVal value As String)
            If (m_areaLung <> value) Then
                m_areaLung = value
                OnPropertyChanged("AreaLung")
            End If
        End Set
    End Property

    Private m_dispTerm As String
    Property DispTerm() As String
        Get
            Return Me.m_dispTerm
        End Get
        Set(ByVal value As String)
            If (m_dispTerm <> value) Then
                m_dispTerm = value
                OnPropertyChanged("DispTerm")
            End If
        End Set
    End Property

    Private m_perc As String
    Property Perc() As String
        Get
            Return Me.m_perc
        End Get
        Set(ByVal value As String)
            If (m_perc <> value) Then
                m_perc = value
                OnPropertyChanged("Perc")
            End If
        End Set
    End Property

    Private backupCopy As cResEspos
    Private inEdit As Boolean
    Public Sub BeginEdit() Implements IEditableObject.BeginEdit
        ' Ignoring a repeat begin keeps the first snapshot as the rollback point.
        If (inEdit) Then Return

        inEdit = True
        ' The shallow clone is enough because all nine fields are immutable strings.
        backupCopy = CType(MemberwiseClone(), cResEspos)
    End Sub
    Public Sub CancelEdit() Implements IEditableObject.CancelEdit
        If Not inEdit Then Return

        inEdit = False
        ' Nine fields are copied back without going through the setters, so listeners get no
        ' notification of the rollback.
        m_esposizione = backupCopy.m_esposizione
        m_codice = backupCopy.m_codice
        m_conf = backupCopy.m_conf
        m_tipo = backupCopy.m_tipo
        m_descr = backupCopy.m_descr
        m_trasmTer = backupCopy.m_trasmTer
        m_areaLung = backupCopy.m_areaLung
        m_dispTerm = backupCopy.m_dispTerm
        m_perc = backupCopy.m_perc
        backupCopy = Nothing
    End Sub
    Public Sub EndEdit() Implements IEditableObject.EndEdit
        If Not inEdit Then
            Return
        End If

        inEdit = False
        ' Ending an edit only drops the snapshot; field values and listeners are left untouched.
        backupCopy = Nothing
    End Sub

    ''' <summary>
    ''' RaiseEvent is a no-op when nothing is subscribed, so setters can call this unconditionally.
    ''' </summary>
    Private Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class

''' <summary>
''' Plain holder for red, green and blue components. Unlike the row classes it raises no change
''' events and has no edit transaction. Its setters check no range, so negative values or values
''' above 255 are stored as given.
''' </summary>
Public Class Colori
    Private m_R As Integer
    Private m_G As Integer
    Private m_B As Integer

    ''' <summary>
    ''' Each setter writes its field unconditionally, even when the value is unchanged, because
    ''' nothing observes the change.
    ''' </summary>
    Public Property R As Integer
        Get
            Return Me.m_R
        End Get
        Set(value As Integer)
            Me.m_R = value
        End Set
    End Property
    Public Property G As Integer
        Get
            Return Me.m_G
        End Get
        Set(value As Integer)
            Me.m_G = value
        End Set
    End Property
    Public Property B As Integer
        Get
            Return Me.m_B
        End Get
        Set(value As Integer)
            Me.m_B = value
        End Set
    End Property
End Class
