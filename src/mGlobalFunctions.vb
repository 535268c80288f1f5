' Shared helpers for the program. Avviso builds an Italian warning from a message id, fills its %n
' placeholders from the arguments and passes the text to ucMsg.NuovoMessaggio. Other helpers
' convert month names to numbers and back, and parse numbers, booleans and Single arrays from
' strings. The decimal helpers depend on the shared separatoreDecimale: ReplaceSeparatoreDecimale
' turns it into "$", and LoadSeparatoreDecimale turns "$", "." or "," back into it. With Option
' Compare Text, the = comparisons and the string Select Case branches in this module ignore case.
Option Compare Text

Imports System.Globalization

Module mGlobalFunctions

    ''' <summary>
    ''' The values start at 1 and each following member is one higher; Avviso has one text for each
    ''' member.
    ''' </summary>
    Enum MSG_TXT
        MSG_DATO_OBBLIGATORIO = 1
        MSG_DATO_NON_CORRETTO
        MSG_FUORI_DAI_LIMITI
        MSG_UBOUND_GRIGLIE
        MSG_INVALID_OP_ROW
        MSG_IMPOSSIBILE_SALVARE_CODICE_DUPLICATO
        MSG_DATO_PROSPETTO_MANCANTE
        MSG_CODICE_COMPONENTE_NON_VALIDO
        MSG_CMP_ERRATO
        MSG_CMP_INCONGRUENTE
        MSG_NO_DATI_CLIMATICI
        MSG_REGIONE_INCONGRUENTE_CON_PROCEDURA
        MSG_DATA_NON_CORRETTA
        MSG_CODICE_NON_VALIDO
    End Enum

    ''' <summary>
    ''' Callers must supply two arguments for MSG_FUORI_DAI_LIMITI, five for MSG_CMP_ERRATO and four
    ''' for MSG_CMP_INCONGRUENTE, because those branches read Args by position. The other ids ignore
    ''' Args or use only the first. The finished text is always posted with code 0.
    ''' </summary>
    Public Sub Avviso(ByVal Id As MSG_TXT, ByVal ParamArray Args() As Object)
        Dim Msg As String

        Select Case Id
            Case MSG_TXT.MSG_DATO_OBBLIGATORIO
                Msg = "Dato obbligatorio. Non è possibile proseguire."
                ' A non-zero Args.Length converts to True, so the first argument is trimmed and
                ' appended after a space; with no arguments the fixed text stands alone.
                If Args.Length Then Msg = Msg & " " & Trim(Args(0))
            Case MSG_TXT.MSG_DATO_NON_CORRETTO
                Msg = "E' stato inserito un valore non valido. Non è possibile proseguire."
                If Args.Length Then Msg = Msg & " " & Trim(Args(0))
            Case MSG_TXT.MSG_FUORI_DAI_LIMITI
                Msg = "E' stato inserito un valore numerico che eccede i limiti previsti (valori validi da %1 a %2). Il valore precedente è stato ripristinato."
                ' For example, Args (0, 100) gives "...valori validi da 0 a 100...".
                Msg = Replace(Msg, "%1", Args(0))
                Msg = Replace(Msg, "%2", Args(1))
            Case MSG_TXT.MSG_UBOUND_GRIGLIE
                Msg = "E' stato superato il numero di righe massimo previsto (100)."
            Case MSG_TXT.MSG_INVALID_OP_ROW
                Msg = "Operazione non valida per la riga selezionata."
            Case MSG_TXT.MSG_IMPOSSIBILE_SALVARE_CODICE_DUPLICATO
                Msg = "Impossibile salvare. Il codice è duplicato! Modificare i dati e procedere al salvataggio."
            Case MSG_TXT.MSG_DATO_PROSPETTO_MANCANTE
                Msg = "Dato da prospetto non inserito"
            Case MSG_TXT.MSG_CODICE_COMPONENTE_NON_VALIDO
                Msg = "Codice componente non valido!"
            Case MSG_TXT.MSG_CMP_ERRATO
                Msg = "Il componente %1, presente nella riga '%2' della griglia della scheda Trasmissione della zona %3, dell' ambiente %4, non esiste o non è un %5!"
                Msg = Replace(Msg, "%1", Args(0))
                Msg = Replace(Msg, "%2", Args(1))
                Msg = Replace(Msg, "%3", Args(2))
                Msg = Replace(Msg, "%4", Args(3))
                Msg = Replace(Msg, "%5", Args(4))
            Case MSG_TXT.MSG_CMP_INCONGRUENTE
                Msg = "Verificare l'incongruenza dei dati per il componente %1, presente nella riga '%2' della griglia della scheda Trasmissione della zona %3, dell'ambiente %4!"
                Msg = Replace(Msg, "%1", Args(0))
                Msg = Replace(Msg, "%2", Args(1))
                Msg = Replace(Msg, "%3", Args(2))
                Msg = Replace(Msg, "%4", Args(3))
            Case MSG_TXT.MSG_NO_DATI_CLIMATICI
                Msg = "Attenzione! Mancano i dati climatici!"
            Case MSG_TXT.MSG_REGIONE_INCONGRUENTE_CON_PROCEDURA
                Msg = "La regione selezionata è incongruente con la procedura di calcolo richiesta!"
            Case MSG_TXT.MSG_DATA_NON_CORRETTA
                Msg = "E' stato inserita una data non corretta! Il formato della data deve essere gg/mm/aaaa."
            Case MSG_TXT.MSG_CODICE_NON_VALIDO
                Msg = "Codice non valido o riservato!"
        End Select
        ucMsg.NuovoMessaggio(0, Msg)
    End Sub

    ''' <summary>
    ''' Every ".", "," and "$" becomes the current separator. With separatoreDecimale set to ",",
    ''' both "1.5" and "1$5" become "1,5".
    ''' </summary>
    Public Function LoadSeparatoreDecimale(s As String) As String
        s = Replace(s, ".", separatoreDecimale)
        s = Replace(s, ",", separatoreDecimale)
        Return Replace(s, "$", separatoreDecimale)
    End Function

    ''' <summary>
    ''' This is the inverse placeholder step: with separator ",", the text "3,2" becomes "3$2", so
    ''' the stored text no longer depends on the locale.
    ''' </summary>
    Public Function ReplaceSeparatoreDecimale(s As String) As String
        Return Replace(s, separatoreDecimale, "$")
    End Function

    ''' <summary>
    ''' A month outside 1–12 leaves the function before any assignment, so it returns Nothing.
    ''' Choose is 1-based: 3 gives "Marzo".
    ''' </summary>
    Public Function LongMonthDesc(mese As Integer) As String
        If mese < 1 Or mese > 12 Then Exit Function
        LongMonthDesc = Choose(mese, "Gennaio", "Febbraio", "Marzo", "Aprile", "Maggio", "Giugno", "Luglio", "Agosto", "Settembre", "Ottobre", "Novembre", "Dicembre")
    End Function

    ''' <summary>
    ''' This is the inverse of LongMonthDesc, and Option Compare Text lets "marzo" match. A name
    ''' that matches no case returns the default 0.
    ''' </summary>
    Public Function DaMeseANumero(mese As String) As Integer
        Select Case mese
            Case "Gennaio"
                DaMeseANumero = 1
            Case "Febbraio"
                DaMeseANumero = 2
            Case "Marzo"
                DaMeseANumero = 3
            Case "Aprile"
                DaMeseANumero = 4
            Case "Maggio"
                DaMeseANumero = 5
            Case "Giugno"
                DaMeseANumero = 6
            Case "Luglio"
                DaMeseANumero = 7
            Case "Agosto"
                DaMeseANumero = 8
            Case "Settembre"
                DaMeseANumero = 9
            Case "Ottobre"
                DaMeseANumero = 10
            Case "Novembre"
                DaMeseANumero = 11
            Case "Dicembre"
                DaMeseANumero = 12
        End Select
    End Function

    ''' <summary>
    ''' Val only reads "." as a decimal point, so the separator is converted first and "%" is
    ''' removed. With ",", "12,5%" becomes "12.5", which gives 12.5. Text with no leading number
    ''' gives 0.
    ''' </summary>
    Public Function LoadNum(ByVal s As String) As Double
        If separatoreDecimale <> "." Then
            s = Replace(s, separatoreDecimale, ".")
        End If
        s = Replace(s, "%", "")
        Return Val(s)
    End Function

    Public Function LoadBool(ByVal s As String) As Boolean
        ' Trasforma la stringa nel booleano.

        ' Se la stringa è vuota restituisce il valore di default.
        If s Is Nothing Then Return False

        ' Under Option Compare Text, "true" and "TRUE" both match. "1" is also true, and any other
        ' text, including "", gives False.
        If s.ToUpper = "True".ToUpper Then Return True
        If s = "1" Then Return True

        Return False
    End Function

    ''' <summary>
    ''' The group separator is removed, the decimal separator becomes ".", the string is split on
    ''' separator and each piece goes through Val. For example, with ",", "1,5;2" split on ";" gives
    ''' {1.5, 2}, and an empty piece gives 0.
    ''' </summary>
    Public Function GetArrayFromString(ByVal s As String, ByVal separator As String) As Single()
        Dim sarray() As String
        Dim ritorno As New List(Of Single)
        ' The group separator is removed only when it is not ".", so a "." produced as the decimal
        ' point is not lost.
        If NumberFormatInfo.CurrentInfo.NumberGroupSeparator <> "." Then s = Replace(s, NumberFormatInfo.CurrentInfo.NumberGroupSeparator, "")
        If separatoreDecimale <> "." Then s = Replace(s, separatoreDecimale, ".")
        sarray = Split(s, separator)
        For i As Integer = 0 To sarray.Length - 1
            ritorno.Add(CSng(Val(sarray(i))))
        Next
        Return ritorno.ToArray
    End Function

End Module
