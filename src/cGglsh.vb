' Keeps the values Componente, Esposizione, Gglsh and Verifica, and tells bound listeners when any
' of them changes. Each setter compares the new value with its backing field. Only when they
' differ does it store the value and call OnPropertyChanged with the property's name.
Option Compare Text
Imports System.ComponentModel

Public Class cGglsh
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' cSfondo and cTesto are plain auto-properties, so changing them raises no PropertyChanged and
    ''' a bound view will not refresh on its own.
    ''' </summary>
    Public Property cSfondo As String
    Public Property cTesto As String
    Private m_componente As String
    Private m_esposizione As String
    Private m_gglsh As Single
    Private m_verifica As String


    Public Property Componente() As String
        Get
            Return m_componente
        End Get
        Set(ByVal value As String)
            ' Option Compare Text makes this test ignore case, so changing "abc" to "ABC" keeps
            ' the old text and raises nothing.
            If m_componente <> value Then
                m_componente = value
                OnPropertyChanged("Componente")
            End If
        End Set
    End Property
    Public Property Esposizione() As String
        Get
            Return m_esposizione
        End Get
        Set(ByVal value As String)
            If m_esposizione <> value Then
                m_esposizione = value
                OnPropertyChanged("Esposizione")
            End If
        End Set
    End Property
    Public Property Gglsh() As Single
        Get
            Return m_gglsh
        End Get
        Set(ByVal value As Single)
            ' NaN never equals itself, so assigning NaN raises the event on every call.
            If m_gglsh <> value Then
                m_gglsh = value
                OnPropertyChanged("Gglsh")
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
    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
