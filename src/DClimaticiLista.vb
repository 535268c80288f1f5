' Holds a five-string record with change notification and IEditableObject support, for use as a
' bindable row. Fields start as String.Empty rather than Nothing. Setters compare
' case-insensitively, through Option Compare Text, and raise PropertyChanged only when the value
' differs. An edit session runs BeginEdit, then either CancelEdit, which copies the snapshot back
' through the setters, or EndEdit, which drops it; both are ignored when no edit is open.
Option Compare Text
Imports System.ComponentModel

Public Class DClimaticiLista
    Implements INotifyPropertyChanged
    Implements IEditableObject
    Private m_Regione As String = String.Empty
    Public Property Regione As String
        Get
            Return m_Regione
        End Get
        Set(ByVal value As String)
            ' With Option Compare Text, changing only letter case, such as "roma" to "ROMA", is
            ' treated as no change and the old casing stays.
            If value <> m_Regione Then
                m_Regione = value
                NotifyPropertyChanged("Regione")
            End If
        End Set
    End Property
    Private m_Provincia As String = String.Empty
    Public Property Provincia As String
        Get
            Return m_Provincia
        End Get
        Set(ByVal value As String)
            If value <> m_Provincia Then
                m_Provincia = value
                NotifyPropertyChanged("Provincia")
            End If
        End Set
    End Property
    Private m_SiglaProv As String = String.Empty
    Public Property SiglaProv As String
        Get
            Return m_SiglaProv
        End Get
        Set(ByVal value As String)
            If value <> m_SiglaProv Then
                m_SiglaProv = value
                NotifyPropertyChanged("SiglaProv")
            End If
        End Set
    End Property
    Private m_Comune As String = String.Empty
    Public Property Comune As String
        Get
            Return m_Comune
        End Get
        Set(ByVal value As String)
            If value <> m_Comune Then
                m_Comune = value
                NotifyPropertyChanged("Comune")
            End If
        End Set
    End Property
    Private m_CodiceISTAT As String = String.Empty
    Public Property CodiceISTAT As String
        Get
            Return m_CodiceISTAT
        End Get
        Set(ByVal value As String)
            If value <> m_CodiceISTAT Then
                m_CodiceISTAT = value
                NotifyPropertyChanged("CodiceISTAT")
            End If
        End Set
    End Property
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Public, so outside code can also raise a notification for any property name.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    ''' <summary>
    ''' Shallow snapshot of this object, held between BeginEdit and EndEdit or CancelEdit.
    ''' </summary>
    Private temp_Task As DClimaticiLista = Nothing
    Private m_Editing As Boolean = False
    Public Sub BeginEdit() Implements IEditableObject.BeginEdit
        ' A repeated BeginEdit keeps the original snapshot instead of overwriting it with
        ' already-edited values.
        If m_Editing = False Then
            temp_Task = Me.MemberwiseClone
            m_Editing = True
        End If
    End Sub
    Public Sub CancelEdit() Implements IEditableObject.CancelEdit
        If m_Editing = True Then
            ' Each assignment goes through its setter, so only the fields edited since BeginEdit
            ' raise PropertyChanged.
            Regione = temp_Task.Regione
            Provincia = temp_Task.Provincia
            SiglaProv = temp_Task.SiglaProv
            Comune = temp_Task.Comune
            CodiceISTAT = temp_Task.CodiceISTAT
            m_Editing = False
        End If
    End Sub
    Public Sub EndEdit() Implements IEditableObject.EndEdit
        If m_Editing = True Then
            ' The snapshot is released; later edits need a new BeginEdit.
            temp_Task = Nothing
            m_Editing = False
        End If
    End Sub
End Class
