Imports System.Windows.Media.Animation
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Drawing
Imports System.IO
Imports System.Drawing.Printing
Imports Microsoft.Win32
Imports System.Windows.Media

''' <summary>
''' Every helper takes the element as Object, so members like Fill or RenderTransform are looked up
''' only at run time. An element without the member fails when the call runs, not when it compiles.
''' </summary>
Public Module ModuAnimal
    Public Sub AnimalColor(ByVal ele As Object, _
                          ByVal DurTimes As Double, _
                          ByVal fill0back1fore2 As Short, _
                          ByVal fColor As Windows.Media.Color, _
                          ByVal tColor As Windows.Media.Color, _
                          ByVal bolAutoReverse As Boolean, ByVal bolRept As Boolean)
        ' ****************************** 
        ' Create a SolidColorBrush.  
        ' ****************************** 
        Dim mySolidColorBrush As New SolidColorBrush
        mySolidColorBrush.Color = fColor

        ' ****************************** 
        ' Create a ColorAnimation from  
        ' fColor to tColor. 
        ' ****************************** 
        Dim myColorAnimation As New ColorAnimation
        myColorAnimation.From = fColor
        myColorAnimation.To = tColor

        ' DurTimes is in seconds. For example, 0.5 gives a 500 ms fade, and AutoReverse makes one
        ' full cycle 1 s.
        myColorAnimation.Duration = New Duration(TimeSpan.FromSeconds(DurTimes))
        myColorAnimation.AutoReverse = bolAutoReverse
        If bolRept Then
            ' Without bolRept the animation runs once and keeps its final value.
            myColorAnimation.RepeatBehavior = RepeatBehavior.Forever
        End If

        ' ****************************** 
        ' Configure the animation to target  
        ' the brush's Color property. 
        ' ****************************** 
        Dim myStoryboard As New Storyboard
        myStoryboard.Children.Add(myColorAnimation)
        ' The storyboard targets the brush object itself, so no NameScope is needed. The brush
        ' starts animating before it is attached below, so the element receives it already in
        ' motion.
        Storyboard.SetTarget(myColorAnimation, mySolidColorBrush)
        Storyboard.SetTargetProperty(myColorAnimation, _
          New PropertyPath(SolidColorBrush.ColorProperty))

        ' ****************************** 
        ' Start the animation. 
        ' ****************************** 
        myStoryboard.Begin()

        '------------------
        Select Case fill0back1fore2
            Case 0
                ele.fill = mySolidColorBrush
            Case 1
                ' The selector picks the brush slot: 0 is Fill, 1 is Background, 2 is Foreground.
                ' Any other value leaves the element unchanged, although the brush is still
                ' animating.
                ele.background = mySolidColorBrush
            Case 2
                ele.foreground = mySolidColorBrush
        End Select
    End Sub

    Public Sub AnimalObjDB(ByVal ele As Object, _
                           ByVal PropPath As String, _
                           ByVal FrmV As Double, ByVal ToV As Double, _
                           ByVal DurTimes As Double, _
                           ByVal AutReverse As Boolean, ByVal RptBehaviorFever As Boolean)

        Dim doubleAnim As New DoubleAnimation()
        doubleAnim.From = FrmV
        doubleAnim.[To] = ToV
        doubleAnim.Duration = New Duration(TimeSpan.FromSeconds(DurTimes))
        doubleAnim.AutoReverse = AutReverse
        If RptBehaviorFever Then
            doubleAnim.RepeatBehavior = RepeatBehavior.Forever
        End If

        Dim myStoryboard As New Storyboard()
        myStoryboard.Children.Add(doubleAnim)
        Storyboard.SetTarget(doubleAnim, ele)
        ' PropPath is parsed as a WPF property path such as "(Canvas.Left)". A path that does not
        ' resolve on ele throws when Begin runs.
        Storyboard.SetTargetProperty(doubleAnim, New PropertyPath(PropPath))
        myStoryboard.Begin()
    End Sub
    ''' <summary>
    ''' This overload takes the DependencyProperty itself, so no path text has to be parsed.
    ''' </summary>
    Public Sub AnimalObjDB(ByVal ele As Object, _
                         ByVal PropPath As DependencyProperty, _
                         ByVal FrmV As Double, ByVal ToV As Double, _
                         ByVal DurTimes As Double, _
                         ByVal AutReverse As Boolean, ByVal RptBehaviorFever As Boolean)

        Dim doubleAnim As New DoubleAnimation()
        doubleAnim.From = FrmV
        doubleAnim.[To] = ToV
        doubleAnim.Duration = New Duration(TimeSpan.FromSeconds(DurTimes))
        doubleAnim.AutoReverse = AutReverse
        If RptBehaviorFever Then
            doubleAnim.RepeatBehavior = RepeatBehavior.Forever
        End If

        Dim myStoryboard As New Storyboard()
        myStoryboard.Children.Add(doubleAnim)
        Storyboard.SetTarget(doubleAnim, ele)
        Storyboard.SetTargetProperty(doubleAnim, New PropertyPath(PropPath))
        myStoryboard.Begin()
    End Sub

    Public Sub AnimalObjRotate(ByVal ele As Object, ByVal fromAngle As Double, ByVal toAngle As Double, _
                               ByVal DurTimes As Double, ByVal rtOrigin As Windows.Point, _
                               ByVal bolAutoReverse As Boolean, ByVal bolRept As Boolean)
        Dim myRotateTransform As New RotateTransform()
        ' This replaces any existing RenderTransform, so a scale or path transform set earlier by
        ' these helpers is dropped.
        ele.RenderTransform = myRotateTransform
        ' The origin is relative to the element's size: (0.5, 0.5) turns about the centre, (0, 0)
        ' about the top-left corner.
        ele.RenderTransformOrigin = rtOrigin

        Dim rtAngle As New DoubleAnimation(fromAngle, toAngle, New Duration(TimeSpan.FromSeconds(DurTimes)))
        rtAngle.AutoReverse = bolAutoReverse
        If bolRept Then
            rtAngle.RepeatBehavior = RepeatBehavior.Forever
        End If
        myRotateTransform.BeginAnimation(RotateTransform.AngleProperty, rtAngle)
    End Sub

    ''' <summary>
    ''' FromWH and ToWH reuse Point as a size: X is width, Y is height. The four storyboards share
    ''' duration and flags, so they run in step. Left and Top only take effect when ele sits in a
    ''' Canvas.
    ''' </summary>
    Public Sub AnimalObj_Moving_Resize(ByVal ele As Object, _
                                ByVal FromPnt As windows.Point, ByVal ToPnt As windows.Point, _
                                ByVal FromWH As windows.Point, ByVal ToWH As windows.Point, _
                                ByVal DurTimes As Double, _
                                ByVal bolAutoReverse As Boolean, ByVal bolRept As Boolean)
        '------------ left/top -------------
        AnimalObjDB(ele, "(Canvas.Left)", FromPnt.X, ToPnt.X, DurTimes, bolAutoReverse, bolRept)
        AnimalObjDB(ele, "(Canvas.Top)", FromPnt.Y, ToPnt.Y, DurTimes, bolAutoReverse, bolRept)
        '------------ width/height -------------
        AnimalObjDB(ele, "(UserControl.Width)", FromWH.X, ToWH.X, DurTimes, bolAutoReverse, bolRept)
        AnimalObjDB(ele, "(UserControl.Height)", FromWH.Y, ToWH.Y, DurTimes, bolAutoReverse, bolRept)
    End Sub
    Public Sub AnimalObj_Moving_Scaleing(ByVal ele As FrameworkElement, _
                               ByVal FromPnt As windows.Point, ByVal ToPnt As windows.Point, _
                               ByVal FromScxV As Double, ByVal ToScxV As Double, _
                               ByVal DurTimes As Double, ByVal rtOrigin As Windows.Point, _
                               ByVal bolAutoReverse As Boolean, ByVal bolRept As Boolean)
        '------------ left/top -------------
        AnimalObjDB(ele, "(Canvas.Left)", FromPnt.X, ToPnt.X, DurTimes, bolAutoReverse, bolRept)
        AnimalObjDB(ele, "(Canvas.Top)", FromPnt.Y, ToPnt.Y, DurTimes, bolAutoReverse, bolRept)
        '------------ scale effect -------------
        Dim MyScaleTransform As New ScaleTransform()
        ' This overwrites any earlier transform, just as the rotate helper does.
        ele.RenderTransform = MyScaleTransform
        ele.RenderTransformOrigin = rtOrigin

        Dim myDoubleAnimation1 As New DoubleAnimation(FromScxV, _
                ToScxV, _
                New Duration(TimeSpan.FromSeconds(DurTimes)))
        ' The same from and to values go to ScaleX and ScaleY, so scaling stays uniform. For
        ' example, 1 to 2 doubles both dimensions about rtOrigin.
        Dim myDoubleAnimation2 As New DoubleAnimation(FromScxV, _
                ToScxV, _
                New Duration(TimeSpan.FromSeconds(DurTimes)))

        myDoubleAnimation1.AutoReverse = bolAutoReverse
        myDoubleAnimation2.AutoReverse = bolAutoReverse
        If bolRept Then
            myDoubleAnimation1.RepeatBehavior = RepeatBehavior.Forever
            myDoubleAnimation2.RepeatBehavior = RepeatBehavior.Forever
        End If
        MyScaleTransform.BeginAnimation(ScaleTransform.ScaleXProperty, myDoubleAnimation1)
        MyScaleTransform.BeginAnimation(ScaleTransform.ScaleYProperty, myDoubleAnimation2)
    End Sub

    ''' <summary>
    ''' ele must be inside can0, because the transform's name is resolved in can0's name scope.
    ''' </summary>
    Public Sub AnimalObjPath(ByVal ele As FrameworkElement, _
                                         ByVal can0 As Canvas, _
                                         ByVal thePath As System.Windows.Shapes.Path, _
                                         ByVal bolRotate As Boolean, _
                                         ByVal DurTimes As Double, ByVal rtOrigin As Windows.Point, _
                                         ByVal bolAutoReverse As Boolean, ByVal bolRept As Boolean)
        ' The matrix moves the element's top-left corner along the path, so shifting by half the
        ' size centres the element on the path. An 80x40 element gets Left -40 and Top -20. Before
        ' layout ActualWidth is 0, so no shift happens.
        Canvas.SetLeft(ele, -ele.ActualWidth / 2)
        Canvas.SetTop(ele, -ele.ActualHeight / 2)
        ele.RenderTransformOrigin = rtOrigin

        ' Create a MatrixTransform. This transform 
        ' will be used to over-write the element's
        ' RenderTransform
        Dim myMatrixTransform As New MatrixTransform()
        ele.RenderTransform = myMatrixTransform

        ' Create a NameScope for the canvas so  
        ' that Storyboard.Target can resolve 
        ' the matrix transform.
        NameScope.SetNameScope(can0, New NameScope())
        ' A fresh scope replaces any earlier one on can0. A repeated call can therefore register
        ' "matrix1" again without a duplicate-name error, but names registered there before are
        ' lost.
        can0.RegisterName("matrix1", myMatrixTransform)

        ' Create a MatrixAnimationUsingPath to  
        ' animate the RenderTransform of the element.
        Dim matrixAnimation As New MatrixAnimationUsingPath()

        ' Note the the MatrixAnimationUsingPath.PathGeometry 
        ' property is a Freezable not DependencyObject
        ' so it can't be animated, but it is possible to have a 
        ' Storyboard target a Geometry contained by a Freezable
        ' by having Storyboard.Target point to the  
        ' object the Geometry is set on. 

        ' Set the Path to be followed by 
        ' the MatrixAnimationUsingPath.
        matrixAnimation.PathGeometry = thePath.Data.GetFlattenedPathGeometry()

        ' Set the duration.
        matrixAnimation.Duration = New Duration(TimeSpan.FromSeconds(DurTimes))

        If bolRept Then
            matrixAnimation.RepeatBehavior = RepeatBehavior.Forever
        End If
        ' If the AutoReverse property is true the animated 
        ' object will animate along the path in one direction
        ' and then animate back along the path to its starting
        ' point.
        matrixAnimation.AutoReverse = bolAutoReverse

        ' Offsets accumulate only when the animation 
        ' does not reverse.
        matrixAnimation.IsOffsetCumulative = Not matrixAnimation.AutoReverse

        ' If the DoesRotateWithTangent property is true
        ' the animated object will rotate in the direction 
        ' of the path. Note that the object will rotate 
        ' with the path even if the path changes direction. 
        matrixAnimation.DoesRotateWithTangent = bolRotate

        ' Create a Storyboard to apply the animation.
        Dim pathAnimationStoryboard As New Storyboard()
        ' Begin below is given can0 so the target name resolves in the scope created above.
        pathAnimationStoryboard.Children.Add(matrixAnimation)

        ' Set the Storyboard to target the animation 
        ' to the myMatrixTransform object created in the NameScope
        Storyboard.SetTargetName(matrixAnimation, "matrix1")

        ' The name must be registered to the NameScope of the target if someone else creates the NameScope
        ' and passes the target to the storyboard itself. 
        ' If the storyboard creates the NameScope, then the name can be resolved on the page.

        ' Now we can apply the animation to the myMatrixTransform
        ' by applying the animation to the myMatrixTransform.Matrix
        ' property. Note that the animation is not applied 
        ' to the RenderTransform property, but rather 
        ' to one of the property's properties. 
        ' When the property itself is a Freezable, the 
        ' only way to animate the property is to 
        ' animate one of the Freezable's properties.
        Storyboard.SetTargetProperty(matrixAnimation, New PropertyPath(MatrixTransform.MatrixProperty))

        ' Begin the animation. 
        pathAnimationStoryboard.Begin(can0)
    End Sub
End Module
