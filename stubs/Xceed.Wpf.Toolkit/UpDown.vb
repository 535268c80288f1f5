' Stand-in for the Extended WPF Toolkit numeric up/down boxes (IntegerUpDown, DecimalUpDown, SingleUpDown).
' A TextBox whose Text and nullable Value stay in step (empty text = no value); Up/Down keys and the mouse
' wheel step the value by Increment within Minimum/Maximum; ValueChanged is raised on every change of Value.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Xceed.Wpf.Toolkit.Primitives

    Public MustInherit Class UpDownBase(Of T As Structure)
        Inherits TextBox

        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(T?), GetType(UpDownBase(Of T)), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnValuePropertyChanged))
        Public Shared ReadOnly MinimumProperty As DependencyProperty = DependencyProperty.Register("Minimum", GetType(T?), GetType(UpDownBase(Of T)), New PropertyMetadata(Nothing))
        Public Shared ReadOnly MaximumProperty As DependencyProperty = DependencyProperty.Register("Maximum", GetType(T?), GetType(UpDownBase(Of T)), New PropertyMetadata(Nothing))
        Public Shared ReadOnly IncrementProperty As DependencyProperty = DependencyProperty.Register("Increment", GetType(T?), GetType(UpDownBase(Of T)), New PropertyMetadata(Nothing))
        Public Shared ReadOnly DefaultValueProperty As DependencyProperty = DependencyProperty.Register("DefaultValue", GetType(T?), GetType(UpDownBase(Of T)), New PropertyMetadata(Nothing))
        Public Shared ReadOnly FormatStringProperty As DependencyProperty = DependencyProperty.Register("FormatString", GetType(String), GetType(UpDownBase(Of T)), New PropertyMetadata(String.Empty, AddressOf OnFormatChanged))
        ''' <summary>
        ''' AllowTextInput is only stored here, so typing still changes the value when it is False,
        ''' whereas the library's box then refuses typed text.
        ''' </summary>
        Public Shared ReadOnly AllowTextInputProperty As DependencyProperty = DependencyProperty.Register("AllowTextInput", GetType(Boolean), GetType(UpDownBase(Of T)), New PropertyMetadata(True))
        Public Shared ReadOnly OrientationProperty As DependencyProperty = DependencyProperty.Register("Orientation", GetType(Orientation), GetType(UpDownBase(Of T)), New PropertyMetadata(Orientation.Vertical))
        Public Shared ReadOnly ValueChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("ValueChanged", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of Object)), GetType(UpDownBase(Of T)))

        Private _syncing As Boolean

        Public Property Value As T?
            Get
                Return CType(GetValue(ValueProperty), T?)
            End Get
            Set(value As T?)
                SetValue(ValueProperty, value)
            End Set
        End Property

        Public Property Minimum As T?
            Get
                Return CType(GetValue(MinimumProperty), T?)
            End Get
            Set(value As T?)
                SetValue(MinimumProperty, value)
            End Set
        End Property

        Public Property Maximum As T?
            Get
                Return CType(GetValue(MaximumProperty), T?)
            End Get
            Set(value As T?)
                SetValue(MaximumProperty, value)
            End Set
        End Property

        Public Property Increment As T?
            Get
                Return CType(GetValue(IncrementProperty), T?)
            End Get
            Set(value As T?)
                SetValue(IncrementProperty, value)
            End Set
        End Property

        Public Property DefaultValue As T?
            Get
                Return CType(GetValue(DefaultValueProperty), T?)
            End Get
            Set(value As T?)
                SetValue(DefaultValueProperty, value)
            End Set
        End Property

        Public Property FormatString As String
            Get
                Return CStr(GetValue(FormatStringProperty))
            End Get
            Set(value As String)
                SetValue(FormatStringProperty, value)
            End Set
        End Property

        Public Property AllowTextInput As Boolean
            Get
                Return CBool(GetValue(AllowTextInputProperty))
            End Get
            Set(value As Boolean)
                SetValue(AllowTextInputProperty, value)
            End Set
        End Property

        Public Property Orientation As Orientation
            Get
                Return CType(GetValue(OrientationProperty), Orientation)
            End Get
            Set(value As Orientation)
                SetValue(OrientationProperty, value)
            End Set
        End Property

        Public Custom Event ValueChanged As RoutedPropertyChangedEventHandler(Of Object)
            AddHandler(handler As RoutedPropertyChangedEventHandler(Of Object))
                MyBase.AddHandler(ValueChangedEvent, handler)
            End AddHandler
            RemoveHandler(handler As RoutedPropertyChangedEventHandler(Of Object))
                MyBase.RemoveHandler(ValueChangedEvent, handler)
            End RemoveHandler
            RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
                MyBase.RaiseEvent(e)
            End RaiseEvent
        End Event

        Private Shared Sub OnValuePropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim box = DirectCast(d, UpDownBase(Of T))
            If Not box._syncing Then box.WriteText()
            box.RaiseEvent(New RoutedPropertyChangedEventArgs(Of Object)(e.OldValue, e.NewValue, ValueChangedEvent))
        End Sub

        Private Shared Sub OnFormatChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(d, UpDownBase(Of T)).WriteText()
        End Sub

        ' Value → Text.
        Private Sub WriteText()
            Dim v = Value
            Dim s As String = String.Empty
            If v.HasValue Then
                If String.IsNullOrEmpty(FormatString) Then
                    s = CType(CObj(v.Value), IFormattable).ToString(Nothing, CultureInfo.CurrentCulture)
                Else
                    s = CType(CObj(v.Value), IFormattable).ToString(FormatString, CultureInfo.CurrentCulture)
                End If
            End If
            _syncing = True
            Try
                Text = s
            Finally
                _syncing = False
            End Try
        End Sub

        ' Text → Value (text that is no number leaves the value as it was).
        Protected Overrides Sub OnTextChanged(e As TextChangedEventArgs)
            MyBase.OnTextChanged(e)
            If _syncing Then Return
            Dim newValue As T?
            If String.IsNullOrWhiteSpace(Text) Then
                newValue = Nothing
            Else
                Dim d As Decimal
                If Not Decimal.TryParse(Text.Trim(), NumberStyles.Any, CultureInfo.CurrentCulture, d) Then Return
                newValue = FromDecimal(d)
            End If
            _syncing = True
            Try
                Value = newValue
            Finally
                _syncing = False
            End Try
        End Sub

        ''' <summary>
        ''' The library's control also has up and down spinner buttons; none are drawn here, so keys
        ''' and the wheel are the only way to step.
        ''' </summary>
        Protected Overrides Sub OnPreviewKeyDown(e As KeyEventArgs)
            MyBase.OnPreviewKeyDown(e)
            If e.Key = Key.Up Then
                StepValue(1) : e.Handled = True
            ElseIf e.Key = Key.Down Then
                StepValue(-1) : e.Handled = True
            End If
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseWheelEventArgs)
            MyBase.OnMouseWheel(e)
            If IsKeyboardFocusWithin AndAlso Not IsReadOnly Then
                StepValue(Math.Sign(e.Delta)) : e.Handled = True
            End If
        End Sub

        Private Sub StepValue(direction As Integer)
            If IsReadOnly OrElse Not IsEnabled Then Return
            Dim inc As Decimal = If(Increment.HasValue, ToDecimal(Increment.Value), 1D)
            Dim d As Decimal = If(Value.HasValue, ToDecimal(Value.Value) + direction * inc, If(DefaultValue.HasValue, ToDecimal(DefaultValue.Value), 0D))
            If Minimum.HasValue AndAlso d < ToDecimal(Minimum.Value) Then d = ToDecimal(Minimum.Value)
            If Maximum.HasValue AndAlso d > ToDecimal(Maximum.Value) Then d = ToDecimal(Maximum.Value)
            Value = FromDecimal(d)
        End Sub

        Private Shared Function ToDecimal(v As T) As Decimal
            Return Convert.ToDecimal(v, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function FromDecimal(d As Decimal) As T
            Return CType(Convert.ChangeType(d, GetType(T), CultureInfo.InvariantCulture), T)
        End Function
    End Class

End Namespace

Namespace Xceed.Wpf.Toolkit

    Public Class IntegerUpDown
        Inherits Primitives.UpDownBase(Of Integer)
    End Class

    Public Class DecimalUpDown
        Inherits Primitives.UpDownBase(Of Decimal)
    End Class

    Public Class SingleUpDown
        Inherits Primitives.UpDownBase(Of Single)
    End Class

End Namespace
