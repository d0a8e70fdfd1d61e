' RenderTile is a WPF tile that shows one rendering set parsed from a string. It offers viewing,
' favourites, sharing, deletion, category change and publishing. The constructor parses the string
' into a RenderTileClass held in Tile, and UpdateDraw copies that object's counts, flags, date and
' writer onto the controls. Server calls run on background threads that disable the control or its
' fav button until the work ends, then return to the UI thread through Dispatcher.Invoke.
' CommonConstant.UseRoot switches the tile's clicks between opening details and toggling IsChecked
' selection, and the ClickDown flag ties a release to an earlier press on backborder.
Partial Public Class RenderTile
    Public Property Header As String
        Get
            Return Title.Text
        End Get
        Set(ByVal value As String)
            Title.Text = value
        End Set
    End Property
    Public Property CanChecked As Boolean = True
    Public Property CanJump As Boolean = True
    Public Property CanDelete As Boolean
        Get
            Return CanDeletePropertyValue
        End Get
        Set(ByVal value As Boolean)
            ' The early return means assigning the current value leaves deletemenu untouched, so
            ' setting False on a new tile keeps whatever visibility the XAML gave the menu.
            If value = CanDeletePropertyValue Then Return
            CanDeletePropertyValue = value
            If value Then
                deletemenu.Visibility = Windows.Visibility.Visible
            Else
                deletemenu.Visibility = Windows.Visibility.Collapsed
            End If
        End Set
    End Property
    Public Property IsChecked As Boolean
        Get
            Return IsCheckedPropertyValue
        End Get
        Set(ByVal value As Boolean)
            ' IsCheckedChanged fires only on a real change, so RenderTile_IsCheckedChanged
            ' restyles the border once per toggle.
            If value = IsCheckedPropertyValue Then Return

            IsCheckedPropertyValue = value
            RaiseEvent IsCheckedChanged(Me, value)
        End Set
    End Property
    Public Event IsCheckedChanged(ByVal tile As RenderTile, ByVal IsChecked As Boolean)
    Private CanDeletePropertyValue As Boolean = False
    Private IsCheckedPropertyValue As Boolean

    ''' <summary>
    ''' Parse fills Tile and gives it a back-reference to this control, then copies its header into
    ''' Title through the Header setter and its category into RealCategory.
    ''' </summary>
    Sub Parse(ByVal Str As String)
        Tile = RenderTileClass.Parse(Str)
        Tile.AttachTileContorl = Me

        Header = Tile.Header
        RealCategory = Tile.RealCategory
    End Sub
    Property Tile As RenderTileClass
    Public Property RealCategory As String
    ''' <summary>
    ''' ShowDetail calls TileList.ToArray to pass the whole list to the detail window, so the owner
    ''' must assign TileList before a tile can be opened.
    ''' </summary>
    Public Property TileList As List(Of RenderTileClass)

    Sub New(ByVal Str As String)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        System.Windows.Media.RenderOptions.SetBitmapScalingMode(Image, Windows.Media.BitmapScalingMode.LowQuality)
        Parse(Str)
        UpdateDraw()
    End Sub

    Friend Sub UpdateDraw()
        ' The counts are stored in a String and compared numerically through implicit conversion.
        ' Integer division truncates: 23456 clicks gives 23456 \ 10000 = 2 and shows "2万", while
        ' 9999 is shown as is.
        Dim TimesStr As String = Tile.ClickTimes
        If TimesStr >= 10000 Then
            TimesStr = TimesStr \ 10000 & "万"
        End If

        ClickTimes.Content = TimesStr

        TimesStr = Tile.CommentCount
        ' Comments use a thousand unit instead, so 1500 becomes 1500 \ 1000 = 1 and shows "1千".
        If TimesStr >= 1000 Then
            TimesStr = TimesStr \ 1000 & "千"
        End If
        CommentLabel.Content = TimesStr

        If Tile.VipFree Then
            VIPBorder.Visibility = Windows.Visibility.Visible
        Else
            ' Hidden rather than Collapsed keeps the badge's layout space, so the tile's layout
            ' does not shift between free and VIP sets.
            VIPBorder.Visibility = Windows.Visibility.Hidden
        End If

        If Tile.CompanyFree Then
            CompanyBorder.Visibility = Windows.Visibility.Visible
        Else
            CompanyBorder.Visibility = Windows.Visibility.Hidden
        End If

        UpdateDate.Content = Tile.UpdateDate
        Writer.Content = Tile.WriterName

        favbutton.IsChecked = Tile.Fav
    End Sub
    Private Sub HeaderLabel_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles HeaderLabel.MouseEnter
        HeaderLabel.Foreground = FindResource("BlueBrush")
    End Sub

    Private Sub HeaderLabel_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles HeaderLabel.MouseLeave
        HeaderLabel.Foreground = FindResource("TitleForeground")
    End Sub

    Dim ImageLoaded As Boolean = False

    Private Sub RenderTile_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' WPF can raise Loaded again when the control re-enters the visual tree, and the flag
        ' makes the snapshot request happen once per tile.
        If ImageLoaded Then Return
        ImageLoaded = True

        RenderClass.GetSnapImage(Tile, Sub()
                                           ' The callback from GetSnapImage is marshalled to the
                                           ' UI thread before it touches Image. If the bitmap at
                                           ' LocalImagePath can't be built, the exception is
                                           ' caught and the image stays empty.
                                           Dispatcher.Invoke(Sub()
                                                                 Try
                                                                     Dim Bitmap As New Windows.Media.Imaging.BitmapImage(New Uri(Tile.LocalImagePath))
                                                                     Image.Source = Bitmap
                                                                 Catch ex As Exception

                                                                 End Try
                                                             End Sub)
                                       End Sub)
    End Sub
    Private Sub ShowDetail()
        ' A UID of "-1" prompts a login, but the method does not return after it. It goes on to
        ' the permission checks with whatever LoginInfo holds afterward.
        If LoginInfo.UID = "-1" Then
            CommonConstant.MainForm.ShowLoginForm()
        End If

        ' VipFree is tested first, so a set flagged both ways follows the VIP rule: VIP or company
        ' users pass. CompanyFree alone admits only company users.
        If Tile.VipFree Then
            If LoginInfo.IsVIP = False AndAlso LoginInfo.IsCompany = False Then
                MyMsgBox.ShowDialog(CommonConstant.MainForm, "权限提升失败", "你没有足够的权限查看该套效果图，请查看其他套图或升级权限！", MyMsgBox.MsgBoxStyle.Info, True, False)
                Return
            End If
        ElseIf Tile.CompanyFree Then
            If LoginInfo.IsCompany = False Then
                MyMsgBox.ShowDialog(CommonConstant.MainForm, "权限提升失败", "你没有足够的权限查看该套效果图，请查看其他套图或升级权限！", MyMsgBox.MsgBoxStyle.Info, True, False)
                Return
            End If
        End If

        ' The detail window is modal and owned by the main form, and it is sized to match it. It
        ' receives the whole list plus the current tile, and CanJump passes through to it.
        Dim RenderDetail As New RenderDetail With {.CanJump = CanJump, .Owner = CommonConstant.MainForm}
        RenderDetail.SetSize(CommonConstant.MainForm.RenderSize, CommonConstant.MainForm.WindowState = Windows.WindowState.Maximized)
        RenderDetail.Load(TileList.ToArray, Tile)
        RenderDetail.ShowDialog()
    End Sub

    Private Sub collect_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ToggleFav()
    End Sub

    Dim ClickDown As Boolean = False
    ''' <summary>
    ''' A press on backborder arms ClickDown, and the release handlers act only when it is set. Each
    ''' release handler clears it afterward, so one press yields at most one action.
    ''' </summary>
    Private Sub backborder_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles backborder.MouseLeftButtonDown
        ClickDown = True
    End Sub

    Private Sub Image_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles HeaderLabel.MouseLeftButtonUp, Image.MouseLeftButtonUp, CommentPanel.MouseLeftButtonUp
        ' This path applies only outside UseRoot mode and only to tiles with a nonzero ID, meaning
        ' tiles already on the server.
        If ClickDown AndAlso e.ClickCount = 1 AndAlso Tile.ID <> 0 And Not CommonConstant.UseRoot Then
            ShowDetail()
        End If
        ClickDown = False
    End Sub

    Private Sub favbutton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles favbutton.Click
        ' The toggle button has already flipped its own IsChecked on click. Resetting it to
        ' Tile.Fav keeps the display tied to server state until collectsub or removefavsub
        ' confirms the change.
        favbutton.IsChecked = Tile.Fav
        ToggleFav()
    End Sub

    Private Sub removefavsub(ByVal id As Integer)
        ' This runs on a worker thread, so the network call blocks only that thread. Tile.Fav and
        ' the button change only on success, and the button is re-enabled in every case that
        ' returns normally.
        If RenderAPI.RemoveFav(id) Then
            Dispatcher.Invoke(Sub()
                                  Toast.Show(CommonConstant.MainForm, "取消收藏", Toast.Dock.bottom, New Windows.Thickness(200, 0, 0, 20))
                                  favbutton.IsChecked = False
                                  Tile.Fav = False
                              End Sub)
        End If
        Dispatcher.Invoke(Sub()
                              favbutton.IsEnabled = True
                          End Sub)
    End Sub

    Private Sub collectsub(ByVal id As Integer)
        ' This mirrors removefavsub. Fav becomes True only when AddFav reports success, and
        ' favbutton is re-enabled afterward either way.
        If RenderAPI.AddFav(id) Then
            Dispatcher.Invoke(Sub()
                                  Toast.Show(CommonConstant.MainForm, "收藏成功", Toast.Dock.bottom, New Windows.Thickness(200, 0, 0, 20))
                                  favbutton.IsChecked = True
                                  Tile.Fav = True
                              End Sub)
        End If
        Dispatcher.Invoke(Sub()
                              favbutton.IsEnabled = True
                          End Sub)
    End Sub

    Friend Sub ToggleFav()
        If Tile.ID = "0" Then Return

        ' Disabling the button blocks a second toggle until the worker thread re-enables it.
        ' Tile.Fav picks which request to send: remove when it is already a favourite, add
        ' otherwise.
        favbutton.IsEnabled = False
        If Tile.Fav Then
            Dim t As New System.Threading.Thread(AddressOf removefavsub)
            t.IsBackground = True
            t.Start(Tile.ID)
        Else
            Dim t As New System.Threading.Thread(AddressOf collectsub)
            t.IsBackground = True
            t.Start(Tile.ID)
        End If
    End Sub

    Private Sub ContextM_Opened(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ContextM.Opened
        ' Logged-out users, marked by UID "-1" as in ShowDetail, get a disabled favourite item.
        ' Otherwise the item's caption is set from Tile.Fav on each opening.
        If LoginInfo.UID = "-1" Then
            collect.IsEnabled = False
            Return
        End If
        collect.IsEnabled = True
        If Tile.Fav Then
            collect.Header = "取消收藏"
        Else
            collect.Header = "收藏"
        End If
    End Sub

    Private Sub comment_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles comment.Click
        If Tile.ID <> 0 And Not CommonConstant.UseRoot Then
            ShowDetail()
        End If
    End Sub

    Private Sub backborder_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles backborder.MouseLeftButtonUp
        ' In UseRoot mode a single click on the border toggles selection instead of opening
        ' details, and only if CanChecked allows it.
        If CanChecked AndAlso e.ClickCount = 1 AndAlso CommonConstant.UseRoot Then
            IsChecked = Not IsChecked
        End If
        ClickDown = False
    End Sub
    Private Sub RenderTile_IsCheckedChanged(source As RenderTile, IsChecked As Boolean) Handles Me.IsCheckedChanged
        If IsChecked Then
            ' Checked tiles take the blue border and the AutoCADTileEffect resource. Unchecked
            ' tiles get the TextBorderColor brush back and have their effect cleared.
            backborder.BorderBrush = FindResource("BlueBrush")
            backborder.Effect = FindResource("AutoCADTileEffect")
        Else
            backborder.BorderBrush = FindResource("TextBorderColor")
            backborder.Effect = Nothing
        End If
    End Sub

    Dim PutInThread As Threading.Thread
    Public Sub PutIn()
        ' A call made while the previous publish thread is still alive is ignored. The control
        ' stays disabled until PutInThreadSub re-enables or hides it.
        If PutInThread IsNot Nothing AndAlso PutInThread.IsAlive Then Return
        Me.IsEnabled = False

        PutInThread = New Threading.Thread(AddressOf PutInThreadSub)
        PutInThread.IsBackground = True
        PutInThread.Start()
    End Sub

    Friend Sub PutInThreadSub()
        Try
            ' An ID of 0 marks a tile not yet on the server, so it is published with PutIn and
            ' then collapsed. A tile with an ID is updated through EditIn instead, which leaves
            ' the header and category unchanged, and is redrawn on success.
            If Tile.ID = 0 Then
                If RenderAPI.PutIn(Tile.Header, Tile.tag, Tile.VipFree, Tile.price, Tile.Trial, Tile.Info, Tile.RealCategory, Tile.CompanyFree) Then
                    Dispatcher.Invoke(Sub()
                                          Me.Visibility = Windows.Visibility.Collapsed
                                          Me.IsEnabled = False
                                      End Sub)
                Else
                    Dispatcher.Invoke(Sub()
                                          Me.IsEnabled = True
                                      End Sub)
                End If
            Else
                If RenderAPI.EditIn(Tile.ID, Tile.tag, Tile.VipFree, Tile.price, Tile.Trial, Tile.Info, Tile.CompanyFree) Then
                    Dispatcher.Invoke(Sub()
                                          Me.IsEnabled = True
                                          UpdateDraw()
                                      End Sub)
                Else
                    Dispatcher.Invoke(Sub()
                                          Me.IsEnabled = True
                                      End Sub)
                End If
            End If
        Catch ex As Exception
            Dispatcher.Invoke(Sub()
                                  Me.IsEnabled = True
                              End Sub)
            Return
        End Try
    End Sub

    Dim DeleteThread As Threading.Thread
    Public Sub Delete()
        ' The same single-thread guard as PutIn applies. It also makes delete_Click's IsEnabled
        ' test fail while a delete is running.
        If DeleteThread IsNot Nothing AndAlso DeleteThread.IsAlive Then Return
        Me.IsEnabled = False

        DeleteThread = New Threading.Thread(AddressOf DeleteThreadSub)
        DeleteThread.IsBackground = True
        DeleteThread.Start()
    End Sub

    Friend Sub DeleteThreadSub()
        Try
            ' On success the tile collapses and stays disabled, removing it from view. On failure
            ' a toast appears and the tile is re-enabled.
            If RenderAPI.Delete(Tile.ID, Tile.Header, Tile.RealCategory) Then
                Dispatcher.Invoke(Sub()
                                      Me.Visibility = Windows.Visibility.Collapsed
                                      Me.IsEnabled = False
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      Toast.Show(CommonConstant.MainForm, "删除失败", Toast.Dock.bottom, New Windows.Thickness(0, 0, 0, 70))
                                      Me.IsEnabled = True
                                  End Sub)
            End If
        Catch e As Exception
            Dispatcher.Invoke(Sub()
                                  Me.IsEnabled = True
                              End Sub)
            Return
        End Try
    End Sub

    Dim ChangeCateThread As Threading.Thread
    Public Sub ChangeCate(ByVal RealCate)
        If ChangeCateThread IsNot Nothing AndAlso ChangeCateThread.IsAlive Then Return
        Me.IsEnabled = False

        ChangeCateThread = New Threading.Thread(AddressOf ChangCateSub)
        ChangeCateThread.IsBackground = True
        ' The category travels to the worker thread inside an anonymous object. ChangCateSub reads
        ' it back late-bound, and the member lookup is case-insensitive.
        ChangeCateThread.Start(New With {.realCate = RealCate})
    End Sub

    Private Sub ChangCateSub(ByVal ob)
        Dim RealCate As String = ob.realcate
        ' The server call gets both the old RealCategory and the new one. On success the tile is
        ' collapsed, since it no longer belongs in the current category view.
        If RenderAPI.ChangeCategory(Tile.ID, Tile.Header, Tile.RealCategory, RealCate) Then
            Dispatcher.Invoke(Sub()
                                  Me.Visibility = Windows.Visibility.Collapsed
                                  Me.IsEnabled = False
                              End Sub)
        Else
            Dispatcher.Invoke(Sub()
                                  Me.IsEnabled = True
                              End Sub)
        End If
    End Sub

    Private Sub share_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim Form As New ShareTokenForm
        ' The share token is the tile's Token in upper case with the prefix "R:".
        Form.SetToken("R:" & Tile.Token.ToUpper)
        Form.Owner = CommonConstant.MainForm
        Form.ShowDialog()
    End Sub

    Private Sub Writer_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Writer.MouseEnter
        Writer.Foreground = FindResource("BlueBrush")
    End Sub

    Private Sub Writer_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Writer.MouseLeave
        Writer.Foreground = FindResource("TitleForeground")
    End Sub

    Private Sub Writer_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Writer.MouseLeftButtonUp
        ' The writer link also requires CanJump, which lets a host such as a user page turn off
        ' jumping to the writer. It sends the writer's ID and nickname to the main form.
        If CanJump AndAlso ClickDown AndAlso e.ClickCount = 1 AndAlso Tile.ID <> 0 And Not CommonConstant.UseRoot Then
            CommonConstant.MainForm.ShowUserPage(New With {.id = Tile.WriterID, .nickname = Tile.WriterName})
        End If
        ClickDown = False
    End Sub

    Private Sub delete_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The delete runs only after the user confirms. The IsEnabled test skips it while this
        ' tile has another background operation in progress.
        If MyMsgBox.ShowDialog(CommonConstant.MainForm, "删除确认", "删除后将无法恢复,并且你的积分奖励也会扣除，你确定要删除？", MyMsgBox.MsgBoxStyle.Question, True, False) AndAlso Me.IsEnabled Then
            Delete()
        End If
    End Sub
End Class
