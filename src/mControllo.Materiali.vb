Option Compare Text

Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports Chilkat


Partial Module mControllo

    Public Function LeggiMaterialeXComposizione(ByRef XnOut As Chilkat.Xml, s As String) As Boolean
        ' The standard catalogue is searched with the id upper-cased and wins over a user entry
        ' with the same id. The user catalogue is searched with the id as passed.
        XnOut = xmlMateriali.SearchForAttribute(xmlMateriali, "Materiali", "id", UCase(s))
        If Not XnOut Is Nothing Then Return True
        XnOut = xmlMaterialiUtente.SearchForAttribute(xmlMaterialiUtente, "Materiali", "id", s)
        If Not XnOut Is Nothing Then Return True
        Return False
    End Function


    '  Carica la resistenza al vapor d' acqua in dry condition 

    Public Function CaricaResVapDry(xn As Chilkat.Xml, ByRef Mu As Double) As Single
        ' A positive Mu is returned as is. Otherwise Mu is recomputed from PvaDry and written back
        ' through ByRef, or left unchanged when PvaDry is 0.
        If Mu > 0 Then Return Mu
        If LoadNum(xn.GetChildContent("PvaDry")) <> 0 Then _
                Mu = CalcoloResVapDry(LoadNum(xn.GetChildContent("PvaDry")))
        CaricaResVapDry = Mu
    End Function

    ' calcolo della massa superficiale
    '
    Public Function MassaSuperficiale(wc As Collection) As Single
        Dim r() As Single
        Dim Sp() As Single
        Dim Db() As Single
        Dim Aderenza() As Boolean
        Dim Spt As Single
        Dim n As Integer
        Dim i As Integer
        Dim IstLayer As Object

        ' non ci sono strati
        If wc.Count = 0 Then Return Nothing

        ReDim r(wc.Count - 1)
        ReDim Sp(wc.Count - 1)
        ReDim Db(wc.Count - 1)
        ReDim Aderenza(wc.Count - 1)
        n = 0
        For Each Str As String In wc
            IstLayer = Split(Str, vbCrLf)
            r(n) = CSng(IstLayer(0))
            Sp(n) = CSng(IstLayer(1))
            Db(n) = CSng(IstLayer(2))
            Aderenza(n) = CBool(IstLayer(3))
            n += 1
        Next
        For i = 0 To n - 1
            ' spesso non c'è dentità
            If Sp(i) = 0 Or Db(i) = 0 Then Return -1 'valori non validi
        Next


        Spt = 0
        ' The first and last layers count only when not adherent. With a single layer, only the
        ' first-layer rule applies.
        If Not Aderenza(0) Then Spt = Db(0) * Sp(0)   'primo strato: se non è aderente alla parete
        For i = 1 To n - 2 'valuta la massa degli strati intermedi
            Spt += Db(i) * Sp(i)
        Next
        If n > 1 Then
            'se non è aderente alla porete 
            If Not Aderenza(n - 1) Then
                'Se il rivestimento più esterno 
                Spt += Db(n - 1) * Sp(n - 1)
            End If
        End If
        Return Spt
    End Function

    '
    ' Dato un wall collection calcola la massa frontale di ciascuno
    ' strato dalla parete esterna verso l'interno fino al 
    ' raggiungimento del 50% della massa frontale totale
    ' Ritorna in Kg / mq
    '
    Public Function MassaFrontale(wc As Collection) As Single
        Dim r() As Single
        Dim Sp() As Single
        Dim Db() As Single
        Dim Aderenza() As Boolean
        Dim Spt, Tot, SpAtt As Single
        Dim n As Integer
        Dim i As Integer
        Dim IstLayer As Object

        ' non ci sono strati
        If wc.Count = 0 Then Return Nothing

        ReDim r(wc.Count - 1)
        ReDim Sp(wc.Count - 1)
        ReDim Db(wc.Count - 1)
        ReDim Aderenza(wc.Count - 1)
        n = 0
        For Each Str As String In wc
            IstLayer = Split(Str, vbCrLf)
            r(n) = CSng(IstLayer(0))
            Sp(n) = CSng(IstLayer(1))
            Db(n) = CSng(IstLayer(2))
            ' Adherence is read from the fifth field here but from the fourth in
            ' MassaSuperficiale.
            Aderenza(n) = CBool(IstLayer(4))
            n += 1
        Next
        For i = 0 To n - 1
            ' spesso non c'è dentità
            If Sp(i) = 0 Or Db(i) = 0 Then Return -1 'valori non validi
        Next
        Tot = 0 ' spessore totale
        For i = 0 To n - 1
            Tot += Sp(i)
        Next
        SpAtt = 0
        Spt = 0
        For i = 0 To n - 1
            ' se deve contenere almeno un foglio di alluminio.
            ' Se è aderente ed è previsto un foglio di alluminio non lo contabiizza
            If i > 0 AndAlso (r(i) > 0 And r(i) < 0.05 Or Aderenza(i)) Then Exit For
            ' spessore attraversato.
            If SpAtt + Sp(i) > Tot / 2 Then
                'spessore dello stato attraversato
                Spt += Db(i) * (Tot / 2 - SpAtt)
                Exit For
            End If
            Spt += Sp(i) * Db(i)
            SpAtt += Sp(i)
        Next
        Return Spt
    End Function

End Module
