''' <summary>
''' Holds one record of text and numeric values as a mutable data object in the same style as
''' cOpaco, where each property simply returns or overwrites its private field. Nothing is computed
''' here, so resistTerm, resistTermAgg, trasmitTerm and trasmitTermSerr never update one another and
''' must be kept consistent by the caller.
''' </summary>
Public Class cTrasparente

    ''' <summary>
    ''' Until assigned, the strings are Nothing, the Doubles 0 and the selection flag False, as no
    ''' constructor sets them.
    ''' </summary>
    Private m_guid As String
    Private m_codice As String
    Private m_descrizione As String
    Private m_resistTerm As Double
    Private m_resistTermAgg As Double
    Private m_trasmitTerm As Double
    Private m_trasmitTermSerr As Double
    ''' <summary>
    ''' Stored as given with no range check, so negative or out-of-range values pass through
    ''' unchanged.
    ''' </summary>
    Private m_agVet As Double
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
            ' Accepts any string, including Nothing or a duplicate, and nothing checks its format
            ' or uniqueness.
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

    Public Property resistTerm As Double
        Get
            Return m_resistTerm
        End Get
        Set(value As Double)
            m_resistTerm = value
        End Set
    End Property

    Public Property resistTermAgg As Double
        Get
            Return m_resistTermAgg
        End Get
        Set(value As Double)
            m_resistTermAgg = value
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

    Public Property trasmitTermSerr As Double
        Get
            Return m_trasmitTermSerr
        End Get
        Set(value As Double)
            m_trasmitTermSerr = value
        End Set
    End Property

    Public Property AgVet As Double
        Get
            Return m_agVet
        End Get
        Set(value As Double)
            m_agVet = value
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
            m_IsSelected = value
        End Set
    End Property
#End Region

End Class
