Public Class ScratchI16
    <Fact>
    Public Sub Dbg()
        Dim s As New IXDEZA.mAllineamentoStrutture.StrutturaOpacoInput With {
            .spess = {0.02, 0.25, 0.08}, .massa = {1400, 800, 30}, .condutti = {0.7, 0.5, 0.04},
            .condutza = {0, 0, 0}, .capter = {1000, 840, 1450}, .codice = {"I", "L", "P"},
            .Intonaco = {False, False, False}, .resistenza = {0, 0, 0}, .rsi = 0.13, .rse = 0.04}
        Dim r As New IXDEZA.mAllineamentoStrutture.RisultatiOpaco
        IXDEZA.mAllineamentoStrutture.CalcoloOpachi(s, r)
        Throw New Exception("res TS=" & r.Y12TS & " ki=" & r.CtaINT & " ke=" & r.CtaEst & " " & IXDEZA.mFunctionXml.xml13786.GetXml)
    End Sub
End Class
