' Holds one plant record for editing in a bound list. Each selection (three services H, C, W, the
' plant type and the vettore) is stored as an integer index into a shared lookup array, and a
' read-only companion property turns that index into display text. Setters accept only changed
' values, and for indices only in-range ones, then raise PropertyChanged. BeginEdit snapshots the
' record so that CancelEdit can write it back through those same setters.
Option Compare Text
Imports Chilkat
Public Class cImpiantoConv
    Implements ComponentModel.IEditableObject, ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' Default 0 points at index 0, which in m_tipiImpianto and m_tipiVettore is an empty string,
    ''' so a new record shows blank text there.
    ''' </summary>
    Private m_idServizioH, m_idServizioC, m_idServizioW, m_idImpianto, m_anno As Integer
    Private m_catasto As String
    Private m_idVettore As Integer
    Private m_potNom As Double
    ''' <summary>
    ''' Snapshot taken by BeginEdit and read by CancelEdit; EndEdit clears it, but CancelEdit leaves
    ''' it in place.
    ''' </summary>
    Private backupCopy As cImpiantoConv
    ''' <summary>
    ''' True from BeginEdit until the next EndEdit or CancelEdit, so each of those acts at most once
    ''' per edit.
    ''' </summary>
    Private inEdit As Boolean

    ''' <summary>
    ''' Filled once when the class is first used. GetServizioH replaces the array, and ServizioH and
    ''' ServizioHID use whichever array is current at the time of the call.
    ''' </summary>
    Public Shared m_tipiServizioH() As String = mFunctionXml.caricaGeneratoriH()   ' servizio riscaldamento
    Public Shared m_tipiServizioC() As String = mFunctionXml.caricaGeneratoriC()   ' servizio raffrescamento
    Public Shared m_tipiServizioW() As String = mFunctionXml.caricaGeneratoriW()   ' servizio acqua calda sanitaria
    ''' <summary>
    ''' 38 entries, so ImpiantoID accepts only 0 to 37.
    ''' </summary>
    Public Shared m_tipiImpianto() As String = {"",
            "Caldaia standard",
            "Caldaia a condensazione",
            "Stufa o caminetto",
            "Riscaldamento elettrico",
            "HP elettrica aria-aria",
            "HP elettrica aria-acqua",
            "HP elettrica acqua-aria",
            "HP elettrica acqua-acqua",
            "HP ad assorbimento aria-aria",
            "HP ad assorbimento aria-acqua",
            "HP ad assorbimento acqua-aria",
            "HP ad assorbimento acqua-acqua",
            "HP a motore endotermico aria-aria",
            "HP a motore endotermico aria-acqua",
            "HP a motore endotermico acqua-aria",
            "HP a motore endotermico acqua-acqua",
            "Impianto solare termico",
            "Impianto fotovoltaico",
            "Cogeneratore",
            "Teleriscaldamento",
            "Eolico",
            "Ventilatori",
            "Lampade ad incandescenza",
            "Lampade fluorescenti",
            "Lampade a led",
            "Lampade a scarica",
            "Ascensore a motore elettrico a fune con contrappeso",
            "Ascensore a motore elettrico a fune con argano agganciato",
            "Ascensore idraulico",
            "Scala mobile",
            "Marciapiede mobile",
            "Altro",
            "Scalda-acqua autonomo istantaneo a gas",
            "Scalda-acqua autonomo ad accumulo a gas",
            "Scalda-acqua autonomo a pompa di calore",
            "Scaldacqua a pompa di calore",
            "Boiler elettrico"}
    ''' <summary>
    ''' 15 entries, so VettoreID accepts only 0 to 14.
    ''' </summary>
    Public Shared m_tipiVettore() As String = {"",
             "Energia elettrica",
             "Gas naturale",
             "GPL",
            "Carbone",
            "Gasolio e Olio combustibile",
            "Biomasse solide",
            "Biomasse liquide",
            "Biomasse gassose",
            "Solare fotovoltaico",
            "Solare termico",
            "Eolico",
            "Teleriscaldamento",
            "Teleraffrescamento",
            "altro"}

    Public Sub New()
    End Sub

    Public ReadOnly Property ServizioH As String
        Get
            ' There is no bounds check here; the index is checked only in ServizioHID's setter,
            ' against the array that was current when the value was set.
            Return m_tipiServizioH(m_idServizioH)
        End Get
    End Property
    Public ReadOnly Property ServizioC As String
        Get
            Return m_tipiServizioC(m_idServizioC)
        End Get
    End Property
    Public ReadOnly Property ServizioW As String
        Get
            Return m_tipiServizioW(m_idServizioW)
        End Get
    End Property
    Public Property ServizioHID As Integer
        Get
            Return m_idServizioH
        End Get
        Set(value As Integer)
            ' An unchanged value raises nothing. An out-of-range value, such as -1 or a value
            ' equal to the array length, is dropped without an exception, so the old ID stays.
            If value <> m_idServizioH Then
                If value > -1 AndAlso value < m_tipiServizioH.Length Then
                    m_idServizioH = value
                    OnPropertyChanged("ServizioHID")
                End If
            End If
        End Set
    End Property
    Public Property ServizioCID As Integer
        Get
            Return m_idServizioC
        End Get
        Set(value As Integer)
            If value <> m_idServizioC Then
                If value > -1 AndAlso value < m_tipiServizioC.Length Then
                    m_idServizioC = value
                    OnPropertyChanged("ServizioCID")
                End If
            End If
        End Set
    End Property
    Public Property ServizioWID As Integer
        Get
            Return m_idServizioW
        End Get
        Set(value As Integer)
            If value <> m_idServizioW Then
                If value > -1 AndAlso value < m_tipiServizioW.Length Then
                    m_idServizioW = value
                    OnPropertyChanged("ServizioWID")
                End If
            End If
        End Set
    End Property
    Public ReadOnly Property Impianto As String
        Get
            Return m_tipiImpianto(m_idImpianto)
        End Get
    End Property
    Public Property ImpiantoID As Integer
        Get
            Return m_idImpianto
        End Get
        Set(value As Integer)
            If value <> m_idImpianto Then
                ' For example, ImpiantoID = 38 is ignored because m_tipiImpianto.Length is 38, and
                ' 37 is the last value accepted.
                If value > -1 AndAlso value < m_tipiImpianto.Length Then
                    m_idImpianto = value
                    ' Only the ID name is raised; bindings to the Impianto text get no
                    ' notification of their own.
                    OnPropertyChanged("ImpiantoID")
                End If
            End If
        End Set
    End Property
    Public Property Anno As Integer
        Get
            Return m_anno
        End Get
        Set(value As Integer)
            ' Any integer is accepted, with no range check.
            If m_anno <> value Then
                m_anno = value
                OnPropertyChanged("Anno")
            End If
        End Set
    End Property
    Public Property Catasto As String
        Get
            Return m_catasto
        End Get
        Set(value As String)
            ' Under Option Compare Text this comparison ignores case, so changing "abc" to "ABC"
            ' keeps "abc" and raises nothing. VB also treats Nothing and an empty string as equal
            ' here.
            If m_catasto <> value Then
                m_catasto = value
                OnPropertyChanged("Catasto")
            End If
        End Set
    End Property
    Public ReadOnly Property Vettore As String
        Get
            Return m_tipiVettore(m_idVettore)
        End Get
    End Property
    Public Property VettoreID As Integer
        Get
            Return m_idVettore
        End Get
        Set(value As Integer)
            If value <> m_idVettore Then
                If value > -1 AndAlso value < m_tipiVettore.Length Then
                    m_idVettore = value
                    OnPropertyChanged("VettoreID")
                End If
            End If
        End Set
    End Property
    Public Property PotNom As Double
        Get
            Return m_potNom
        End Get
        Set(value As Double)
            ' The comparison is exact, so any different Double, however close, counts as a change.
            If m_potNom <> value Then
                m_potNom = value
                OnPropertyChanged("PotNom")
            End If
        End Set
    End Property
    Public Shared Function GetServizioH() As String()
        ' Reloads on every call and replaces the shared array for all instances; IDs already
        ' stored are not rechecked against the new length.
        m_tipiServizioH = mFunctionXml.caricaGeneratoriH()
        GetServizioH = m_tipiServizioH
    End Function
    Public Shared Function GetServizioC() As String()
        m_tipiServizioC = mFunctionXml.caricaGeneratoriC()
        GetServizioC = m_tipiServizioC
    End Function
    Public Shared Function GetServizioW() As String()
        m_tipiServizioW = mFunctionXml.caricaGeneratoriW()
        GetServizioW = m_tipiServizioW
    End Function
    ''' <summary>
    ''' Returns the shared array itself rather than a copy, so writing to its elements changes the
    ''' text that every instance displays.
    ''' </summary>
    Public Shared Function GetImpianto() As String()
        GetImpianto = m_tipiImpianto
    End Function
    Public Shared Function GetVettore() As String()
        GetVettore = m_tipiVettore
    End Function

    Public Sub BeginEdit() Implements System.ComponentModel.IEditableObject.BeginEdit
        If inEdit = False Then
            inEdit = True
            ' MemberwiseClone copies the fields shallowly, which is enough because the edited
            ' fields are value types or strings. A second BeginEdit during the same edit is
            ' ignored, so the first snapshot is kept.
            backupCopy = Me.MemberwiseClone
        End If
    End Sub

    Public Sub CancelEdit() Implements System.ComponentModel.IEditableObject.CancelEdit
        ' Nominato inEdit per cui ripristino i valori memorizzati nella copia di backup
        If inEdit = True Then
            inEdit = False
            ' Values are restored through the setters, so each field that differs raises
            ' PropertyChanged. An ID that no longer fits a reloaded array is left as it is rather
            ' than restored.
            Me.ServizioHID = backupCopy.ServizioHID
            Me.ServizioCID = backupCopy.ServizioCID
            Me.ServizioWID = backupCopy.ServizioWID
            Me.ImpiantoID = backupCopy.ImpiantoID
            Me.Anno = backupCopy.Anno
            Me.Catasto = backupCopy.Catasto
            Me.VettoreID = backupCopy.VettoreID
            Me.PotNom = backupCopy.PotNom
        End If
    End Sub

    Public Sub EndEdit() Implements System.ComponentModel.IEditableObject.EndEdit
        ' Nominato inEdit per cuil'active record non è più nominato e non riconverto ai vecchi valori
        If inEdit = True Then
            inEdit = False
            ' Once the snapshot is dropped, a later CancelEdit does nothing because inEdit is
            ' False.
            backupCopy = Nothing
        End If
    End Sub
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The sender is always this record, and the name is a string literal at each call site, so
    ''' renaming a property means changing that literal too.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Class
