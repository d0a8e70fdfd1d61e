Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging

''' <summary>
''' What a click on a banner does; MarqueeClass.Parse reads it as the first field, JumptoPage being 0.
''' </summary>
Public Enum MarqueeStyle
    JumptoPage
    OpenLink
End Enum

''' <summary>
''' One banner of ImageMarquee. It lies on the host's canvas Can, and Postion moves and sizes it there
''' with an animation: current in front and centred at full size, prev and Next smaller and behind it
''' at the left and right edges, back smaller still behind the centre and faded out.
''' </summary>
Public Class MarqueeContorl
    Public Enum MyPositon
        current
        prev
        [Next]
        back
    End Enum

    Public Property Can As Canvas

    Private MarqueeClassPropertyValue As MarqueeClass
    Public Property MarqueeClass As MarqueeClass
        Get
            Return MarqueeClassPropertyValue
        End Get
        Set(value As MarqueeClass)
            MarqueeClassPropertyValue = value
            ' ImagePath may be a local file or a web address; an image that cannot be read leaves
            ' the banner blank.
            Try
                Img.Source = New BitmapImage(New Uri(value.ImagePath))
            Catch ex As Exception
                Img.Source = Nothing
            End Try
        End Set
    End Property

    ''' <summary>
    ''' The full size, taken from the Width and Height the host gives before the first move.
    ''' </summary>
    Private FullSize As Size = Size.Empty
    Private PostionPropertyValue As MyPositon = MyPositon.current
    Public Property Postion As MyPositon
        Get
            Return PostionPropertyValue
        End Get
        Set(value As MyPositon)
            PostionPropertyValue = value
            If FullSize.IsEmpty Then FullSize = New Size(Width, Height)
            ' E.g. a canvas 700 wide and a 540x200 banner: current at left 80, top 0, 540x200;
            ' prev 432x160 at left 0, top 20; Next at left 268; back 324x120 at left 188, top 40.
            Dim Scale As Double = 1
            Dim Z As Integer = 2
            Dim Opa As Double = 1
            Select Case value
                Case MyPositon.prev, MyPositon.Next
                    Scale = 0.8
                    Z = 1
                    Opa = 0.7
                Case MyPositon.back
                    Scale = 0.6
                    Z = 0
                    Opa = 0
            End Select
            Dim W As Double = FullSize.Width * Scale
            Dim H As Double = FullSize.Height * Scale
            Dim CanWidth As Double = If(Can Is Nothing, FullSize.Width, Can.ActualWidth)
            Dim L As Double
            Select Case value
                Case MyPositon.prev
                    L = 0
                Case MyPositon.Next
                    L = CanWidth - W
                Case Else
                    L = (CanWidth - W) / 2
            End Select
            Panel.SetZIndex(Me, Z)
            ' A banner out of sight takes no clicks.
            IsHitTestVisible = value <> MyPositon.back
            Animate(Canvas.LeftProperty, L)
            Animate(Canvas.TopProperty, (FullSize.Height - H) / 2)
            Animate(WidthProperty, W)
            Animate(HeightProperty, H)
            Animate(OpacityProperty, Opa)
        End Set
    End Property

    Private Sub Animate(dp As DependencyProperty, ToValue As Double)
        Dim da As New DoubleAnimation
        da.Duration = New Duration(TimeSpan.FromMilliseconds(400))
        da.To = ToValue
        da.EasingFunction = New QuadraticEase
        BeginAnimation(dp, da)
    End Sub

    Private Sub MainBorder_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles MainBorder.MouseLeftButtonUp
        If MarqueeClass IsNot Nothing Then MarqueeClass.Excute()
    End Sub
End Class
