' Stand-in for MaterialDesignThemes.Wpf.HintAssist and ShadowAssist: attached values stored and read back
' (no visual effect in the stand-in).
Imports System.Windows

Namespace MaterialDesignThemes.Wpf

    Public NotInheritable Class HintAssist
        Public Shared ReadOnly HintProperty As DependencyProperty = DependencyProperty.RegisterAttached("Hint", GetType(Object), GetType(HintAssist), New PropertyMetadata(Nothing))

        Public Shared Function GetHint(element As DependencyObject) As Object
            Return element.GetValue(HintProperty)
        End Function
        Public Shared Sub SetHint(element As DependencyObject, value As Object)
            element.SetValue(HintProperty, value)
        End Sub
    End Class

    ''' <summary>
    ''' The library's enum runs up to Depth5; only Depth0 and Depth1 exist here.
    ''' </summary>
    Public Enum ShadowDepth
        Depth0
        Depth1
    End Enum

    Public NotInheritable Class ShadowAssist
        Public Shared ReadOnly ShadowDepthProperty As DependencyProperty = DependencyProperty.RegisterAttached("ShadowDepth", GetType(ShadowDepth), GetType(ShadowAssist), New PropertyMetadata(ShadowDepth.Depth0))

        Public Shared Function GetShadowDepth(element As DependencyObject) As ShadowDepth
            Return CType(element.GetValue(ShadowDepthProperty), ShadowDepth)
        End Function
        Public Shared Sub SetShadowDepth(element As DependencyObject, value As ShadowDepth)
            element.SetValue(ShadowDepthProperty, value)
        End Sub
    End Class

End Namespace
