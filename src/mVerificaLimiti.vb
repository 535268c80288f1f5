' Reads the minimum-requirements table tree, narrowing it to the Fabbricato for the current
' procedure id and then to the Anno matching Id_Procedura_Trasm. Both routines then walk that
' year's thermal-transmittance Componente list. One reports whether any component is of type
' Vetro; the other fills a combo with the Giacitura values for a given component type. Option
' Compare Text makes the type checks case-insensitive.
Option Compare Text
Module mVerificaLimiti

    Function ControlloEsistenzaVerificavetri() As Boolean
        Dim verificaVetri As Boolean = False
        Dim xAnno As Chilkat.Xml
        Dim xComp As Chilkat.Xml

        xAnno = XMLPointerToPath(xmlTabelle_DM_RequisitiMinimi, TAG_ED)
        If xAnno IsNot Nothing Then
            xAnno = xAnno.SearchForAttribute(xAnno, "Fabbricato", "id_proc", id_Procedura)
            If xAnno IsNot Nothing Then
                xAnno = xAnno.SearchForAttribute(xAnno, "Anno", "id", Id_Procedura_Trasm)
                xComp = XMLPointerToPath(xAnno, "Trasmittanza_Termica|Componente")
                ' Walks siblings from the first Componente and stops at the first glass entry; an
                ' empty or absent list leaves the result False.
                Do While xComp IsNot Nothing
                    If xComp.GetAttrValue("Tipo") = "Vetro" Then
                        verificaVetri = True
                        Exit Do
                    End If
                    xComp = xComp.NextSibling
                Loop
            End If
        End If

        Return verificaVetri
    End Function

    ''' <summary>
    ''' cbov is late-bound, so any object with Items.Add works. Items are appended without clearing,
    ''' so calling twice lists each position twice.
    ''' </summary>
    Sub CaricaComboGiacituraVerifiche(tipocomponente As String, cbov As Object)
        Dim xAnno As Chilkat.Xml
        Dim xComp As Chilkat.Xml
        xAnno = XMLPointerToPath(xmlTabelle_DM_RequisitiMinimi, TAG_ED)
        If xAnno IsNot Nothing Then
            xAnno = xAnno.SearchForAttribute(xAnno, "Fabbricato", "id_proc", id_Procedura)
            If xAnno IsNot Nothing Then
                xAnno = xAnno.SearchForAttribute(xAnno, "Anno", "id", Id_Procedura_Trasm)
                xComp = XMLPointerToPath(xAnno, "Trasmittanza_Termica|Componente")
                Dim i As Integer
                Do While xComp IsNot Nothing
                    If xComp.GetAttrValue("Tipo") = tipocomponente Then
                        cbov.Items.Add(xComp.GetAttrValue("Giacitura"))
                    End If
                    i += 1
                    xComp = xComp.NextSibling
                Loop
            End If
        End If

    End Sub

End Module
