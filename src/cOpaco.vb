''' <summary>
''' Holds one record of text and numeric values as a mutable data object, where every property reads
''' or overwrites its own private field directly, with no validation, conversion or calculation. No
''' value is derived from another, so resist is not updated when Rsi, resistMat or Rse change, and
''' trasmitTerm is not recomputed from resist. Callers must keep related values consistent
''' themselves. ColorBak and IsSelected are stored alongside the data values and behave the same
''' way.
''' </summary>
Public Class cOpaco

    ''' <summary>
    ''' Until assigned, fields keep their language defaults because the class declares no
    ''' constructor: Nothing for the strings, 0 for the Double values and False for the selection
    ''' flag.
    ''' </summary>
    Private m_guid As String
    Private m_codice As String
    Private m_descrizione As String
    Private m_giacitura As String
    ''' <summary>
    ''' Numbers are stored exactly as given, so zero, negative, NaN or infinite values are accepted
    ''' without any check.
    ''' </summary>
    Private m_spessore As Double
    Private m_massaSup As Double
    Private m_rsi As Double
    Private m_resistMat As Double
    Private m_rse As Double
    ''' <summary>
    ''' Kept separately from m_rsi, m_resistMat and m_rse, since nothing here adds them together;
    ''' changing one of those leaves this field as it was.
    ''' </summary>
    Private m_resist As Double
    Private m_trasmitTerm As Double
    Private m_capTermicaInt As Double
    Private m_capTermicaExt As Double
    ''' <summary>
    ''' The three periodic values are independent fields, so setting one never alters the other two.
    ''' </summary>
    Private m_trasmitTermPeriod As Double
    Private m_trasmitTermPeriodAt As Double
    Private m_trasmitTermPeriodSf As Double
    Private m_ColorBak As String
    Private m_IsSelected As Boolean

#Region "Proprieta'"
    ''' <summary>
    ''' cod elemento
    ''' </summary>
    Public Property Guid As String
        Get
            Return m_guid
        End Get
        Set(value As String)
            ' Any string is accepted, including Nothing, an empty string or a value already used
            ' elsewhere, since the field is a plain String and nothing checks its format or
            ' uniqueness.
            m_guid = value
        End Set
    End Property

    Public Property Codice As String
        Get
            Return m_codice
        End Get
        Set(value As String)
            m_codice = value
        End Set
    End Property

    Public Property Descrizione As String
        Get
            Return m_descrizione
        End Get
        Set(value As String)
            m_descrizione = value
        End Set
    End Property

    Public Property Giacitura As String
        Get
            Return m_giacitura
        End Get
        Set(value As String)
            m_giacitura = value
        End Set
    End Property

    Public Property Spessore As Double
        Get
            Return m_spessore
        End Get
        Set(value As Double)
            m_spessore = value
        End Set
    End Property

    Public Property massaSup As Double
        Get
            Return m_massaSup
        End Get
        Set(value As Double)
            m_massaSup = value
        End Set
    End Property

    Public Property Rsi As Double
        Get
            Return m_rsi
        End Get
        Set(value As Double)
            m_rsi = value
        End Set
    End Property

    Public Property resistMat As Double
        Get
            Return m_resistMat
        End Get
        Set(value As Double)
            m_resistMat = value
        End Set
    End Property

    Public Property Rse As Double
        Get
            Return m_rse
        End Get
        Set(value As Double)
            m_rse = value
        End Set
    End Property

    Public Property resist As Double
        Get
            Return m_resist
        End Get
        Set(value As Double)
            m_resist = value
        End Set
    End Property

    Public Property trasmitTerm As Double
        Get
            Return m_trasmitTerm
        End Get
        Set(value As Double)
            m_trasmitTerm = value
        End Set
    End Property

    Public Property CapTermicaInt As Double
        Get
            Return m_capTermicaInt
        End Get
        Set(value As Double)
            m_capTermicaInt = value
        End Set
    End Property

    Public Property CapTermicaExt As Double
        Get
            Return m_capTermicaExt
        End Get
        Set(value As Double)
            m_capTermicaExt = value
        End Set
    End Property

    Public Property trasmitTermPeriodica As Double
        Get
            Return m_trasmitTermPeriod
        End Get
        Set(value As Double)
            m_trasmitTermPeriod = value
        End Set
    End Property

    Public Property trasmitTermPeriodicaAt As Double
        Get
            Return m_trasmitTermPeriodAt
        End Get
        Set(value As Double)
            m_trasmitTermPeriodAt = value
        End Set
    End Property

    Public Property trasmitTermPeriodicaSf As Double
        Get
            Return m_trasmitTermPeriodSf
        End Get
        Set(value As Double)
            m_trasmitTermPeriodSf = value
        End Set
    End Property

    Public Property ColorBak As String
        Get
            Return m_ColorBak
        End Get
        Set(value As String)
            m_ColorBak = value
        End Set
    End Property

    Public Property IsSelected As Boolean
        Get
            Return m_IsSelected
        End Get
        Set(value As Boolean)
            ' Setting the flag raises no event, so anything that displays it must read the
            ' property again to see a change.
            m_IsSelected = value
        End Set
    End Property
#End Region

End Class
