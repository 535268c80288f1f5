' Holds one row of five string values as an object that bound views can watch. Each setter stores
' a new value only when it differs from the old one, then raises PropertyChanged with the
' property's own name. Option Compare Text governs every string comparison in this file.
Option Compare Text

Imports System.ComponentModel
Imports System.Windows.Controls

Partial Public Class ucRaffDistribuzione
    Inherits UserControl

#Region "Controlli"
#End Region

End Class

Public Class cDistribuzioneC
    Implements INotifyPropertyChanged

    Private m_Guid As String
    Private m_descrizione As String
    Private m_distribuzione As String
    Private m_metodo As String
    Private m_lunghezza As String

    Public Property Guid As String
        Get
            Return m_Guid
        End Get

        Set(ByVal value As String)
            ' Under Option Compare Text this comparison ignores case, so changing "abc" to "ABC"
            ' keeps the old value and raises no event. Every setter below works the same way.
            If m_Guid <> value Then
                m_Guid = value
                OnPropertyChanged("Guid")
            End If
        End Set
    End Property

    Public Property Descrizione As String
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
    Public Property Distribuzione As String
        Get
            Return m_distribuzione
        End Get

        Set(ByVal value As String)
            If m_distribuzione <> value Then
                m_distribuzione = value
                OnPropertyChanged("Distribuzione")
            End If
        End Set
    End Property
    Public Property Metodo As String
        Get
            Return m_metodo
        End Get

        Set(ByVal value As String)
            If m_metodo <> value Then
                m_metodo = value
                OnPropertyChanged("Metodo")
            End If
        End Set
    End Property
    Public Property Lunghezza As String
        Get
            Return m_lunghezza
        End Get

        Set(ByVal value As String)
            If m_lunghezza <> value Then
                m_lunghezza = value
                OnPropertyChanged("Lunghezza")
            End If
        End Set
    End Property
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The name passed in must match the property name exactly, because listeners use it to know
    ''' which property to read again.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal propertyName As String)
        ' Listeners run synchronously on the setter's thread. With no handlers attached,
        ' RaiseEvent does nothing.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
