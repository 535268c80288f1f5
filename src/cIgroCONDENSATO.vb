' Defines three data types: two bindable records and a plain item type. VIgroCondensaSuperficiale
' carries a Mese, nine Single values and a ColorBak string, and offers
' BeginEdit/CancelEdit/EndEdit rollback through a MemberwiseClone snapshot. VIgroCondensaInterstiz
' carries a Mese, four Single values and an ObservableCollection of Interfaccia items, but has no
' edit transaction. Interfaccia is a plain holder of Codice, Gc and Ma that raises no
' notifications. The notifying setters compare old and new values first, and Option Compare Text
' makes the Mese comparisons case-insensitive.
Option Compare Text
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Public Class VIgroCondensaSuperficiale
    Implements INotifyPropertyChanged
    Implements IEditableObject

    Public Sub New()

    End Sub
    ''' <summary>
    ''' A new row holds an empty Mese, zero in every Single field and Nothing in m_ColorBak.
    ''' </summary>
    Private m_Mese As String = String.Empty
    Private m_tEst As Single
    Private m_pEst As Single
    Private m_deltaP As Single
    Private m_pInt As Single
    Private m_pSat As Single
    Private m_tsiMin As Single
    Private m_tInt As Single
    Private m_fRsi As Single
    Private m_tsi As Single
    Private m_ColorBak As String

    ''' <summary>
    ''' Unlike the other properties, ColorBak stores the value without comparing it and raises no
    ''' PropertyChanged. It is also left out of CancelEdit's restore list, so a value set during an
    ''' edit survives a cancel.
    ''' </summary>
    Public Property ColorBak() As String
        Get
            Return m_ColorBak
        End Get
        Set(ByVal value As String)
            m_ColorBak = value
        End Set
    End Property

    Public Property Mese() As String
        Get
            Return m_Mese
        End Get
        Set(ByVal value As String)
            ' The comparison is case-insensitive under Option Compare Text, so assigning "abc"
            ' over "ABC" is ignored and raises nothing.
            If value <> m_Mese Then
                m_Mese = value
                NotifyPropertyChanged("Mese")
            End If
        End Set
    End Property

    Public Property tEst() As Single
        Get
            Return m_tEst
        End Get
        Set(ByVal value As Single)
            ' Assigning the same Single value is silent. NaN always compares unequal, so assigning
            ' NaN notifies on every assignment.
            If value <> m_tEst Then
                m_tEst = value
                NotifyPropertyChanged("tEst")
            End If
        End Set
    End Property
    Public Property pEst() As Single
        Get
            Return m_pEst
        End Get
        Set(ByVal value As Single)
            If value <> m_pEst Then
                m_pEst = value
                NotifyPropertyChanged("pEst")
            End If
        End Set
    End Property
    Public Property deltaP() As Single
        Get
            Return m_deltaP
        End Get
        Set(ByVal value As Single)
            If value <> m_deltaP Then
                m_deltaP = value
                NotifyPropertyChanged("deltaP")
            End If
        End Set
    End Property
    Public Property pInt() As Single
        Get
            Return m_pInt
        End Get
        Set(ByVal value As Single)
            If value <> m_pInt Then
                m_pInt = value
                NotifyPropertyChanged("pInt")
            End If
        End Set
    End Property
    Public Property pSat() As Single
        Get
            Return m_pSat
        End Get
        Set(ByVal value As Single)
            If value <> m_pSat Then
                m_pSat = value
                NotifyPropertyChanged("pSat")
            End If
        End Set
    End Property
    Public Property tsiMin() As Single
        Get
            Return m_tsiMin
        End Get
        Set(ByVal value As Single)
            If value <> m_tsiMin Then
                m_tsiMin = value
                NotifyPropertyChanged("tsiMin")
            End If
        End Set
    End Property
    Public Property tInt() As Single
        Get
            Return m_tInt
        End Get
        Set(ByVal value As Single)
            If value <> m_tInt Then
                m_tInt = value
                NotifyPropertyChanged("tInt")
            End If
        End Set
    End Property
    Public Property fRsi() As Single
        Get
            Return m_fRsi
        End Get
        Set(ByVal value As Single)
            If value <> m_fRsi Then
                m_fRsi = value
                NotifyPropertyChanged("fRsi")
            End If
        End Set
    End Property
    Public Property tsi() As Single
        Get
            Return m_tsi
        End Get
        Set(ByVal value As Single)
            If value <> m_tsi Then
                m_tsi = value
                NotifyPropertyChanged("tsi")
            End If
        End Set
    End Property
    ' OBBLIGATI PER VIEW MODEL
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Handlers run synchronously inside the setter that called this. With no subscribers,
    ''' RaiseEvent does nothing.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' This follows the same snapshot pattern as the other editable type: temp_Task is filled by
    ''' BeginEdit, and m_Editing guards CancelEdit and EndEdit.
    ''' </summary>
    Private temp_Task As VIgroCondensaSuperficiale = Nothing
    Private m_Editing As Boolean = False
    Public Sub BeginEdit() Implements IEditableObject.BeginEdit
        If Not m_Editing Then
            ' Only the first BeginEdit of an open edit takes the snapshot. The shallow clone is
            ' enough because every field is a Single or an immutable string.
            temp_Task = DirectCast(Me.MemberwiseClone(), VIgroCondensaSuperficiale)
            m_Editing = True
        End If
    End Sub
    Public Sub CancelEdit() Implements IEditableObject.CancelEdit
        ' Mese and the nine Single properties are put back through their setters, so only those
        ' changed since BeginEdit raise PropertyChanged. ColorBak keeps whatever was assigned
        ' during the edit.
        If m_Editing Then
            Mese = temp_Task.Mese
            tEst = temp_Task.tEst
            pEst = temp_Task.pEst
            deltaP = temp_Task.deltaP
            pInt = temp_Task.pInt
            pSat = temp_Task.pSat
            tsiMin = temp_Task.tsiMin
            tInt = temp_Task.tInt
            fRsi = temp_Task.fRsi
            tsi = temp_Task.tsi
            m_Editing = False
        End If
    End Sub
    Public Sub EndEdit() Implements IEditableObject.EndEdit
        ' Commits by dropping the snapshot; the values already written stay as they are. Without
        ' an open edit this does nothing.
        If m_Editing Then
            temp_Task = Nothing
            m_Editing = False
        End If
    End Sub
End Class

''' <summary>
''' Implements only INotifyPropertyChanged, so it has no BeginEdit/CancelEdit and every assignment
''' takes effect immediately with no rollback.
''' </summary>
Public Class VIgroCondensaInterstiz
    Implements INotifyPropertyChanged
    Public Sub New()

    End Sub
    Private m_Mese As String = String.Empty
    Private m_tInt As Single
    Private m_tEst As Single
    Private m_pInt As Single
    Private m_pEst As Single
    ''' <summary>
    ''' A new collection is created for each instance, so Interfacce is never Nothing unless a
    ''' caller assigns Nothing. Adding or removing Interfaccia items raises the collection's own
    ''' CollectionChanged event, not PropertyChanged on this object.
    ''' </summary>
    Private m_Interfacce As New ObservableCollection(Of Interfaccia)

    Public Property Mese() As String
        Get
            Return m_Mese
        End Get
        Set(ByVal value As String)
            If value <> m_Mese Then
                m_Mese = value
                NotifyPropertyChanged("Mese")
            End If
        End Set
    End Property
    Public Property tInt() As Single
        Get
            Return m_tInt
        End Get
        Set(ByVal value As Single)
            If value <> m_tInt Then
                m_tInt = value
                NotifyPropertyChanged("tInt")
            End If
        End Set
    End Property
    Public Property tEst() As Single
        Get
            Return m_tEst
        End Get
        Set(ByVal value As Single)
            If value <> m_tEst Then
                m_tEst = value
                NotifyPropertyChanged("tEst")
            End If
        End Set
    End Property
    Public Property pInt() As Single
        Get
            Return m_pInt
        End Get
        Set(ByVal value As Single)
            If value <> m_pInt Then
                m_pInt = value
                NotifyPropertyChanged("pInt")
            End If
        End Set
    End Property
    Public Property pEst() As Single
        Get
            Return m_pEst
        End Get
        Set(ByVal value As Single)
            If value <> m_pEst Then
                m_pEst = value
                NotifyPropertyChanged("pEst")
            End If
        End Set
    End Property

    Public Property Interfacce() As ObservableCollection(Of Interfaccia)
        Get
            Return m_Interfacce
        End Get
        Set(ByVal value As ObservableCollection(Of Interfaccia))
            ' There is no comparison here, so PropertyChanged fires even when the same collection
            ' instance is assigned again. Listeners then pick up whichever collection is now held,
            ' and this object keeps no reference to the previous one.
            m_Interfacce = value
            NotifyPropertyChanged("Interfacce")
        End Set
    End Property
    ' OBBLIGATI PER VIEW MODEL
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class

''' <summary>
''' Interfaccia raises no change events. Altering Codice, Gc or Ma on an item already inside
''' Interfacce is reported neither by the item nor by the ObservableCollection that holds it.
''' </summary>
Public Class Interfaccia
    Public Sub New()

    End Sub
    Private _Codice As String
    Public Property Codice() As String
        Get
            Return _Codice
        End Get
        Set(ByVal value As String)
            _Codice = value
        End Set
    End Property
    ''' <summary>
    ''' Gc and Ma default to 0, and Codice stays Nothing until it is set.
    ''' </summary>
    Private _Gc As Single
    Public Property Gc() As Single
        Get
            Return _Gc
        End Get
        Set(ByVal value As Single)
            _Gc = value
        End Set
    End Property
    Private _Ma As Single
    Public Property Ma() As Single
        Get
            Return _Ma
        End Get
        Set(ByVal value As Single)
            _Ma = value
        End Set
    End Property
End Class
