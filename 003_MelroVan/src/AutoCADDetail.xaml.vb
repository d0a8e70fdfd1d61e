' Shows one tile from a list passed to Load in a detail window and lets the user step through that
' list with the Prev and Next borders or the arrow keys. Assigning CurrentIndex raises
' CurrentIndexChanged, which the window handles itself to refill the labels, badges, image, tags
' and comments from CurrentTile. A missing local image is fetched asynchronously. Insert, download
' and favourite requests run off the UI thread and return through a dispatcher, while IsLoading
' shows a loading overlay. Load must run before any navigation, because the handlers read
' TileList.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging

Public Class AutoCADDetail
    Private TileList As AutoCADTileClass()
    Friend TagClass As AutoCADTagClass = Nothing
    Public Event CurrentIndexChanged(CurrentIndex As Integer)
    ''' <summary>
    ''' -1 means no tile is selected, and CurrentTile returns Nothing for it.
    ''' </summary>
    Private CurrentIndexPropertyValue As Integer = -1
    Private IsLoadingPropertyValue As Boolean

    Public Property CurrentIndex As Integer
        Get
            Return CurrentIndexPropertyValue
        End Get
        Set(value As Integer)
            ' The event fires only on a real change, so clamped key presses cause no redundant
            ' refresh. For example, pressing Left at index 0 assigns Math.Max(0, -1) = 0.
            If value <> CurrentIndexPropertyValue Then
                CurrentIndexPropertyValue = value
                RaiseEvent CurrentIndexChanged(value)
            End If
        End Set
    End Property

    Public Property IsLoading As Boolean
        Get
            Return IsLoadingPropertyValue
        End Get
        Set(value As Boolean)
            ' The overlay's visibility is touched only when the flag actually flips.
            If IsLoadingPropertyValue <> value Then
                IsLoadingPropertyValue = value
                If value Then
                    LoadingGrid.Visibility = Visibility.Visible
                Else
                    LoadingGrid.Visibility = Visibility.Hidden
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property CurrentTile As AutoCADTileClass
        Get
            If CurrentIndexPropertyValue = -1 Then
                Return Nothing
            Else
                ' An index outside TileList, or a TileList that was never loaded, is caught here
                ' and yields Nothing. Callers that test for Nothing then simply do nothing.
                Try
                    Return TileList(CurrentIndexPropertyValue)
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
        End Get
    End Property

    ''' <summary>
    ''' The start index is found with Equals on CurrentTile, so CurrentTile must not be Nothing. If
    ''' no entry matches, CurrentIndex is left unchanged and the view is not refreshed. The same
    ''' happens on a later Load whose match sits at the index already shown.
    ''' </summary>
    Public Sub Load(TileList As AutoCADTileClass(), CurrentTile As AutoCADTileClass)
        Me.TileList = TileList
        For i As Integer = 0 To TileList.Count - 1
            If CurrentTile.Equals(TileList(i)) Then
                CurrentIndex = i
                Exit Sub
            End If
        Next
    End Sub

    Private Sub CloseWindow()
        Me.Close()
    End Sub
    Private Sub closebutton_Click(sender As Object, e As RoutedEventArgs)
        ' Closing goes through the "CloseWindow" storyboard resource rather than calling Close
        ' directly.
        Me.BeginStoryboard(TryFindResource("CloseWindow"))
    End Sub

    Friend Sub SetSize(s As Size, Optional Max As Boolean = False)
        Me.Width = s.Width
        Me.Height = s.Height
        ' The panel is centred horizontally, then shifted 100 to the right. For s = 1300×1000,
        ' Padding = 400 and vpadding = Max(60, 200 \ 2) = 100, giving margins of 500 on the left
        ' and 300 on the right. That leaves 500 wide for the panel.
        Dim Padding As Double = (Me.Width - 500) / 2
        ' CLng rounds the height difference before the integer division. Windows shorter than 920
        ' get the 60 minimum: for a height of 900, 100 \ 2 = 50, which becomes 60.
        Dim vpadding As Double = Math.Max(60, CLng(s.Height - 800) \ 2)
        MainBorder.Margin = New Thickness(Padding + 100, vpadding, Padding - 100, vpadding)
        If Max Then
            ' Without Max, the mask keeps whatever margin it already has.
            MaskBorder.Margin = New Thickness(0)
        End If
    End Sub

    Private Sub MaskBorder_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles MaskBorder.MouseLeftButtonDown
        Me.BeginStoryboard(TryFindResource("CloseWindow"))
    End Sub

    Private Sub MainBorder_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles MainBorder.MouseLeftButtonDown
        ' Marking the click handled stops it from bubbling further up the visual tree.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' 切换图片
    ''' </summary>
    ''' <param name="CurrentIndex"></param>
    ''' <remarks></remarks>
    Private Sub AutoCADDetail_CurrentIndexChanged(CurrentIndex As Integer) Handles Me.CurrentIndexChanged
        ' The parameter shadows the CurrentIndex property, but both hold the same value here. When
        ' the index has no tile, the whole refresh is skipped.
        If CurrentTile Is Nothing Then Exit Sub
        If CurrentIndex = 0 Then
            Prev.IsEnabled = False
        Else
            Prev.IsEnabled = True
        End If
        ' With a single tile, Prev and Next are both disabled.
        If CurrentIndex = TileList.Count - 1 Then
            [Next].IsEnabled = False
        Else
            [Next].IsEnabled = True
        End If
        favbutton.IsChecked = CurrentTile.Fav
        Dim t As AutoCADTileClass = CurrentTile
        TileLabel.Text = t.Header
        Info.Text = If(t.Info = "", "暂无简介", t.Info)
        ' If the local image cannot be opened, AutoCADClass.LoadImage is asked for it with a
        ' callback. The callback marshals to the UI thread and sets the image only if the user is
        ' still on the same tile.
        Try
            TileIcon.Source = New BitmapImage(New Uri(t.LocalImagePath))
        Catch ex As Exception
            AutoCADClass.LoadImage(t, Sub()
                                          Me.Dispatcher.Invoke(Sub()
                                                                   Try
                                                                       If CurrentTile.Equals(t) Then
                                                                           TileIcon.Source = New BitmapImage(New Uri(t.LocalImagePath))
                                                                       End If
                                                                   Catch ex2 As Exception
                                                                       ' If the fetched image still cannot be opened, a
                                                                       ' bundled placeholder image is shown instead.
                                                                       TileIcon.Source = New BitmapImage(New Uri("pack://application:,,,/MelroVan;component/Resources/tileback_b.png"))
                                                                   End Try
                                                               End Sub)
                                      End Sub)
        End Try
        ' The VIP and Company badges can both be visible. The Free badge appears only when neither
        ' flag is set.
        If t.VipFree OrElse t.CompanyFree Then
            Free.Visibility = Visibility.Collapsed
            If t.VipFree Then
                VIP.Visibility = Visibility.Visible
            Else
                VIP.Visibility = Visibility.Collapsed
            End If
            If t.CompanyFree Then
                Company.Visibility = Visibility.Visible
            Else
                Company.Visibility = Visibility.Collapsed
            End If
        Else
            VIP.Visibility = Visibility.Collapsed
            Company.Visibility = Visibility.Collapsed
            Free.Visibility = Visibility.Visible
        End If
        If t.DratenoStandard Then
            DratenoS.Visibility = Visibility.Visible
        Else
            DratenoS.Visibility = Visibility.Collapsed
        End If
        TileWriter.Content = t.WriterName
        TileClick.Content = t.ClickTimes
        TileDate.Content = "上传日期:" & t.UpdateDate
        TileComment.Content = t.CommentCount
        TagPresent.Load(t.tag)
        TileCommentControl.Load(t.ID)
    End Sub

    Private Sub Prev_MouseEnter(sender As Object, e As MouseEventArgs) Handles Prev.MouseEnter, [Next].MouseEnter
        ' Prev and Next are Border elements, so the sender's Background is swapped directly for
        ' the hover effect.
        TryCast(sender, Border).Background = FindResource("LightForecolor")
    End Sub

    Private Sub Prev_MouseLeave(sender As Object, e As MouseEventArgs) Handles Prev.MouseLeave, [Next].MouseLeave
        TryCast(sender, Border).Background = FindResource("Background")
    End Sub

    Private Sub Prev_IsEnabledChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles [Next].IsEnabledChanged, Prev.IsEnabledChanged
        Dim p As Border = sender
        ' Disabled arrows are dimmed to 40 % opacity instead of being hidden.
        If p.IsEnabled Then
            p.Opacity = 1
        Else
            p.Opacity = 0.4
        End If
    End Sub

    Private Sub Prev_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Prev.MouseLeftButtonUp
        ' Only single clicks step the index. This handler has no bounds check and relies on the
        ' border being disabled at the ends of the list, because disabled WPF elements receive no
        ' mouse input.
        If e.ClickCount <> 1 Then Exit Sub
        CurrentIndex -= 1
    End Sub

    Private Sub Next_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles [Next].MouseLeftButtonUp
        If e.ClickCount <> 1 Then Exit Sub
        CurrentIndex += 1
    End Sub

    Private Sub AutoCADDetail_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        ' Arrow keys typed in a TextBox keep their caret behaviour and do not change the tile.
        If TypeOf e.OriginalSource Is TextBox Then Exit Sub
        Select Case e.Key
            Case Key.Left
                ' Clamped to the list bounds, so repeated presses at an end leave the index
                ' unchanged.
                CurrentIndex = Math.Max(0, CurrentIndex - 1)
            Case Key.Right
                CurrentIndex = Math.Min(TileList.Count - 1, CurrentIndex + 1)
        End Select
    End Sub

    Private Sub InsertButton_Click(sender As Object, e As RoutedEventArgs)
        ' The overlay stays visible until DownloadAndInsert invokes its callback. The callback
        ' clears it through MainForm's dispatcher.
        IsLoading = True
        AutoCADClass.DownloadAndInsert(CurrentTile, Sub()
                                                        MainForm.Dispatcher.Invoke(Sub()
                                                                                       IsLoading = False
                                                                                   End Sub)
                                                    End Sub)
    End Sub

    Private Sub Share_Click(sender As Object, e As RoutedEventArgs)
        Dim ShareForm As New ShareTokenForm
        ' The share token is "A:" followed by the tile's MD5 in upper case.
        ShareForm.SetToken("A:" & CurrentTile.MD5.ToUpper)
        ShareForm.Owner = MainForm
        ShareForm.ShowDialog()
    End Sub

    Private Sub DownloadFile()
        ' A user who is not logged in gets this window closed and the login form shown. The
        ' repeated check lets the download continue only if UID is no longer "-1" once
        ' ShowLoginForm returns.
        If LoginInfo.UID = "-1" Then
            Me.Close()
            MainForm.ShowLoginForm()
        End If
        If LoginInfo.UID = "-1" Then Exit Sub
        Dim t As AutoCADTileClass = CurrentTile
        ' VipFree is tested first, so a tile carrying both flags follows the VIP rule, which
        ' accepts VIP or company users. Company-only tiles require a company user, and tiles with
        ' neither flag are open to any logged-in user.
        If t.VipFree Then
            If Not LoginInfo.IsVIP AndAlso Not LoginInfo.IsCompany Then
                MyMsgBox.ShowDialog(MainForm, "权限提升失败", "你没有足够的权限调用该图块，请使用其他图块或升级权限！", MyMsgBox.MsgBoxStyle.Info, True, False)
                Exit Sub
            End If
        ElseIf t.CompanyFree Then
            If Not LoginInfo.IsCompany Then
                MyMsgBox.ShowDialog(MainForm, "权限提升失败", "你没有足够的权限调用该图块，请使用其他图块或升级权限！", MyMsgBox.MsgBoxStyle.Info, True, False)
                Exit Sub
            End If
        End If
        IsLoading = True
        ' The tile is handed to the thread as its start argument, so navigating away during the
        ' download does not change which file is inserted.
        Dim thread As New System.Threading.Thread(AddressOf DownLoadThreadSub)
        thread.IsBackground = True
        thread.Start(t)
    End Sub

    Private Sub DownLoadThreadSub(Tile As AutoCADTileClass)
        If AutoCADAPI.DownLoading(Tile) Then
            AutoCADClass.ExcuteInsert(Tile.LocalFilePath)
        Else
            MyMsgBox.ShowDialog(MainForm, "错误", "获取资源失败，这可能是网络问题，请检查登录状态，稍后再试。", MyMsgBox.MsgBoxStyle.Warning, False, True)
        End If
        ' The overlay is cleared whether the download succeeded or failed.
        Me.Dispatcher.Invoke(Sub()
                                 IsLoading = False
                             End Sub)
    End Sub

    Private Sub favbutton_Click(sender As Object, e As RoutedEventArgs) Handles favbutton.Click
        ' Clicking the toggle flips IsChecked at once, so it is reset to the stored state here.
        ' The displayed state changes only after the server call succeeds.
        favbutton.IsChecked = CurrentTile.Fav
        ToggleFav()
    End Sub

    ''' <summary>
    ''' Runs on a worker thread. UI changes go through the dispatcher, and the button is enabled
    ''' again whether or not the call succeeded. The result goes to the tile the request was made
    ''' for, and to the button only while that tile is still shown.
    ''' </summary>
    Private Sub removefavsub(Tile As AutoCADTileClass)
        If AutoCADAPI.RemoveFav(Tile.ID) Then
            Me.Dispatcher.Invoke(Sub()
                                     Toast.Show(MainForm, "取消收藏", Toast.Dock.bottom, New Thickness(200, 0, 0, 20))
                                     If Tile.Equals(CurrentTile) Then favbutton.IsChecked = False
                                     Tile.Fav = False
                                     If Tile.AttachTileContorl IsNot Nothing Then
                                         Tile.Update()
                                     End If
                                 End Sub)
        End If
        Me.Dispatcher.Invoke(Sub() favbutton.IsEnabled = True)
    End Sub

    ''' <summary>
    ''' Mirrors removefavsub for adding a favourite. It follows the same worker-thread, dispatcher
    ''' and re-enable rules.
    ''' </summary>
    Private Sub collectsub(Tile As AutoCADTileClass)
        If AutoCADAPI.AddFav(Tile.ID) Then
            Me.Dispatcher.Invoke(Sub()
                                     Toast.Show(MainForm, "收藏成功", Toast.Dock.bottom, New Thickness(200, 0, 0, 20))
                                     If Tile.Equals(CurrentTile) Then favbutton.IsChecked = True
                                     Tile.Fav = True
                                     If Tile.AttachTileContorl IsNot Nothing Then
                                         Tile.Update()
                                     End If
                                 End Sub)
        End If
        Me.Dispatcher.Invoke(Sub() favbutton.IsEnabled = True)
    End Sub

    Friend Sub ToggleFav()
        ' The button stays disabled until the worker re-enables it, which keeps a second request
        ' from starting while one is pending.
        favbutton.IsEnabled = False
        If CurrentTile.Fav Then
            Dim thread As New System.Threading.Thread(AddressOf removefavsub)
            thread.IsBackground = True
            ' CurrentTile is captured at start, so the result goes to the tile that was shown when
            ' the toggle was requested.
            thread.Start(CurrentTile)
            Exit Sub
        Else
            Dim thread As New System.Threading.Thread(AddressOf collectsub)
            thread.IsBackground = True
            thread.Start(CurrentTile)
        End If
    End Sub

End Class
