' Keeps five strings (Componente, Descrizione, Zona, Ambiente, Verifica) and four Single values
' (UMedia, Limite, Area, HT), and notifies bound listeners when any of these nine changes. It uses
' the same pattern as cGglsh: each setter writes its backing field and calls OnPropertyChanged
' only when the new value differs from the stored one. The event carries the literal property
' name, which listeners use to pick the value to re-read.
Option Compare Text
Imports System.ComponentModel

Public Class cTmedia
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' These two auto-properties sit outside the notification scheme: assigning them fires no
    ''' event, so anything bound to them must be refreshed another way.
    ''' </summary>
    Public Property cSfondo As String
    Public Property cTesto As String
    Private m_componente As String
    Private m_descrizione As String
    Private m_umedia As Single
    Private m_limite As Single
    Private m_zona As String
    Private m_ambiente As String
    Private m_area As Single
    Private m_ht As Single
    Private m_verifica As String

    Public Property Componente() As String
        Get
            Return m_componente
        End Get
        Set(ByVal value As String)
            ' Under Option Compare Text this comparison is case-insensitive, and VB treats Nothing
            ' as equal to "", so assigning "" to a field still holding Nothing neither stores it
            ' nor notifies.
            If m_componente <> value Then
                m_componente = value
                OnPropertyChanged("Componente")
            End If
        End Set
    End Property

    Public Property Descrizione() As String
        Get
            Return m_descrizione
        End Get
        Set(ByVal value As String)
            If m_descrizione <> value Then
                m_descrizione = value
                OnPropertyChanged("Descrizione")
            End If
        End Set
    End Property

    Public Property UMedia() As Single
        Get
            Return m_umedia
        End Get
        Set(ByVal value As Single)
            ' The value is already narrowed to Single here, so two Double results differing only
            ' beyond Single precision, such as 1.00000001 and 1.0, both become 1.0 and count as no
            ' change.
            If m_umedia <> value Then
                m_umedia = value
                OnPropertyChanged("UMedia")
            End If
        End Set
    End Property

    Public Property Limite() As Single
        Get
            Return m_limite
        End Get
        Set(ByVal value As Single)
            If m_limite <> value Then
                m_limite = value
                OnPropertyChanged("Limite")
            End If
        End Set
    End Property

    Public Property Zona() As String
        Get
            Return m_zona
        End Get
        Set(ByVal value As String)
            If m_zona <> value Then
                m_zona = value
                OnPropertyChanged("Zona")
            End If
        End Set
    End Property

    Public Property Ambiente() As String
        Get
            Return m_ambiente
        End Get
        Set(ByVal value As String)
            If m_ambiente <> value Then
                m_ambiente = value
                OnPropertyChanged("Ambiente")
            End If
        End Set
    End Property

    Public Property Area() As Single
        Get
            Return m_area
        End Get
        Set(ByVal value As Single)
            If m_area <> value Then
                m_area = value
                OnPropertyChanged("Area")
            End If
        End Set
    End Property

    Public Property HT() As Single
        Get
            Return m_ht
        End Get
        Set(ByVal value As Single)
            If m_ht <> value Then
                m_ht = value
                ' The name string must match the property exactly, or listeners will not recognise
                ' which value changed and bound views stay stale.
                OnPropertyChanged("HT")
            End If
        End Set
    End Property


    Public Property Verifica() As String
        Get
            Return m_verifica
        End Get
        Set(ByVal value As String)
            If m_verifica <> value Then
                m_verifica = value
                OnPropertyChanged("Verifica")
            End If
        End Set
    End Property

    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' RaiseEvent runs every handler synchronously on the caller's thread, so handlers finish
    ''' before the setter returns, and an exception in a handler surfaces from the assignment.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
