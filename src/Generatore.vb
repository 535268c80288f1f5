Imports System.ComponentModel

Public Class Generatore
    Implements INotifyPropertyChanged

    Public Property sGuid As String = ""
    Public Property Descrizione As String = ""
    Public Property Tipo As String = ""
    ''' <summary>
    ''' Unlike the string properties above, this and ColoreV start as Nothing rather than an empty
    ''' string.
    ''' </summary>
    Public Property ImageV As String
    Public Property ColoreV As String
    Public Property bRisc As Boolean = True
    Public Property bAcs As Boolean = True

#Region "Proprietà utili alla GUI"
    ''' <summary>
    ''' Code in the same assembly that writes this field directly changes the selection without
    ''' raising PropertyChanged.
    ''' </summary>
    Friend m_IsSelected As Boolean
    Public Overridable Property IsSelected() As Boolean
        Get
            Return m_IsSelected
        End Get
        Set(ByVal value As Boolean)
            ' Returning early on an unchanged value means listeners are notified only of real
            ' changes.
            If value = m_IsSelected Then Return
            m_IsSelected = value

            ' The name passed must match the property name exactly, or bound listeners will not
            ' refresh it.
            NotifyPropertyChanged("IsSelected")
        End Set
    End Property
#End Region

#Region "Inotifypropertychanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub NotifyPropertyChanged(ByVal propName As String)
        ' RaiseEvent does nothing when no handler is attached, so no null check is needed.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region
End Class
