' Holds one set of bindable values (a text Mese, four Double values, three color-name strings and
' three enable flags) and raises PropertyChanged only when a setter actually changes a value.
' BeginEdit, CancelEdit and EndEdit form one edit transaction. BeginEdit snapshots the whole
' object. CancelEdit pushes the snapshot back through the setters so listeners see each revert.
' EndEdit drops the snapshot and keeps the current values. Option Compare Text makes every string
' comparison in the setters case-insensitive.
Option Compare Text
Imports System.ComponentModel

Public Class VIgroCondizioniContorno
    Implements INotifyPropertyChanged
    Implements IEditableObject
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Starts as an empty string rather than Nothing. VB treats Nothing and an empty string as
    ''' equal in &lt;&gt;, so assigning Nothing to a new object's Mese changes nothing and raises no
    ''' event.
    ''' </summary>
    Private m_Mese As String = String.Empty
    Public Property Mese() As String
        Get
            Return m_Mese
        End Get
        Set(ByVal value As String)
            ' Under Option Compare Text this test ignores case. Replacing "abc" with "ABC" keeps
            ' the old text and stays silent, so only a textual difference is stored and notified.
            If value <> m_Mese Then
                m_Mese = value
                NotifyPropertyChanged("Mese")
            End If
        End Set
    End Property


    ''' <summary>
    ''' The color fields start as the text "White". Because of the same case-insensitive check,
    ''' setting "white" leaves "White" stored and raises nothing.
    ''' </summary>
    Private m_ColorTempInt As String = "White"
    Public Property ColorTempInt() As String
        Get
            Return m_ColorTempInt
        End Get
        Set(ByVal value As String)
            If value <> m_ColorTempInt Then
                m_ColorTempInt = value
                NotifyPropertyChanged("ColorTempInt")
            End If
        End Set
    End Property


    Private m_ColorPressInt As String = "White"
    Public Property ColorPressInt() As String
        Get
            Return m_ColorPressInt
        End Get
        Set(ByVal value As String)
            If value <> m_ColorPressInt Then
                m_ColorPressInt = value
                NotifyPropertyChanged("ColorPressInt")
            End If
        End Set
    End Property

    Private m_ColorEst As String = "White"
    Public Property ColorEst() As String
        Get
            Return m_ColorEst
        End Get
        Set(ByVal value As String)
            If value <> m_ColorEst Then
                m_ColorEst = value
                NotifyPropertyChanged("ColorEst")
            End If
        End Set
    End Property


    Private m_Te As Double
    Public Property Te() As Double
        Get
            Return m_Te
        End Get
        Set(ByVal value As Double)
            ' Double inequality is true when both sides are NaN. Assigning NaN therefore raises
            ' PropertyChanged again even when Te already holds NaN, while any other repeated value
            ' is ignored.
            If value <> m_Te Then
                m_Te = value
                NotifyPropertyChanged("Te")
            End If
        End Set
    End Property

    Private m_Ti As Double
    Public Property Ti() As Double
        Get
            Return m_Ti
        End Get
        Set(ByVal value As Double)
            If value <> m_Ti Then
                m_Ti = value
                NotifyPropertyChanged("Ti")
            End If
        End Set
    End Property

    Private m_Pe As Double
    Public Property Pe() As Double
        Get
            Return m_Pe
        End Get
        Set(ByVal value As Double)
            If value <> m_Pe Then
                m_Pe = value
                NotifyPropertyChanged("Pe")
            End If
        End Set
    End Property

    Private m_Pi As Double
    Public Property Pi() As Double
        Get
            Return m_Pi
        End Get
        Set(ByVal value As Double)
            If value <> m_Pi Then
                m_Pi = value
                NotifyPropertyChanged("Pi")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The three Enabled flags start False, so assigning False to a new object raises no event.
    ''' </summary>
    Private m_EnabledTempInt As Boolean = False
    Public Property EnabledTempInt() As Boolean
        Get
            Return m_EnabledTempInt
        End Get
        Set(ByVal value As Boolean)
            If value <> m_EnabledTempInt Then
                m_EnabledTempInt = value
                NotifyPropertyChanged("EnabledTempInt")
            End If
        End Set
    End Property

    Private m_EnabledPresInt As Boolean = False
    Public Property EnabledPresInt() As Boolean
        Get
            Return m_EnabledPresInt
        End Get
        Set(ByVal value As Boolean)
            If value <> m_EnabledPresInt Then
                m_EnabledPresInt = value
                NotifyPropertyChanged("EnabledPresInt")
            End If
        End Set
    End Property


    Private m_EnabledEst As Boolean = False
    Public Property EnabledEst() As Boolean
        Get
            Return m_EnabledEst
        End Get
        Set(ByVal value As Boolean)
            If value <> m_EnabledEst Then
                m_EnabledEst = value
                NotifyPropertyChanged("EnabledEst")
            End If
        End Set
    End Property


    'OBBLIGATI PER L'INTERFACCIA
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The event is raised synchronously on the caller's thread, so a handler exception propagates
    ''' back into the setter that called this. With no subscribers, RaiseEvent does nothing.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' temp_Task holds the snapshot taken by BeginEdit, and m_Editing marks an open edit.
    ''' CancelEdit and EndEdit act only while m_Editing is True.
    ''' </summary>
    Private temp_Task As VIgroCondizioniContorno = Nothing
    Private m_Editing As Boolean = False
    Public Sub BeginEdit() Implements IEditableObject.BeginEdit
        ' A second BeginEdit during an open edit is ignored, so the snapshot keeps the values from
        ' the first call. A shallow MemberwiseClone is enough here because every field is a value
        ' type or an immutable string.
        If Not m_Editing Then
            temp_Task = DirectCast(Me.MemberwiseClone(), VIgroCondizioniContorno)
            m_Editing = True
        End If
    End Sub
    Public Sub CancelEdit() Implements IEditableObject.CancelEdit
        ' Values are restored through the public setters rather than the fields. Each property
        ' that differs from the snapshot raises PropertyChanged and bound views update, while
        ' unchanged ones stay silent. Calling CancelEdit without BeginEdit does nothing.
        If m_Editing Then
            Mese = temp_Task.Mese
            Te = temp_Task.Te
            Ti = temp_Task.Ti
            Pe = temp_Task.Pe
            Pi = temp_Task.Pi
            EnabledEst = temp_Task.EnabledEst
            ColorTempInt = temp_Task.ColorTempInt
            ColorPressInt = temp_Task.ColorPressInt
            ColorEst = temp_Task.ColorEst
            EnabledTempInt = temp_Task.EnabledTempInt
            EnabledPresInt = temp_Task.EnabledPresInt
            m_Editing = False
        End If
    End Sub
    Public Sub EndEdit() Implements IEditableObject.EndEdit
        ' Commits by discarding the snapshot, so the values written during the edit stay. Without
        ' an open edit this does nothing.
        If m_Editing Then
            temp_Task = Nothing
            m_Editing = False
        End If
    End Sub

End Class
