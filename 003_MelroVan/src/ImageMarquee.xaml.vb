' Shows a rotating carousel of image marquees, each with its own radio button in a navigation bar.
' Once the control has loaded, a background thread fetches the items and passes back to the UI
' thread to create each MarqueeContorl and its RadioButton, stored at matching indices in MCList
' and MCBarList. Checking a radio button, whether by hover, the previous/next handles or the
' five-second timer, leads to FreshPosition, which updates CurrentIndex and gives every item a
' current, prev, next or back position around the selection. MarqueeClass parses "style|arg|image"
' strings and, for the OpenLink style, opens http or https links.
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Public Class ImageMarquee
    Private WithEvents Timer As New System.Timers.Timer(5000) '定义一个计时器，用于自动播放
    Private MCList As New List(Of MarqueeContorl) '定义一个跑马灯控件列表，用于保留所有的创建出来的控件
    Private MCBarList As New List(Of RadioButton) '定义一个跑马灯控件列表，用于保留所有的创建出来的导航控件
    Private CurrentIndexPropertyValue As Integer
    ''' <summary>
    ''' The setter acts only when the value changes. It checks the bar button at the same index, and
    ''' an index with no button (such as -1) is ignored by the empty Catch.
    ''' </summary>
    Public Property CurrentIndex As Integer
        Get
            Return CurrentIndexPropertyValue
        End Get
        Set(value As Integer)
            If CurrentIndexPropertyValue <> value Then
                CurrentIndexPropertyValue = value
                Try
                    MCBarList(value).IsChecked = True
                Catch ex As Exception
                End Try
            End If
        End Set
    End Property
    Private Sub ImageMarquee_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The GetMarquee call runs off the UI thread, and only the control creation is sent back
        ' through the Dispatcher.
        Dim T As New System.Threading.Thread(Sub() Call LoadSub()) ' 开始一个线程，加载跑马灯控件资源
        T.IsBackground = True
        T.Start()
    End Sub
    Private Sub LoadSub()
        Dim Marquees As MarqueeClass() = MarqueeAPI.GetMarquee()
        ' WPF elements must be created and added on the dispatcher thread, so the whole build loop
        ' runs inside Invoke.
        Dispatcher.Invoke(Sub()
                              For Each Marquee In Marquees
                                  Dim MC As New MarqueeContorl
                                  MC.Can = Canvas
                                  MC.MarqueeClass = Marquee           '设置跑马灯内容
                                  MC.Width = 540           '设置跑马灯控件属性
                                  MC.Height = 200
                                  Canvas.Children.Add(MC)
                                  ' Centres the 540-wide marquee using the canvas width at this
                                  ' moment. For example, an 800-wide canvas gives Left = 130.
                                  MC.SetValue(Canvas.LeftProperty, (Canvas.ActualWidth - 540) / 2)
                                  MC.SetValue(Canvas.TopProperty, 0.0)
                                  MCList.Add(MC)
                                  Dim RB As New RadioButton()             '创建一个对应的导航控件  
                                  RB.Style = FindResource("MarqueeBar")
                                  RB.AddHandler(MouseEnterEvent, New MouseEventHandler(AddressOf RadioButton_MouseEnter))
                                  RB.AddHandler(RadioButton.CheckedEvent, New RoutedEventHandler(AddressOf RadioButton_Checked))
                                  ' The Tag links each button to its marquee, and
                                  ' FreshPosition(RadioButton) reads it back.
                                  RB.Tag = MC
                                  Barpanel.Children.Add(RB) '添加按钮
                                  MCBarList.Add(RB)
                              Next
                              '注意顺序，先添加按钮，再选择
                              If MCBarList.Count Then
                                  ' The first selection is the middle item: 5 items give index 2,
                                  ' and 4 items also give index 2. Checking raises
                                  ' RadioButton_Checked, which needs the button and marquee lists
                                  ' already filled.
                                  MCBarList(MCBarList.Count \ 2).IsChecked = True
                                  Timer.Start()
                              End If
                          End Sub)
    End Sub
    ''' <summary>
    ''' Restarting the timer means any selection, manual or automatic, waits a full five seconds
    ''' before the next automatic step.
    ''' </summary>
    Private Sub RadioButton_Checked(sender As Object, e As RoutedEventArgs)
        '导航跑马灯更新位置
        Timer.Stop() ' 刷新定时器
        Timer.Start()
        FreshPosition(CType(sender, RadioButton)) '刷新位置
    End Sub
    Private Sub RadioButton_MouseEnter(sender As Object, e As MouseEventArgs)
        '导航跑马灯更新焦点
        CType(sender, RadioButton).IsChecked = True
    End Sub

    ''' <summary>
    ''' Positions are assigned with wrap-around. For example, with 5 items and Index 0, PreIndex is
    ''' 4 and NextIndex is 1, items 2 to 4 are first set to back, and then item 4 is set to prev.
    ''' With two items, the other item becomes next when Index is 0 and prev otherwise. A single
    ''' item is only made current.
    ''' </summary>
    Private Sub FreshPosition(Index As Integer) ' 刷新跑马灯位置
        Dim Current = MCList(Index)
        Select Case MCList.Count
            Case 1
                Current.Postion = MarqueeContorl.MyPositon.current
            Case 2
                Current.Postion = MarqueeContorl.MyPositon.current
                If Index = 0 Then
                    MCList.Last.Postion = MarqueeContorl.MyPositon.Next
                Else
                    MCList.First.Postion = MarqueeContorl.MyPositon.prev
                End If
            Case Else
                Dim PreIndex, NextIndex As Integer

                If Index = 0 Then
                    PreIndex = MCList.Count - 1
                    NextIndex = Index + 1
                ElseIf Index = MCList.Count - 1 Then
                    PreIndex = Index - 1
                    NextIndex = 0
                Else
                    PreIndex = Index - 1
                    NextIndex = Index + 1
                End If
                ' These loops mark every item outside Index±1 as back. They must run before the
                ' three assignments below, because at either end a wrapped neighbour is first set
                ' to back and then overwritten.
                For i = 0 To Index - 2
                    MCList(i).Postion = MarqueeContorl.MyPositon.back
                Next
                For i = Index + 2 To MCList.Count - 1
                    MCList(i).Postion = MarqueeContorl.MyPositon.back
                Next
                MCList(Index).Postion = MarqueeContorl.MyPositon.current
                MCList(PreIndex).Postion = MarqueeContorl.MyPositon.prev
                MCList(NextIndex).Postion = MarqueeContorl.MyPositon.Next
        End Select
    End Sub
    ''' <summary>
    ''' CurrentIndex is updated before positions are refreshed, so the previous/next handlers and
    ''' the timer step from the new selection.
    ''' </summary>
    Private Sub FreshPosition(MC As MarqueeContorl)
        Dim Index = MCList.IndexOf(MC)
        CurrentIndex = Index
        FreshPosition(Index)
    End Sub
    Private Sub FreshPosition(RB As RadioButton)
        Dim MC As MarqueeContorl = RB.Tag
        FreshPosition(MC)
    End Sub

    ''' <summary>
    ''' The previous/next handles are visible only while the pointer is over the control.
    ''' </summary>
    Private Sub ImageMarquee_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        HandleGrid.Visibility = Visibility.Visible
    End Sub

    Private Sub ImageMarquee_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        HandleGrid.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' The handle under the pointer is fully opaque, and the leave handlers restore 0.5.
    ''' </summary>
    Private Sub P_MouseEnter(sender As Object, e As MouseEventArgs)
        P.Opacity = 1
    End Sub

    Private Sub N_MouseEnter(sender As Object, e As MouseEventArgs)
        N.Opacity = 1
    End Sub

    Private Sub N_MouseLeave(sender As Object, e As MouseEventArgs)
        N.Opacity = 0.5
    End Sub

    Private Sub P_MouseLeave(sender As Object, e As MouseEventArgs)
        P.Opacity = 0.5
    End Sub

    ''' <summary>
    ''' Steps back with wrap-around: from index 0 it checks the last button. The Checked event then
    ''' repositions the marquees.
    ''' </summary>
    Private Sub P_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If MCList.Count Then
            If CurrentIndex = 0 Then
                MCBarList(MCList.Count - 1).IsChecked = True
            Else
                MCBarList(CurrentIndex - 1).IsChecked = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Steps forward with wrap-around: from the last index it returns to button 0.
    ''' </summary>
    Private Sub N_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If MCList.Count Then
            If CurrentIndex = MCList.Count - 1 Then
                MCBarList(0).IsChecked = True
            Else
                MCBarList(CurrentIndex + 1).IsChecked = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Elapsed is raised on a thread-pool thread, so reading CurrentIndex and checking a button is
    ''' marshalled to the UI thread. It advances the same way as the next handle.
    ''' </summary>
    Private Sub Timer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles Timer.Elapsed
        If MCList.Count Then
            Dispatcher.Invoke(Sub()
                                  If CurrentIndex = MCList.Count - 1 Then
                                      MCBarList(0).IsChecked = True
                                  Else
                                      MCBarList(CurrentIndex + 1).IsChecked = True
                                  End If
                              End Sub)
        End If
    End Sub

End Class
Public Class MarqueeClass

    Public Property Style As MarqueeStyle = MarqueeStyle.JumptoPage
    Public Property Arg As String
    Public Property ImagePath As String
    ''' <summary>
    ''' Accepts only strings with exactly three pipe-separated fields. The first field goes through
    ''' CInt into Style, so a non-numeric value throws, is caught, and the method returns Nothing.
    ''' </summary>
    Public Shared Function Parse(str As String) As MarqueeClass
        Dim S = str.Split("|")
        If S.Length = 3 Then
            Try
                Dim Marquee = New MarqueeClass
                Marquee.Style = CInt(S(0))
                Marquee.Arg = S(1)
                Marquee.ImagePath = S(2)
                Return Marquee
            Catch ex As Exception
            End Try
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Acts only for OpenLink, and only when Arg is an absolute http or https URI. If starting the
    ''' link through the shell throws, the link is passed to iexplore.exe instead.
    ''' </summary>
    Public Sub Excute()
        Select Case Style
            Case MarqueeStyle.OpenLink
                Dim Link As Uri = Nothing
                If Not Uri.TryCreate(Arg, UriKind.Absolute, Link) OrElse
                   (Link.Scheme <> Uri.UriSchemeHttp AndAlso Link.Scheme <> Uri.UriSchemeHttps) Then
                    Exit Sub
                End If
                Try
                    Process.Start(Link.AbsoluteUri)
                Catch ex As Exception
                    Process.Start("iexplore.exe", Link.AbsoluteUri)
                End Try
        End Select

    End Sub

End Class
