' Shows one entry from a list of tiles in a detail view, with previous/next navigation, access
' checks, image loading, favourites, saving the images, sharing and a jump to the writer's page.
' Load stores the list and picks the index of the chosen tile. Setting CurrentIndex raises
' CurrentIndexChanged, whose handler fills every field and calls LoadImage. LoadImage starts
' LoadImageSub on a background thread, and that thread posts images back to SP through the
' Dispatcher. Favourite changes run on worker threads in the same way, and TileList, the current
' index and LoadImageThread are shared across all of these.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Public Class RenderDetail
    Private TileList() As RenderTileClass
    Property CanJump As Boolean = True
#Region "PropertyChanged"
    ''' <summary>
    ''' -1 means no tile is selected, and CurrentTile returns Nothing while it holds this value.
    ''' </summary>
    Private CurrentIndexPropertyValue As Integer = -1
    Property CurrentIndex As Integer
        Get
            Return CurrentIndexPropertyValue
        End Get
        Set(value As Integer)
            ' The event only fires on a real change, so assigning the index it already has does
            ' not reload the view.
            If value <> CurrentIndexPropertyValue Then
                CurrentIndexPropertyValue = value
                RaiseEvent CurrentIndexChanged(value)
            End If
        End Set
    End Property

    Private IsLoadingPropertyValue As Boolean
    Property IsLoading As Boolean
        Get
            Return IsLoadingPropertyValue
        End Get
        Set(value As Boolean)
            ' Hidden, not Collapsed, keeps the loading grid's layout space when it is turned off.
            If IsLoadingPropertyValue <> value Then
                IsLoadingPropertyValue = value
                If value Then
                    LoadingGrid.Visibility = Windows.Visibility.Visible
                Else
                    LoadingGrid.Visibility = Windows.Visibility.Hidden
                End If
            End If
        End Set
    End Property
#End Region
    ReadOnly Property CurrentTile As RenderTileClass
        Get
            ' Any index outside TileList, including when no list has been loaded yet, ends up as
            ' Nothing through the Catch rather than throwing.
            If CurrentIndexPropertyValue = -1 Then Return Nothing
            Try
                Return TileList(CurrentIndexPropertyValue)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    Event CurrentIndexChanged(ByVal CurrentIndex As Integer)
    ''' <summary>
    ''' If no element equals CurrentTile, CurrentIndex keeps its previous value and no change event
    ''' fires. If the match has the same index as before, the view is not refreshed either.
    ''' </summary>
    Sub Load(ByVal TileList() As RenderTileClass, ByVal CurrentTile As RenderTileClass)
        Me.TileList = TileList
        For i = 0 To TileList.Count - 1
            If CurrentTile.Equals(TileList(i)) Then
                CurrentIndex = i
                Exit Sub
            End If
        Next
    End Sub
    Private Sub RenderDetail_CurrentIndexChanged(ByVal CurrentIndex As Integer) Handles Me.CurrentIndexChanged
        ' Each tile change scrolls the left pane back to the top, so the new tile does not open at
        ' the old scroll position.
        LeftSV.ScrollToHome()
        If CurrentTile IsNot Nothing Then
            ' The buttons are disabled at the ends, and that is what stops the click handlers from
            ' moving past 0 or Count - 1, because those handlers do not clamp.
            If CurrentIndex = 0 Then
                Prev.IsEnabled = False
            Else
                Prev.IsEnabled = True
            End If
            If CurrentIndex = TileList.Count - 1 Then
                [Next].IsEnabled = False
            Else
                [Next].IsEnabled = True
            End If
            favbutton.IsChecked = CurrentTile.Fav
            With CurrentTile
                TileLabel.Content = .Header
                ' An empty Info shows a fixed placeholder text instead of a blank area.
                If .Info = "" Then
                    info.Text = "暂无简介"
                Else
                    info.Text = .Info
                End If
                ' The Free badge appears only when neither flag is set. VIP and Company each
                ' appear for their own flag, so both can show at once.
                If .VipFree OrElse .CompanyFree Then
                    Free.Visibility = Windows.Visibility.Collapsed
                    If .VipFree Then
                        VIP.Visibility = Windows.Visibility.Visible
                    Else
                        VIP.Visibility = Windows.Visibility.Collapsed
                    End If
                    If .CompanyFree Then
                        Company.Visibility = Windows.Visibility.Visible
                    Else
                        Company.Visibility = Windows.Visibility.Collapsed
                    End If
                Else
                    VIP.Visibility = Windows.Visibility.Collapsed
                    Company.Visibility = Windows.Visibility.Collapsed
                    Free.Visibility = Windows.Visibility.Visible
                End If
                TileWriter.Content = .WriterName
                TileClick.Text = .ClickTimes
                TileDate.Text = .UpdateDate
                TileComment.Content = .CommentCount
                TagPresent.Load(.tag)
                TileCommentControl.Load(.ID)
                ' If building the avatar URI or image throws, the bundled resource image is used
                ' instead.
                Try
                    WritterAvatar.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri(Func.UserAvatarUrl(.WriterID)))
                Catch ex As Exception
                    WritterAvatar.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/MelroVan;component/Resources/alien.png"))
                End Try
                LoadImage()
            End With
        End If
    End Sub
    Dim LoadImageThread As Thread
    Private Sub LoadImage()
        ' On the first call LoadImageThread is Nothing, so the exception is swallowed. Later calls
        ' end the previous tile's loader before SP is cleared.
        Try
            LoadImageThread.Abort()
        Catch ex As Exception
        End Try
        SP.Children.Clear()
        ' VipFree tiles need a VIP or company login, and CompanyFree tiles need a company login. A
        ' denied tile shows a label instead of images and turns off comments and saving.
        If CurrentTile.VipFree Then
            If LoginInfo.IsVIP OrElse LoginInfo.IsCompany Then
            Else
                TileCommentControl.CanComment = False
                DownAll.IsEnabled = False
                Dim Lb As New Label With {.Content = "你没有权限查看当前套图", .Margin = New Thickness(20, 20, 0, 0), .FontSize = 20, .Foreground = Me.FindResource("TitleForeground")}
                SP.Children.Add(Lb)
                Exit Sub
            End If
        ElseIf CurrentTile.CompanyFree Then
            If LoginInfo.IsCompany Then

            Else
                TileCommentControl.CanComment = False
                DownAll.IsEnabled = False
                Dim Lb As New Label With {.Content = "你没有权限查看当前套图", .Margin = New Thickness(20, 20, 0, 0), .FontSize = 20, .Foreground = Me.FindResource("TitleForeground")}
                SP.Children.Add(Lb)
                Exit Sub
            End If
        End If
        ' Both are turned back on here because an earlier tile may have disabled them.
        TileCommentControl.CanComment = True
        DownAll.IsEnabled = True
        LoadImageThread = New Thread(AddressOf LoadImageSub)
        LoadImageThread.IsBackground = True
        ' The tile is passed when the thread starts, so the thread keeps working for that tile
        ' even after CurrentIndex changes.
        LoadImageThread.Start(CurrentTile)
    End Sub
    ''' <summary>
    ''' This runs on a background thread. Any change to SP must go through Dispatcher.Invoke. Tile is
    ''' the set it was started for, and its images are added only while that set is still shown.
    ''' </summary>
    Private Sub LoadImageSub(ByVal Tile As RenderTileClass)
        Dim RenderDirs() As String
        Try
            RenderDirs = RenderAPI.GetImageList(Tile.RealCategory, Tile.ID)
            ' First is True only for the first entry that reaches GetImage. Empty lines and
            ' cover.jpg are skipped before it is cleared.
            Dim First As Boolean = True
            For Each Line In RenderDirs
                If Line = "" Then Continue For
                Dim name As String = IO.Path.GetFileName(Line).ToLower
                If name = "cover.jpg" Then Continue For
                ' The callback looks for the image at this path, which is keyed by tile ID,
                ' category and lower-cased file name. The same image name in another tile
                ' therefore gives a different file.
                Dim TilePath As String = CommonConstant.RenderCachePath & "\" & MD5.CalStrMD5(Tile.ID & Tile.RealCategory & name)
                RenderClass.GetImage(Tile, Line, First, Sub()
                                                                   If IO.File.Exists(TilePath) Then
                                                                       Me.Dispatcher.Invoke(Sub()
                                                                                                If Tile.Equals(CurrentTile) Then
                                                                                                    Dim TileC As New RenderImage
                                                                                                    TileC.LocalPath = TilePath
                                                                                                    ' The 10 subtracted from the panel width leaves a
                                                                                                    ' margin so each image fits inside SP.
                                                                                                    TileC.Width = SP.ActualWidth - 10
                                                                                                    SP.Children.Add(TileC)
                                                                                                End If
                                                                                            End Sub)
                                                                   End If
                                                               End Sub)
                First = False
            Next
        Catch ex As ThreadAbortException
        Catch ex As Exception
        End Try
    End Sub
    Private Sub closebutton_Click(sender As Object, e As RoutedEventArgs)
        Me.BeginStoryboard(Me.TryFindResource("CloseWindow"))
    End Sub
    Private Sub CloseWindow()
        Close()
    End Sub
    Friend Sub SetSize(ByVal s As Size, Optional ByVal Max As Boolean = False)
        Me.Width = s.Width
        Me.Height = s.Height
        ' In maximised mode the mask border's margin is removed so it fills the whole size.
        If Max Then MaskBorder.Margin = New Thickness(0)
    End Sub
    Private Sub MaskBorder_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles MaskBorder.MouseLeftButtonDown
        Me.BeginStoryboard(Me.TryFindResource("CloseWindow"))
    End Sub
    Private Sub MainBorder_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles MainBorder.MouseLeftButtonDown
        ' Marking the press as handled stops it bubbling to ancestor elements, so a click on the
        ' main content does not reach a close handler above it.
        e.Handled = True
    End Sub
    Private Sub Prev_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles Prev.MouseEnter, [Next].MouseEnter
        CType(sender, Border).Background = Me.FindResource("LightForecolor")
    End Sub
    Private Sub Prev_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles Prev.MouseLeave, [Next].MouseLeave
        CType(sender, Border).Background = Me.FindResource("Background")
    End Sub
    Private Sub Prev_IsEnabledChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Prev.IsEnabledChanged, [Next].IsEnabledChanged
        With CType(sender, Border)
            If .IsEnabled Then
                .Opacity = 1
            Else
                .Opacity = 0.4
            End If
        End With
    End Sub
    Private Sub Prev_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles Prev.MouseLeftButtonUp
        ' Only a single click moves the index. The second press of a double click has ClickCount 2
        ' and is ignored.
        If e.ClickCount = 1 Then CurrentIndex -= 1
    End Sub
    Private Sub Next_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles [Next].MouseLeftButtonUp
        If e.ClickCount = 1 Then CurrentIndex += 1
    End Sub
    Private Sub RenderDetail_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.PreviewKeyDown
        ' Arrow keys typed into a text box, such as the comment box, move its caret and do not
        ' switch tiles.
        If TypeOf e.OriginalSource Is TextBox Then Exit Sub
        Select Case e.Key
            Case Input.Key.Left
                ' The clamping keeps the index inside the list; at either end the value does not
                ' change, so nothing reloads.
                CurrentIndex = Math.Max(0, CurrentIndex - 1)
            Case Input.Key.Right
                CurrentIndex = Math.Min(TileList.Count - 1, CurrentIndex + 1)
        End Select
    End Sub
    Private Sub favbutton_Click(sender As Object, e As RoutedEventArgs) Handles favbutton.Click
        ' Clicking a toggle button flips IsChecked on its own. This resets it to the stored state,
        ' so the check only changes once the request in ToggleFav succeeds.
        favbutton.IsChecked = CurrentTile.Fav
        ToggleFav()
    End Sub
    ''' <summary>
    ''' This runs on a worker thread. The button is re-enabled whether or not the request succeeded.
    ''' The result goes to the set the request was made for, and to the button only while it is shown.
    ''' </summary>
    Private Sub removefavsub(ByVal Tile As RenderTileClass)
        If RenderAPI.RemoveFav(Tile.ID) Then
            Me.Dispatcher.Invoke(Sub()
                                     Toast.Show(CommonConstant.MainForm, "取消收藏", Toast.Dock.bottom, New Thickness(0, 0, 0, 70))
                                     If Tile.Equals(CurrentTile) Then favbutton.IsChecked = False
                                     Tile.Fav = False
                                     If Tile.AttachTileContorl IsNot Nothing Then Tile.Update()
                                 End Sub)
        End If
        Me.Dispatcher.Invoke(Sub()
                                 favbutton.IsEnabled = True
                             End Sub)
    End Sub
    ''' <summary>
    ''' Does the same work as removefavsub but adds the favourite: on success it shows a toast, sets
    ''' Fav to True and checks the button only if this tile is still shown. On failure the state is
    ''' left alone, and the button is re-enabled in every case.
    ''' </summary>
    Private Sub collectsub(ByVal Tile As RenderTileClass)
        If RenderAPI.AddFav(Tile.ID) Then
            Me.Dispatcher.Invoke(Sub()
                                     Toast.Show(CommonConstant.MainForm, "收藏成功", Toast.Dock.bottom, New Thickness(0, 0, 0, 70))
                                     If Tile.Equals(CurrentTile) Then favbutton.IsChecked = True
                                     Tile.Fav = True
                                     If Tile.AttachTileContorl IsNot Nothing Then Tile.Update()
                                 End Sub)
        End If
        Me.Dispatcher.Invoke(Sub()
                                 favbutton.IsEnabled = True
                             End Sub)
    End Sub
    Friend Sub ToggleFav()
        ' The button stays disabled until the worker re-enables it, which blocks a second request
        ' while one is in progress.
        favbutton.IsEnabled = False
        If CurrentTile.Fav Then
            Dim CancelThread As New Thread(AddressOf removefavsub)
            CancelThread.IsBackground = True
            CancelThread.Start(CurrentTile)
        Else
            Dim CollectThread As New Thread(AddressOf collectsub)
            CollectThread.IsBackground = True
            CollectThread.Start(CurrentTile)
        End If
    End Sub
    Private Sub DownAll_Click(sender As Object, e As RoutedEventArgs)
        Dim Folder As New System.Windows.Forms.FolderBrowserDialog
        Folder.Description = "选择要保存的位置"
        If Folder.ShowDialog = Forms.DialogResult.OK Then
            Dim Output As String = IO.Path.Combine(Folder.SelectedPath, ToFolderName(CurrentTile.Header))
            IO.Directory.CreateDirectory(Output)
            ' DownAll is disabled whenever SP holds the permission label, so the children cast
            ' here are RenderImage items. Each file keeps its cache name with .jpg added, and
            ' existing files are overwritten.
            For Each Line As RenderImage In SP.Children
                If IO.File.Exists(Line.LocalPath) Then
                    Try
                        IO.File.Copy(Line.LocalPath, IO.Path.Combine(Output, IO.Path.GetFileName(Line.LocalPath) & ".jpg"), True)
                    Catch ex As Exception
                    End Try
                End If
            Next
            Toast.Show(Me, "保存完成", Toast.Dock.bottom, New Thickness(0, 0, 0, 70))
        End If
    End Sub
    Private Shared Function ToFolderName(ByVal Name As String) As String
        ' Null or empty names come back unchanged.
        If String.IsNullOrEmpty(Name) Then Return Name
        For Each c As Char In IO.Path.GetInvalidFileNameChars()
            ' Every character that is invalid in a file name becomes an underscore; for example
            ' "a:b" becomes "a_b".
            Name = Name.Replace(c, "_"c)
        Next
        ' A name made only of dots and spaces becomes "", and Path.Combine with "" then saves
        ' straight into the chosen folder.
        If Name.Trim("."c, " "c) = "" Then Return ""
        Return Name
    End Function
    Private Sub Share_Click(sender As Object, e As RoutedEventArgs)
        Dim Form As New ShareTokenForm
        ' The share token is the tile's token in upper case with an "R:" prefix.
        Form.SetToken("R:" & CurrentTile.Token.ToUpper)
        Form.Owner = CommonConstant.MainForm
        Form.ShowDialog()
    End Sub
    Private Sub TileWriter_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles TileWriter.MouseEnter
        TileWriter.Foreground = Me.FindResource("BlueBrush")
    End Sub
    Private Sub TileWriter_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles TileWriter.MouseLeave
        TileWriter.Foreground = Me.FindResource("TitleForeground")
    End Sub
    Dim TileWriterDown As Boolean = False
    ''' <summary>
    ''' Recording the press means that a release on the label only counts when the press also
    ''' started on it.
    ''' </summary>
    Private Sub TileWriter_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles TileWriter.MouseLeftButtonDown
        TileWriterDown = True
    End Sub
    Private Sub TileWriter_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles TileWriter.MouseLeftButtonUp
        ' CanJump lets the host turn off the jump. A tile whose ID is 0 never opens the writer's
        ' page.
        If CanJump AndAlso TileWriterDown AndAlso CurrentTile.ID <> 0 Then
            Me.Close()
            CommonConstant.MainForm.ShowUserPage(New With {.id = CurrentTile.WriterID, .nickname = CurrentTile.WriterName})
        End If
        TileWriterDown = False
    End Sub
End Class
