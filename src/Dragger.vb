' Lets the user drag a UIElement across a Canvas with the left mouse button by shifting its
' Canvas.Left and Canvas.Top. Down records the press point and captures the mouse. Each Move adds
' the pointer's change since the last point and raises the Draging events. Up releases capture and
' reports the total change since the press and the final position. All points are read relative to
' the canvas, so the element moving under the pointer does not distort the deltas.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class Dragger
    Dim element As UIElement
    Dim parentVis As Canvas
    Dim op As Point
    Dim op0 As Point
    Dim isMouseCaptured As Boolean
    Dim mCanDraged As Boolean = True

    Dim maxH As Double

    Public Delegate Sub DragingEventHandler(ByVal sender As Object, ByVal NowX As Double, ByVal NowY As Double)
    Public Event Draging As DragingEventHandler
    Public Delegate Sub DragedEventHandler(ByVal sender As Object, ByVal NowX As Double, ByVal NowY As Double)
    Public Event Draged As DragedEventHandler

    Public Delegate Sub DragingOffsetEventHandler(ByVal sender As Object, ByVal MovX As Double, ByVal MovY As Double)
    Public Event DragingOffset As DragingOffsetEventHandler
    Public Delegate Sub DragedOffsetEventHandler(ByVal sender As Object, ByVal MovX As Double, ByVal MovY As Double)
    Public Event DragedOffset As DragedOffsetEventHandler

    Public Sub New(ByVal e As UIElement, ByVal ParentVisual As Canvas)
        element = e
        parentVis = ParentVisual
        maxH = ParentVisual.ActualHeight


        RemoveHandler element.PreviewMouseLeftButtonDown, AddressOf Down
        RemoveHandler element.PreviewMouseMove, AddressOf Move
        RemoveHandler element.PreviewMouseLeftButtonUp, AddressOf Up

        AddHandler element.PreviewMouseLeftButtonDown, AddressOf Down
        AddHandler element.PreviewMouseMove, AddressOf Move
        AddHandler element.PreviewMouseLeftButtonUp, AddressOf Up
        AddHandler parentVis.MouseLeave, AddressOf RootVisualMouseLeave
    End Sub
    Public Property CanDraged() As Boolean
        Get
            Return mCanDraged
        End Get
        Set(ByVal value As Boolean)
            mCanDraged = value
        End Set
    End Property


    Private Sub RootVisualMouseLeave(ByVal sender As Object, ByVal e As MouseEventArgs)
    End Sub

    Private Sub Down(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If mCanDraged Then
            ' op holds the last handled point, for the per-move deltas, and op0 keeps the press
            ' point for the total reported on release. Capture keeps Move events coming when the
            ' pointer leaves the element.
            op = e.GetPosition(parentVis)
            op0 = op
            element.CaptureMouse()
            isMouseCaptured = True
        End If
    End Sub

    Private Sub Move(ByVal sender As Object, ByVal e As MouseEventArgs)

        If Not isMouseCaptured Then
            Return
        End If
        If Not mCanDraged Then
            Return
        End If

        Dim np As Point = e.GetPosition(parentVis)

        If np <> op Then

            Dim newLeft As Double
            Dim newTop As Double
            ' Canvas.Left and Canvas.Top default to NaN, so both must be set on the element before
            ' dragging or the sums stay NaN. For example, pressing at (100,50) and moving to
            ' (110,45) adds 10 to Left, subtracts 5 from Top, and reports an offset of (10,-5).
            newTop = CDbl(element.GetValue(Canvas.TopProperty))
            newLeft = CDbl(element.GetValue(Canvas.LeftProperty))
            newTop += np.Y - op.Y
            newLeft += np.X - op.X

            element.SetValue(Canvas.TopProperty, newTop)
            element.SetValue(Canvas.LeftProperty, newLeft)


            RaiseEvent Draging(element, Canvas.GetLeft(element), Canvas.GetTop(element))


            RaiseEvent DragingOffset(element, np.X - op.X, np.Y - op.Y)
            op = np

        End If
    End Sub
    Private Sub Up(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim np As Point = e.GetPosition(parentVis)


        element.ReleaseMouseCapture()
        ' With no drag started there is no press point, so no movement is reported.
        If Not isMouseCaptured Then op0 = np

        isMouseCaptured = False
        ' Up runs even when CanDraged is False. Continuing the example, releasing at (120,40)
        ' reports (20,-10), measured from op0.
        RaiseEvent DragedOffset(element, np.X - op0.X, np.Y - op0.Y)


        RaiseEvent Draged(element, Canvas.GetLeft(element), Canvas.GetTop(element))

    End Sub
    Private Sub AdjustBackCanHeight()
        Dim childBottom As Double = 0
        For m = 0 To Me.parentVis.Children.Count - 1
            Dim child As Object = parentVis.Children.Item(m)

            ' Children are read late-bound as Object, so each must expose ActualHeight and a
            ' Canvas.Top value. With a canvas height of 300, maxH at 300 and a child at top 280
            ' with height 50, the bottom is 330, more than 10 over, so maxH becomes 330 and Height
            ' becomes 640.
            childBottom = child.ActualHeight + child.getvalue(Canvas.TopProperty)

            If childBottom < maxH Then
                '如果画布大小已经比子元素大，就不会保存
            Else
                If childBottom - parentVis.ActualHeight > 10 Then
                    maxH = childBottom
                    parentVis.Height = parentVis.ActualHeight + childBottom + 10
                End If
            End If
        Next

    End Sub

End Class
