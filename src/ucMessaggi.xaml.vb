' Collects messages for a grid. NuovoMessaggio maps a numeric type to an icon name and colour,
' adds a Messaggi item to itemsMsg and rebinds ReportList; CancellaMessaggi and CaricaLista empty
' both. Messaggi raises PropertyChanged from its setters so bound cells refresh. Option Compare
' Text makes the setters' string checks case-insensitive, so a change of letter case alone is
' ignored.
Option Compare Text

Imports System.ComponentModel
Imports System.Windows
Imports C1.WPF.FlexGrid

Public Class ucMessaggi
	Public Sub CancellaMessaggi()
		itemsMsg.Clear()
		' After this the grid stays unbound until the next NuovoMessaggio rebinds it.
		ReportList.ItemsSource = Nothing
	End Sub
	Public Sub NuovoMessaggio(tipo As Integer, descr As String)
		Dim img As String = Nothing
		Dim Coloracc As String = Nothing

		' Types 0, 1 and 2 pick an icon and ARGB colour; any other value leaves both Nothing.
		Select Case tipo
			Case 0
				img = "AlertCircle"
				Coloracc = "#FFBD3028"
			Case 1
				img = "Alert"
				Coloracc = "#FFF3DC69"
			Case 2
				img = "Information"
				Coloracc = "#FF52B6E8"
		End Select
		itemsMsg.Add(New Messaggi With {.Descrizione = descr, .tipo = tipo, .ImgMsg = img, .ColorMsg = Coloracc})
		' Rebinding on every add restores the source after CancellaMessaggi cleared it; Invalidate
		' forces a redraw.
		ReportList.ItemsSource = itemsMsg
		ReportList.Invalidate()
	End Sub
	Public Sub CaricaLista()
		CancellaMessaggi()
		ReportList.Invalidate()
	End Sub

End Class

Public Class Messaggi
	Implements INotifyPropertyChanged
	Public m_tipo As Integer
	Dim m_codice As String
	Dim m_descrizione As String
	Dim m_ImgMsg As String
	Dim m_ColorMsg As String

	Public Property tipo As Integer
		Get
			Return m_tipo
		End Get
		Set(value As Integer)
			' Assigning the same value raises no event.
			If m_tipo <> value Then
				m_tipo = value
				OnPropertyChanged("tipo")
			End If
		End Set
	End Property

	Public Property Descrizione As String
		Get
			Return m_descrizione
		End Get
		Set(value As String)
			If m_descrizione <> value Then
				m_descrizione = value
				OnPropertyChanged("Descrizione")
			End If
		End Set
	End Property
	Public Property ImgMsg As String
		Get
			Return m_ImgMsg
		End Get
		Set(value As String)
			If m_ImgMsg <> value Then
				m_ImgMsg = value
				OnPropertyChanged("ImgMsg")
			End If
		End Set
	End Property
	Public Property ColorMsg As String
		Get
			Return m_ColorMsg
		End Get
		Set(value As String)
			If m_ColorMsg <> value Then
				m_ColorMsg = value
				OnPropertyChanged("ColorMsg")
			End If
		End Set
	End Property

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	Private Sub OnPropertyChanged(ByVal propertyName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
	End Sub
End Class
Public Class ProspettoDaFile
	Dim m_Prospettostr As String

	Public Property ProspettoStr As String
		Get
			Return m_Prospettostr
		End Get
		Set(value As String)
			If m_Prospettostr <> value Then
				m_Prospettostr = value

			End If
		End Set
	End Property
End Class
