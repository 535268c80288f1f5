' Stand-in for the ComponentOne WPF core library: the drag-and-drop manager, over WPF's own
' DragDrop: registered sources start a drag on mouse move, registered targets raise DragDrop.
Imports System.Windows.Input

Namespace C1.WPF

    ''' <summary>
    ''' Turns WPF mouse and drag events into the DragStart and DragDrop events of C1DragDropManager.
    ''' A registered source records where the left button was pressed. Once the pointer has moved at
    ''' least the system's minimum drag distance with the button still down, the manager raises
    ''' DragStart and runs WPF's DoDragDrop with the source element under a private data format.
    ''' Registered targets refuse any drag that lacks that format. On a drop they raise DragDrop,
    ''' carrying the source, the target and a position function built from the drop event.
    ''' </summary>
    Public Enum DragDropEffect
        None
        Move
    End Enum

    Public Class DragDropEventArgs
        Inherits EventArgs

        Private ReadOnly _source As UIElement
        Private ReadOnly _target As UIElement
        Private ReadOnly _position As Func(Of IInputElement, Point)

        Friend Sub New(source As UIElement, target As UIElement, position As Func(Of IInputElement, Point))
            _source = source
            _target = target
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

        ''' <summary>The pointer position relative to the given element.</summary>
        Public Function GetPosition(relativeTo As UIElement) As Point
            Return _position(relativeTo)
        End Function
    End Class

    Public Class C1DragDropManager

        Private Class SourceInfo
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
                If _marker Is Nothing Then _marker = New Border()
                Return _marker
            End Get
        End Property

        ''' <summary>Registers (or, with DragDropEffect.None, unregisters) an element as a drag source.</summary>
        Public Sub RegisterDragSource(source As UIElement, effect As DragDropEffect, modifiers As ModifierKeys, showMarker As Boolean)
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
            _sources(source) = New SourceInfo()
        End Sub

        ''' <summary>Registers (True) or unregisters (False) an element as a drop target.</summary>
        Public Sub RegisterDropTarget(target As UIElement, register As Boolean)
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
            Dim p = e.GetPosition(Nothing)
            If Math.Abs(p.X - info.Start.Value.X) < SystemParameters.MinimumHorizontalDragDistance AndAlso
               Math.Abs(p.Y - info.Start.Value.Y) < SystemParameters.MinimumVerticalDragDistance Then Return
            info.Start = Nothing
            RaiseEvent DragStart(Me, New DragDropEventArgs(src, Nothing, Function(el) Mouse.GetPosition(el)))
            Dim data As New DataObject(DataFormat, src)
            System.Windows.DragDrop.DoDragDrop(src, data, DragDropEffects.Move)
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
            RaiseEvent DragDrop(Me, New DragDropEventArgs(src, DirectCast(sender, UIElement), Function(el) e.GetPosition(el)))
            e.Handled = True
        End Sub
    End Class

End Namespace
