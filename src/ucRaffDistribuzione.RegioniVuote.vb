Imports System.Drawing
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class ucRaffDistribuzione
    Inherits System.Windows.Controls.UserControl

#Region "TAB Canali"

#Region "--- Connessione 1 ---"

#End Region

#Region "--- Connessione 2 ---"


#End Region

#Region "--- Connessione 3 ---"


#End Region

#Region "--- Connessione 4 ---"


#End Region

#Region "--- Connessione 5 ---"


#End Region

#Region "--- Definizione Lunghezza Totale ---"

#End Region

#End Region

#Region "TAB Smaltimento Cond."


#End Region

#Region "TAB Ausiliari"

#End Region

#Region "Aggiornamento Form"

#End Region

#Region "--- GESTIONE EVENTI ---"

#End Region

    'Appendice A de446 Menu15
#Region "APPENDICE A"
#End Region

End Class
