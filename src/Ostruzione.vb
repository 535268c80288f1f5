' Holds three Double values and raises PropertyChanged on each assignment, so listeners bound to
' these properties can refresh.
Imports System.ComponentModel
Public Class Ostruzione
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Callers pass the property name as a literal string, so the text must match the property name
    ''' exactly or listeners will not see that change.
    ''' </summary>
    Protected Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _aziScomp As Double
    Private _aziAppa As Double
    Private _altezza As Double

    Public Property AziScomp() As Double
        Get
            Return _aziScomp
        End Get
        Set(value As Double)
            ' Stores and notifies even when the value is unchanged, unlike cTermico.IsSelected, so
            ' every assignment reaches listeners.
            _aziScomp = value
            OnPropertyChanged("AziScomp")
        End Set
    End Property

    Public Property AziAppa() As Double
        Get
            Return _aziAppa
        End Get
        Set(value As Double)
            _aziAppa = value
            OnPropertyChanged("AziAppa")
        End Set
    End Property

    Public Property Altezza() As Double
        Get
            Return _altezza
        End Get
        Set(value As Double)
            _altezza = value
            OnPropertyChanged("Altezza")
        End Set
    End Property

End Class
