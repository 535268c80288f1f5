' Test-only stand-in for the WPF value types that the program's modules hold in shared fields
' (common: GridLength, MessageBoxResult), so that those modules load under the tests.
Namespace System.Windows

    Public Enum GridUnitType
        Auto
        Pixel
        Star
    End Enum

    Public Structure GridLength
        Public Value As Double
        Public GridUnitType As GridUnitType
    End Structure

    Public Enum MessageBoxResult
        None = 0
        OK = 1
        Cancel = 2
        Yes = 6
        No = 7
    End Enum

End Namespace
