''' <summary>
''' Holds one material row for the archive grid as plain mutable state. Every property reads and
''' writes its own backing field with no checks or change notification. caricaDati in
''' ucArchiviMateriali creates one instance per XML node, fills it and adds it to the collection
''' that Cerca filters for display.
''' </summary>
Public Class cMateriale

    ''' <summary>
    ''' caricaDati fills this from the node's guid attribute, or sets an empty string when the
    ''' attribute is absent.
    ''' </summary>
    Private m_guid As String
    ''' <summary>
    ''' caricaDati fills this from the node's id attribute. The code search filter calls ToLower on
    ''' it, so it must not be Nothing while the grid is filtered by code.
    ''' </summary>
    Private m_codice As String
    ''' <summary>
    ''' This holds the value after mapping through mFunctionXml.recuperaCategoriaMat, not the raw
    ''' Categoria text from the XML.
    ''' </summary>
    Private m_categoria As String
    Private m_descrizione As String
    Private m_provenienza As String
    ''' <summary>
    ''' Every numeric field is stored as given, with nothing derived here. For example, Conduttanza
    ''' is not recomputed from Conduttivita and Spessore, so the three can disagree if they are set
    ''' separately.
    ''' </summary>
    Private m_conduttivita As Double
    Private m_spessore As Double
    Private m_conduttanza As Double
    Private m_massaVol As Double
    Private m_capTermica As Double
    Private m_resVap As Double
    Private m_permVap As Double
    ''' <summary>
    ''' caricaDati never sets these four members, so loaded materials keep False, Nothing, False and
    ''' False.
    ''' </summary>
    Private m_Includi As Boolean
    Private m_Abilitato As Boolean
    Private m_ColorBak As String
    Private m_IsSelected As Boolean

    Public Property Guid() As String
        Get
            Return m_guid
        End Get
        Set(value As String)
            m_guid = value
        End Set
    End Property

    Public Property Codice() As String
        Get
            Return m_codice
        End Get
        Set(value As String)
            m_codice = value
        End Set
    End Property

    Public Property Categoria() As String
        Get
            Return m_categoria
        End Get
        Set(value As String)
            m_categoria = value
        End Set
    End Property

    Public Property Descrizione() As String
        Get
            Return m_descrizione
        End Get
        Set(value As String)
            m_descrizione = value
        End Set
    End Property

    Public Property Provenienza() As String
        Get
            Return m_provenienza
        End Get
        Set(value As String)
            m_provenienza = value
        End Set
    End Property

    Public Property Conduttivita() As Double
        Get
            Return m_conduttivita
        End Get
        Set(value As Double)
            m_conduttivita = value
        End Set
    End Property

    Public Property Spessore() As Double
        Get
            Return m_spessore
        End Get
        Set(value As Double)
            m_spessore = value
        End Set
    End Property

    Public Property Conduttanza() As Double
        Get
            Return m_conduttanza
        End Get
        Set(value As Double)
            m_conduttanza = value
        End Set
    End Property

    Public Property MassaVol() As Double
        Get
            Return m_massaVol
        End Get
        Set(value As Double)
            m_massaVol = value
        End Set
    End Property

    Public Property CapTermica() As Double
        Get
            Return m_capTermica
        End Get
        Set(value As Double)
            m_capTermica = value
        End Set
    End Property

    Public Property ResVap() As Double
        Get
            Return m_resVap
        End Get
        Set(value As Double)
            m_resVap = value
        End Set
    End Property

    Public Property PermVap() As Double
        Get
            Return m_permVap
        End Get
        Set(value As Double)
            m_permVap = value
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
