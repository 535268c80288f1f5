' Stand-in for the ComponentOne WPF core library: C1Border, a Border.
Namespace C1.WPF

    Public Class C1Border
        Inherits Border
    End Class

End Namespace
