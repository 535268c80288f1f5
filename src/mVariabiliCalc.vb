Module mVariabiliCalc
    ''' <summary>
    ''' Value type, so assigning a tEnel copies all three efficiencies.
    ''' </summary>
    Structure tEnel
        Public fpel As Double       'Rendimento elettrico Idraulica
        Public fpelren As Double    'Rendimento elettrico Idraulica bonificato con Ilente, g, sigma
        Public femel As Double      'Rendimento elettrico Eolico
    End Structure
End Module
