' Hosts a WPF control that, when loaded, reads a XAML file named by the field stringa from the
' folder mVariabili.PercorsoProspetti, parses it into a Grid and adds it to grdp, so stringa must
' be set before Loaded fires. A second class exposes one text property with change notification.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

Partial Public Class ucProspetto
    Public stringa As String
    Public captionLabel As String
    Public captionFrm As Object

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Public strProspetto As New strProspetto

    Private Sub ucProspetto_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.DataContext = captionLabel
        Using _sr As New IO.StreamReader(mVariabili.PercorsoProspetti & "\" & stringa)
            Using _s = System.Xml.XmlReader.Create(_sr)
                Dim pgrdp As Grid = XamlReader.Load(_s)
                grdp.Children.Add(pgrdp)
            End Using
        End Using
    End Sub
End Class
Public Class strProspetto
    Implements ComponentModel.INotifyPropertyChanged

    Private m_Ptext As String
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Property Ptext As String
        Get
            Return m_Ptext
        End Get
        Set(ByVal value As String)
            ' Under Option Compare Text this comparison ignores case, so replacing "abc" with
            ' "ABC" neither stores the new value nor raises PropertyChanged; Nothing and an empty
            ' string also count as equal.
            If m_Ptext = value Then Exit Property
            m_Ptext = value
            OnPropertyChanged("Ptext")
        End Set
    End Property

    Private Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Class
