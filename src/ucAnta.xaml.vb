''' <summary>
''' One sash cell of the window-frame editor (wndInfissi). The frame is drawn as a border whose sides
''' are the frame widths in cm, the pane as glass (TipoVetro 0) or opaque panel (TipoVetro 1), and
''' the frame turns red while the cell is the selected one (ColoreSelezione 1). A left click raises
''' Click with the cell's column and row.
''' </summary>
Public Class ucAnta

    Public Event Click(idxCol As Integer, idxRow As Integer)

    Public idxColonna As Integer
    Public idxRiga As Integer
    Public Enabled As Boolean = True
    Public Vincola As Boolean

    Private m_Sx, m_Dx, m_Up, m_Dw As Integer
    Private m_TipoVetro As Integer
    Private m_ColoreSelezione As Integer

    Public Property DimensioneTelaioSx As Integer
        Get
            Return m_Sx
        End Get
        Set(value As Integer)
            m_Sx = value
            disegna()
        End Set
    End Property

    Public Property DimensioneTelaioDx As Integer
        Get
            Return m_Dx
        End Get
        Set(value As Integer)
            m_Dx = value
            disegna()
        End Set
    End Property

    Public Property DimensioneTelaioUp As Integer
        Get
            Return m_Up
        End Get
        Set(value As Integer)
            m_Up = value
            disegna()
        End Set
    End Property

    Public Property DimensioneTelaioDw As Integer
        Get
            Return m_Dw
        End Get
        Set(value As Integer)
            m_Dw = value
            disegna()
        End Set
    End Property

    Public Property TipoVetro As Integer
        Get
            Return m_TipoVetro
        End Get
        Set(value As Integer)
            m_TipoVetro = value
            disegna()
        End Set
    End Property

    Public Property ColoreSelezione As Integer
        Get
            Return m_ColoreSelezione
        End Get
        Set(value As Integer)
            m_ColoreSelezione = value
            disegna()
        End Set
    End Property

    Private Sub disegna()
        bdrTelaio.BorderThickness = New Thickness(Math.Max(m_Sx, 0), Math.Max(m_Up, 0), Math.Max(m_Dx, 0), Math.Max(m_Dw, 0))
        bdrTelaio.BorderBrush = If(m_ColoreSelezione = 1, Brushes.Red, Brushes.SaddleBrown)
        bdrVetro.Background = If(m_TipoVetro = 1, Brushes.Gray, Brushes.LightBlue)
    End Sub

    Private Sub ucAnta_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonUp
        If Enabled Then RaiseEvent Click(idxColonna, idxRiga)
    End Sub

End Class
