' Settings page that keeps a column of radio-button labels in step with bordered sections inside a
' scroll viewer. Checking a label animates the viewer to that label's section, and scrolling by
' hand checks the label of the section near the current offset. ScrollPause and SelectPause stop
' these two handlers from setting each other off. Loaded records each section's offset once, shows
' the cache path and version, and starts a background thread that measures the cache and posts its
' size back to the UI thread.
Imports System.Threading
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls

Public Class SettingControl
    Private BoardList As New List(Of Border)
    Private RBList As New List(Of RadioButton)
    Private OffsetList As New List(Of Double)
    Private ScrollPause As Boolean
    Private SelectPause As Boolean
    Private BackThread As Thread

    Private Sub TitleLabel_Checked(sender As Object, e As RoutedEventArgs)
        ' SelectPause is set while ScrollV_ScrollChanged checks a label itself, so that check does
        ' not start a scroll animation.
        If Not SelectPause Then
            ScrollPause = True
            Try
                Dim TheBoard As Border = sender.tag
                Dim RelPoint As New Point(0, Me.ScrollV.VerticalOffset)
                ' The section's position relative to the viewport, offset by the current
                ' VerticalOffset, gives its content offset; for example, 120 below the top at
                ' offset 300 gives 420.
                Dim offset As Double = TheBoard.TransformToVisual(Me.ScrollV).Transform(RelPoint).Y
                ScrollTo(Me.ScrollV.VerticalOffset, offset)
            Catch ex As Exception
                ' No animation will run to clear the flag, so it is reset here.
                ScrollPause = False
            End Try
        End If
    End Sub

    Private Sub ScrollTo(FromY As Double, ToY As Double)
        Try
            Dim DV As New Media.Animation.DoubleAnimation
            AddHandler DV.Completed, AddressOf DA_Completed
            DV.Duration = TimeSpan.FromMilliseconds(100)
            DV.From = FromY
            DV.[To] = ToY
            ScrollPause = True
            ' ScrollPause stays set for the 100 ms animation until DA_Completed clears it, so
            ' ScrollChanged does not re-select labels on the way.
            Me.ScrollV.BeginAnimation(ScrollViewProp.MyVerticalOffsetProperty, DV)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub DA_Completed()
        ScrollPause = False
    End Sub

    Private Sub ScrollV_ScrollChanged(sender As Object, e As ScrollChangedEventArgs) Handles ScrollV.ScrollChanged
        If Not ScrollPause Then
            SelectPause = True

            Dim TheRB As RadioButton = Nothing
            ' At the bottom of the content the last label is checked, because the last section's
            ' top may never reach the 50-pixel window.
            If Math.Abs(Me.ScrollV.VerticalOffset + Me.ScrollV.ViewportHeight - Me.ScrollV.ExtentHeight) < 0.1 Then
                TheRB = RBList.Last
            Else
                For Ind = 0 To Me.BoardList.Count - 1
                    Dim offset As Double = OffsetList(Ind)
                    ' The first section within 50 of the offset wins, so 340 matches a section at
                    ' 300; if none matches, the checked label stays as it was.
                    If Math.Abs(Me.ScrollV.VerticalOffset - offset) < 50 Then
                        TheRB = Me.RBList(Ind)
                        Exit For
                    End If
                Next
            End If
            If TheRB IsNot Nothing Then TheRB.IsChecked = True
            SelectPause = False
        End If
    End Sub

    Private Sub SettingControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' BoardList, RBList and OffsetList are filled in parallel, so index i refers to the same
        ' section in all three.
        For Each Ele As UIElement In Me.LabelPanel.Children
            If TypeOf Ele Is RadioButton Then
                Dim TheBoard As Border = DirectCast(Ele, RadioButton).Tag
                Dim RelPoint As New Point(0, Me.ScrollV.VerticalOffset)
                Dim BoardTop = TheBoard.TransformToVisual(Me.ScrollV).Transform(RelPoint)
                Me.BoardList.Add(TheBoard)
                Me.RBList.Add(Ele)
                Me.OffsetList.Add(BoardTop.Y)
            End If
        Next
        CachePath.Text = CommonConstant.CachePath
        Value_CurrentVersion.Text = My.Application.Info.Version.ToString
        ' The cache size is worked out off the UI thread, and as a background thread it does not
        ' keep the process alive on exit.
        BackThread = New Thread(AddressOf BackThreadSub)
        BackThread.IsBackground = True
        BackThread.Start()
    End Sub

    Private Sub BackThreadSub()
        Dim CacheSize As Long = FileOrDirSapce.GetDirectorySpace(CommonConstant.CachePath)
        ' CacheSie belongs to the UI thread, so the result is set through the Dispatcher.
        Me.Dispatcher.Invoke(Sub()
                                 Me.CacheSie.Content = FileOrDirSapce.BtoGB(CacheSize)
                             End Sub)
    End Sub

    Private Sub ClearCache_Click(sender As Object, e As RoutedEventArgs)
        ' This opens the cache folder in the shell; it does not delete anything itself.
        Process.Start(CommonConstant.CachePath)
    End Sub

    Private Sub DeleteCADPlugin_Click(sender As Object, e As RoutedEventArgs)
        ' The plugin is uninstalled only when the confirmation dialog returns True.
        If MyMsgBox.ShowDialog(CommonConstant.MainForm, "卸载AutoCAD插件", "你确定要卸载AutoCAD端插件？" & vbLf & "(卸载完成请重启AutoCAD。在你下次打开该程序时将再次自动安装AutoCAD端插件。)", MyMsgBox.MsgBoxStyle.Question, True, True) Then
            AutoCADClass.UnInstallCADPlugin()
        End If
    End Sub

    Private Sub Feedback_Click(sender As Object, e As RoutedEventArgs)
        Dim Form As New FeedBackForm With {.Owner = CommonConstant.MainForm}
        Form.ShowDialog()
    End Sub

    Private Sub Hyperlink_RequestNavigate(sender As Object, e As Navigation.RequestNavigateEventArgs)
        Dim Link = DirectCast(sender, Documents.Hyperlink)
        Try '防止用户拔掉网线后点击连接报错
            Process.Start(Link.NavigateUri.AbsoluteUri)
        Catch ex As Exception
            Try
                ' If the default handler fails, Internet Explorer is tried, and any error from it
                ' is ignored.
                Process.Start("iexplore.exe", Link.NavigateUri.AbsoluteUri)
            Catch ex2 As Exception

            End Try
        End Try
        ' Marking the event handled stops the hyperlink from trying to navigate on its own.
        e.Handled = True
    End Sub

    Private Sub CADPlan_Click(sender As Object, e As RoutedEventArgs)
        Dim CADPlanForm As New AutoCADPlanForm With {.Owner = CommonConstant.MainForm}
        CADPlanForm.ShowDialog()
    End Sub
End Class
