' Carries a description, a Double surface value, an image string and two flags. Only IsSelected
' raises PropertyChanged, so changes to the auto-properties reach no listener.
Imports System.ComponentModel

Public Class cTermico
    Implements System.ComponentModel.INotifyPropertyChanged
    Public Property Guid As String = ""
    Public Property Descrizione As String = ""
    Public Property Superficie As Double = 0.0
    Public Property Image As String
    Public Property bRisc As Boolean = False
    Public Property bAcs As Boolean = False

    ''' <summary>
    ''' Being Friend, this field lets code in the same assembly change the selection without raising
    ''' PropertyChanged.
    ''' </summary>
    Friend m_IsSelected As Boolean
    Public Overridable Property IsSelected() As Boolean
        Get
            Return Me.m_IsSelected
        End Get
        Set(ByVal value As Boolean)
            ' Equal values return early, so reassigning the same selection raises no event.
            If value = Me.m_IsSelected Then Return
            Me.m_IsSelected = value
            Me.OnPropertyChanged("IsSelected")
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class
