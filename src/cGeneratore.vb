''' <summary>
''' Holds one generator record as plain mutable state. Each public property reads and writes its own
''' private backing field with no validation, defaulting or change notification, so a bound view
''' sees new values only when it reads them again. Strings start as Nothing, Pnom starts at 0 and
''' every flag starts at False until a caller sets them.
''' </summary>
Public Class cGeneratore

    Private m_Guid As String
    Private m_Codice As String
    Private m_Descrizione As String
    Private m_Tipo As String
    Private m_Marca As String
    Private m_Pnom As Double
    ''' <summary>
    ''' Includi, Abilitato, ColorBak and IsSelected have the same names and types as in cMateriale,
    ''' but nothing in this class links them or sets them.
    ''' </summary>
    Private m_Includi As Boolean
    Private m_Abilitato As Boolean
    Private m_ColorBak As String
    Private m_IsSelected As Boolean

    Public Property Guid() As String
        Get
            Return m_Guid
        End Get
        Set(value As String)
            m_Guid = value
        End Set
    End Property

    Public Property Codice() As String
        Get
            Return m_Codice
        End Get
        Set(value As String)
            m_Codice = value
        End Set
    End Property

    Public Property Descrizione() As String
        Get
            Return m_Descrizione
        End Get
        Set(value As String)
            m_Descrizione = value
        End Set
    End Property

    Public Property Tipo() As String
        Get
            Return m_Tipo
        End Get
        Set(value As String)
            m_Tipo = value
        End Set
    End Property

    Public Property Marca() As String
        Get
            Return m_Marca
        End Get
        Set(value As String)
            m_Marca = value
        End Set
    End Property

    ''' <summary>
    ''' Any Double is accepted, including negative values or NaN, because the setter stores the
    ''' value unchanged.
    ''' </summary>
    Public Property Pnom() As Double
        Get
            Return m_Pnom
        End Get
        Set(value As Double)
            m_Pnom = value
        End Set
    End Property

    Public Property Includi() As Boolean
        Get
            Return m_Includi
        End Get
        Set(value As Boolean)
            m_Includi = value
        End Set
    End Property

    Public Property Abilitato() As Boolean
        Get
            Return m_Abilitato
        End Get
        Set(value As Boolean)
            m_Abilitato = value
        End Set
    End Property

    Public Property ColorBak() As String
        Get
            Return m_ColorBak
        End Get
        Set(value As String)
            m_ColorBak = value
        End Set
    End Property

    Public Property IsSelected() As Boolean
        Get
            Return m_IsSelected
        End Get
        Set(value As Boolean)
            m_IsSelected = value
        End Set
    End Property
End Class
