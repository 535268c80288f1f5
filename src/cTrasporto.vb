' Models transport entries grouped by type, with display image, colour and expand/selection flags
' on both levels. TipoTrasporto holds its cTrasporto items in an ObservableCollection created by
' its constructor. Each cTrasporto raises PropertyChanged only from the five string setters, and
' only when the value actually changes. Option Compare Text makes text the default string
' comparison in this file, but those setters pass CompareMethod.Binary explicitly.
Option Compare Text

Imports System.Collections.ObjectModel
Imports System.Windows

Public Class TipoTrasporto
    Public Sub New(ByVal name As String)
        Nome = name
        ' The collection starts non-Nothing, so callers can add items straight away. Adding or
        ' removing items raises CollectionChanged, but TipoTrasporto raises no notification when
        ' the property itself is reassigned.
        DettaglioTrasporto = New ObservableCollection(Of cTrasporto)()
    End Sub


    Public Property Nome As String
    Public Property ImageV As String
    Public Property ColoreV As String
    Public Property DettaglioTrasporto As ObservableCollection(Of cTrasporto)
    Public Property IsExpanded As Boolean
    Public Property IsSelected As Boolean
End Class

Public Class cTrasporto
    Implements ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The name passed must match the property name exactly for a listener to tie the event to that
    ''' property. With no handlers attached, RaiseEvent does nothing.
    ''' </summary>
    Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub


    Dim m_descrizione As String
    Public Property Descrizione() As String
        Get
            Return Me.m_descrizione
        End Get
        Set(ByVal value As String)
            ' StrComp with CompareMethod.Binary is case-sensitive, so a change of casing is
            ' stored and notified. It still treats Nothing and "" as equal, so switching
            ' between them silently keeps the old value. The same holds for every setter below.
            If StrComp(value, Me.m_descrizione, CompareMethod.Binary) <> 0 Then
                Me.m_descrizione = value
                NotifyPropertyChanged("Descrizione")
            End If
        End Set
    End Property
    Dim m_categoria As String
    Public Property Categoria() As String
        Get
            Return m_categoria
        End Get
        Set(ByVal value As String)
            ' The arguments are in the opposite order from the Descrizione setter, but only a
            ' non-zero result is tested, so the order has no effect.
            If StrComp(Me.m_categoria, value, CompareMethod.Binary) <> 0 Then
                Me.m_categoria = value
                NotifyPropertyChanged("Categoria")
            End If

        End Set
    End Property

    Dim m_portata As String
    Public Property Portata() As String
        Get
            Return m_portata
        End Get
        Set(ByVal value As String)
            If StrComp(Me.m_portata, value, CompareMethod.Binary) <> 0 Then
                Me.m_portata = value
                NotifyPropertyChanged("Portata")
            End If
        End Set
    End Property

    Dim m_passeggeri As String
    Public Property Passeggeri() As String
        Get
            Return m_passeggeri
        End Get
        Set(ByVal value As String)
            If StrComp(Me.m_passeggeri, value, CompareMethod.Binary) <> 0 Then
                Me.m_passeggeri = value
                NotifyPropertyChanged("Passeggeri")
            End If
        End Set
    End Property

    Dim m_impianto As String
    Public Property Impianto() As String
        Get
            Return m_impianto
        End Get
        Set(ByVal value As String)
            If StrComp(Me.m_impianto, value, CompareMethod.Binary) <> 0 Then
                Me.m_impianto = value
                NotifyPropertyChanged("Impianto")
            End If
        End Set
    End Property

    ''' <summary>
    ''' These auto-properties raise no PropertyChanged, so listeners are not told when they change
    ''' after binding.
    ''' </summary>
    Public Property Guid As String
    Public Property Tipo As String
    Public Property ImageV As String
    Public Property ColoreV As String
    Public Property IsExpanded As Boolean
    Public Property IsSelected As Boolean
End Class
