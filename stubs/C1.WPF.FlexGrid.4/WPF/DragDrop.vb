' Stand-in for the ComponentOne WPF core library: the drag-and-drop manager, over WPF's own
' DragDrop: registered sources start a drag on mouse move, registered targets raise DragDrop.
Imports System.Windows.Input

Namespace C1.WPF

    <Flags>
    Public Enum DragDropEffect
        None = 0
        Move = 1
        Copy = 2
        Link = 4
    End Enum

    Public Class DragDropEventArgs
        Inherits EventArgs

        Private ReadOnly _source As UIElement
        Private ReadOnly _target As UIElement
        Private ReadOnly _position As Func(Of IInputElement, Point)

        Friend Sub New(source As UIElement, target As UIElement, effect As DragDropEffect, position As Func(Of IInputElement, Point))
            _source = source
            _target = target
            Me.Effect = effect
            _position = position
        End Sub

        Public ReadOnly Property DragSource As UIElement
            Get
                Return _source
            End Get
        End Property

        Public ReadOnly Property DropTarget As UIElement
            Get
                Return _target
            End Get
        End Property

        Friend Property Effect As DragDropEffect
        Friend Property Cancel As Boolean

        ''' <summary>The pointer position relative to the given element.</summary>
        Public Function GetPosition(relativeTo As UIElement) As Point
            If _position Is Nothing Then Return New Point()
            Return _position(relativeTo)
        End Function
    End Class

    Public Class C1DragDropManager

        Private Class SourceInfo
            Public Effect As DragDropEffect
            Public Modifiers As ModifierKeys
            Public Start As Point?
        End Class

        Private Const DataFormat As String = "C1.WPF.C1DragDropManager.Source"
        ' Keyed by Object so that creating a manager (the program holds two in shared fields)
        ' loads no WPF type before an element is registered.
        Private ReadOnly _sources As New Dictionary(Of Object, Object)
        Private ReadOnly _targets As New List(Of Object)
        Private _marker As Border

        Public Event DragStart As EventHandler(Of DragDropEventArgs)
        Public Event DragDrop As EventHandler(Of DragDropEventArgs)

        ''' <summary>The element that marks the drop position.</summary>
        Public ReadOnly Property TargetMarker As Border
            Get
                ' Made on first use, so a manager held in a shared field creates no element early.
                If _marker Is Nothing Then _marker = New Border() With {.Height = 2, .Background = Brushes.Black}
                Return _marker
            End Get
        End Property

        ''' <summary>Registers (or, with DragDropEffect.None, unregisters) an element as a drag source.</summary>
        Public Sub RegisterDragSource(source As UIElement, effect As DragDropEffect, modifiers As ModifierKeys, showMarker As Boolean)
            If source Is Nothing Then Return
            If effect = DragDropEffect.None Then
                If _sources.Remove(source) Then
                    RemoveHandler source.PreviewMouseLeftButtonDown, AddressOf OnSourceDown
                    RemoveHandler source.PreviewMouseMove, AddressOf OnSourceMove
                End If
                Return
            End If
            If Not _sources.ContainsKey(source) Then
                AddHandler source.PreviewMouseLeftButtonDown, AddressOf OnSourceDown
                AddHandler source.PreviewMouseMove, AddressOf OnSourceMove
            End If
            _sources(source) = New SourceInfo() With {.Effect = effect, .Modifiers = modifiers}
        End Sub

        ''' <summary>Registers (True) or unregisters (False) an element as a drop target.</summary>
        Public Sub RegisterDropTarget(target As UIElement, register As Boolean)
            If target Is Nothing Then Return
            If register Then
                If Not _targets.Contains(target) Then
                    _targets.Add(target)
                    target.AllowDrop = True
                    AddHandler target.Drop, AddressOf OnTargetDrop
                    AddHandler target.DragOver, AddressOf OnTargetDragOver
                End If
            ElseIf _targets.Remove(target) Then
                RemoveHandler target.Drop, AddressOf OnTargetDrop
                RemoveHandler target.DragOver, AddressOf OnTargetDragOver
            End If
        End Sub

        Public Sub ClearTargets()
            For Each t As UIElement In _targets.ToList()
                RegisterDropTarget(t, False)
            Next
        End Sub

        Private Sub OnSourceDown(sender As Object, e As MouseButtonEventArgs)
            Dim info As SourceInfo = Nothing
            If _sources.TryGetValue(DirectCast(sender, UIElement), info) Then info.Start = e.GetPosition(Nothing)
        End Sub

        Private Sub OnSourceMove(sender As Object, e As MouseEventArgs)
            Dim src = DirectCast(sender, UIElement)
            Dim info As SourceInfo = Nothing
            If Not _sources.TryGetValue(src, info) OrElse Not info.Start.HasValue Then Return
            If e.LeftButton <> MouseButtonState.Pressed Then
                info.Start = Nothing
                Return
            End If
            If (Keyboard.Modifiers And info.Modifiers) <> info.Modifiers Then Return
            Dim p = e.GetPosition(Nothing)
            If Math.Abs(p.X - info.Start.Value.X) < SystemParameters.MinimumHorizontalDragDistance AndAlso
               Math.Abs(p.Y - info.Start.Value.Y) < SystemParameters.MinimumVerticalDragDistance Then Return
            info.Start = Nothing
            Dim args As New DragDropEventArgs(src, Nothing, info.Effect, Function(el) Mouse.GetPosition(el))
            RaiseEvent DragStart(Me, args)
            If args.Cancel Then Return
            Dim data As New DataObject(DataFormat, src)
            System.Windows.DragDrop.DoDragDrop(src, data, ToWpf(info.Effect))
        End Sub

        Private Sub OnTargetDragOver(sender As Object, e As DragEventArgs)
            If Not e.Data.GetDataPresent(DataFormat) Then
                e.Effects = DragDropEffects.None
                e.Handled = True
            End If
        End Sub

        Private Sub OnTargetDrop(sender As Object, e As DragEventArgs)
            If Not e.Data.GetDataPresent(DataFormat) Then Return
            Dim src = TryCast(e.Data.GetData(DataFormat), UIElement)
            Dim info As SourceInfo = Nothing
            Dim effect = If(src IsNot Nothing AndAlso _sources.TryGetValue(src, info), info.Effect, DragDropEffect.Move)
            Dim args As New DragDropEventArgs(src, DirectCast(sender, UIElement), effect, Function(el) e.GetPosition(el))
            RaiseEvent DragDrop(Me, args)
            e.Handled = True
        End Sub

        Private Shared Function ToWpf(effect As DragDropEffect) As DragDropEffects
            Dim r = DragDropEffects.None
            If (effect And DragDropEffect.Move) <> 0 Then r = r Or DragDropEffects.Move
            If (effect And DragDropEffect.Copy) <> 0 Then r = r Or DragDropEffects.Copy
            If (effect And DragDropEffect.Link) <> 0 Then r = r Or DragDropEffects.Link
            Return r
        End Function
    End Class

End Namespace
