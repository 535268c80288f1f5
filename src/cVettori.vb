' Holds one entry's data as plain settable properties with no logic: code, description, the
' conversion and emission factors named by the display labels, unit, classification, and state
' flags for inclusion, selection, enabling, plus a background colour. Every factor is kept as a
' String, so any parsing or validation belongs to the code that reads or writes it. The attributes
' give property-grid style views an Italian caption and place the labelled properties in one
' category named "_". The constructor initialises nothing, so strings and the collection start as
' Nothing and the flags as False.
Option Strict Off
Imports System.Collections.ObjectModel

Public Class cVettori
    Private m_Codice As String
    Private m_VGuid As String
    Private m_Descrizione As String
    Private m_fpnren As String
    Private m_fpren As String
    Private m_co2eq As String
    Private m_UMisura As String
    Private m_pcInf As String
    Private m_Enel As Boolean
    Private m_Classificazione As String
    Private m_Includi As Boolean
    Private m_ColorBak As String
    Private m_IsSelected As Boolean
    Private m_Abilitato As Boolean
    ''' <summary>
    ''' The constructor does not create this collection; callers must assign one before adding items
    ''' to it.
    ''' </summary>
    Private _Classe192 As Collection(Of String)
    Public Property Classe192() As Collection(Of String)
        Get
            Return _Classe192
        End Get
        Set(ByVal value As Collection(Of String))
            _Classe192 = value
        End Set
    End Property


    'D.Lgs.192/2005
    <System.ComponentModel.Category("_"), _
    System.ComponentModel.DisplayName("Codice")> _
    Public Property Codice() As String
        Get
            ' Codice carries only a category and a label, without the TypeConverter attribute the
            ' other labelled properties have.
            Return Me.m_Codice
        End Get
        Set(ByVal Value As String)
            Me.m_Codice = Value
        End Set
    End Property

    ''' <summary>
    ''' Category "_" groups this property with the other labelled ones, and DisplayName supplies the
    ''' caption shown in place of the member name.
    ''' </summary>
    <System.ComponentModel.TypeConverter(GetType(cVettori)), _
    System.ComponentModel.Category("_"), _
    System.ComponentModel.DisplayName("Descrizione")> _
    Public Property Descrizione() As String
        Get
            Return Me.m_Descrizione
        End Get
        Set(ByVal Value As String)
            Me.m_Descrizione = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as text without parsing, so "1,05" and "1.05" are both kept exactly as given; turning
    ''' the value into a number is left to whoever reads it.
    ''' </summary>
    <System.ComponentModel.TypeConverter(GetType(cVettori)), _
    System.ComponentModel.Category("_"), _
    System.ComponentModel.DisplayName("Fattore di conversione in energia primaria non rinnovabile")> _
    Public Property fpnren() As String
        Get
            Return Me.m_fpnren
        End Get
        Set(ByVal Value As String)
            Me.m_fpnren = Value
        End Set
    End Property

    ''' <summary>
    ''' Renewable counterpart of fpnren, also held as an unchecked String.
    ''' </summary>
    <System.ComponentModel.TypeConverter(GetType(cVettori)), _
    System.ComponentModel.Category("_"), _
    System.ComponentModel.DisplayName("Fattore di conversione in energia primaria rinnovabile")> _
    Public Property fpren() As String
        Get
            Return Me.m_fpren
        End Get
        Set(ByVal Value As String)
            Me.m_fpren = Value
        End Set
    End Property

    ''' <summary>
    ''' The emission factor is kept as a String like the other factors; an empty or Nothing value is
    ''' stored unchanged.
    ''' </summary>
    <System.ComponentModel.TypeConverter(GetType(cVettori)), _
    System.ComponentModel.Category("_"), _
    System.ComponentModel.DisplayName("Fattore di emissione CO2eq")> _
    Public Property Co2eq() As String
        Get
            Return Me.m_co2eq
        End Get
        Set(ByVal Value As String)
            Me.m_co2eq = Value
        End Set
    End Property

    <System.ComponentModel.TypeConverter(GetType(cVettori)), _
      System.ComponentModel.Category("_"), _
      System.ComponentModel.DisplayName("Unità di misura")> _
      Public Property UMisura() As String
        Get
            Return Me.m_UMisura
        End Get
        Set(ByVal Value As String)
            Me.m_UMisura = Value
        End Set
    End Property

    ''' <summary>
    ''' The label describes a calorific-value conversion factor, but the value is still free text.
    ''' </summary>
    <System.ComponentModel.TypeConverter(GetType(cVettori)), _
      System.ComponentModel.Category("_"), _
      System.ComponentModel.DisplayName("Fattore di conversione dell'energia fornita (potere calorifico)")> _
      Public Property PCinf() As String
        Get
            Return Me.m_pcInf
        End Get
        Set(ByVal Value As String)
            Me.m_pcInf = Value
        End Set
    End Property


    ''' <summary>
    ''' Flag for electric energy; it stays False unless set, because the constructor assigns
    ''' nothing.
    ''' </summary>
    <System.ComponentModel.TypeConverter(GetType(cVettori)), _
      System.ComponentModel.Category("_"), _
      System.ComponentModel.DisplayName("Energia elettrica")> _
      Public Property Enel() As Boolean
        Get
            Return Me.m_Enel
        End Get
        Set(ByVal Value As Boolean)
            Me.m_Enel = Value
        End Set
    End Property

    ''' <summary>
    ''' Free-text classification; no code here links it to the Classe192 collection, which is set
    ''' separately.
    ''' </summary>
    <System.ComponentModel.TypeConverter(GetType(cVettori)), _
      System.ComponentModel.Category("_"), _
      System.ComponentModel.DisplayName("Classificazione D.Lgs.192/2005")> _
      Public Property Classificazione() As String
        Get
            Return Me.m_Classificazione
        End Get
        Set(ByVal Value As String)
            Me.m_Classificazione = Value
        End Set
    End Property

    ''' <summary>
    ''' Includi, ColorBak, IsSelected, VGuid and Abilitato have no display attributes, so
    ''' property-grid views show them under their member names, with no custom category.
    ''' </summary>
    Public Property Includi() As Boolean
        Get
            Return Me.m_Includi
        End Get
        Set(ByVal Value As Boolean)
            Me.m_Includi = Value
        End Set

    End Property
    Public Property ColorBak() As String
        Get
            Return Me.m_ColorBak
        End Get
        Set(ByVal Value As String)
            Me.m_ColorBak = Value
        End Set

    End Property

    Public Property IsSelected() As Boolean
        Get
            Return Me.m_IsSelected
        End Get
        Set(ByVal Value As Boolean)
            Me.m_IsSelected = Value
        End Set
    End Property

    ''' <summary>
    ''' The identifier is kept as a String rather than a Guid, so no format is enforced.
    ''' </summary>
    Public Property VGuid() As String
        Get
            Return Me.m_VGuid
        End Get
        Set(ByVal Value As String)
            Me.m_VGuid = Value
        End Set
    End Property

    Public Property Abilitato() As Boolean
        Get
            Return Me.m_Abilitato
        End Get
        Set(ByVal Value As Boolean)
            Me.m_Abilitato = Value
        End Set
    End Property
    ''' <summary>
    ''' Leaves every field at its default value: Nothing for the strings and Classe192, False for
    ''' the flags.
    ''' </summary>
    Public Sub New()

    End Sub

End Class
