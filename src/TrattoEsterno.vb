' Top tree node: a name and an ObservableCollection of DistVTrattoEsterno children, both set by
' the constructor, using the same change-notification pattern as the node classes below it.
Option Compare Text
Imports System.ComponentModel
Imports System.Collections
Imports System.Collections.ObjectModel


Public Class TrattoEsterno
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Starts as String.Empty, and the constructor assigns through Nome, so passing "" or Nothing
    ''' raises no event and leaves this empty.
    ''' </summary>
    Private m_Nome As String = String.Empty

    Public Property Nome As String
        Get
            Return Me.m_Nome
        End Get
        Set(value As String)
            If Not value = Me.m_Nome Then
                Me.m_Nome = value
                Me.NotifyPropertyChanged("Nome")
            End If
        End Set
    End Property
    Public Property ImageV As String
    Public Property ColoreV As String
    Public Property Tratti As ObservableCollection(Of DistVTrattoEsterno)
    Public Sub New(name As String)
        Me.Nome = name
        Me.Tratti = New Collections.ObjectModel.ObservableCollection(Of DistVTrattoEsterno)
    End Sub

    Public Property IsExpanded As Boolean = True
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Friend m_IsSelected As Boolean

    Public Overridable Property IsSelected() As Boolean
        Get
            Return m_IsSelected
        End Get
        Set(value As Boolean)
            If value = m_IsSelected Then

                Return

            End If
            m_IsSelected = value
            NotifyPropertyChanged("IsSelected")
        End Set
    End Property
    ''' <summary>
    ''' Called by Nome and IsSelected only; Tratti, ImageV, ColoreV and IsExpanded are automatic
    ''' properties and never call it.
    ''' </summary>
    Public Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

End Class
