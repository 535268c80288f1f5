Imports C1.WPF
Imports C1.WPF.FlexGrid

Partial Public Class ucAppendiceA
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Modalità funzionamento
    ''' </summary>
    Public Enum MODALITA_FUNZIONAMENTO
        ''' <summary>
        ''' Riscaldamento/Raffrescamento
        ''' </summary>
        RISC_RAFF
        ''' <summary>
        ''' Solo riscaldamento
        ''' </summary>
        SOLO_RISCALDAMENTO
        ''' <summary>
        ''' Solo raffrescamento
        ''' </summary>
        SOLO_RAFFRESCAMENTO
    End Enum

End Class
