' A WPF tile control that shows one AutoCAD library item and runs the server actions for it. The
' constructor parses a string into Tile, takes RealCategory and RealKind from the folders above
' Tile.Path, and then UpdateDraw copies counts, badges, dates and the favourite state onto the
' controls. The preview image is requested once, on the first Loaded. Changing the kind, uploading
' or editing, deleting and toggling the favourite each call AutoCADAPI on a background thread. The
' tile stays disabled while that call runs, and results come back through the Dispatcher. In
' UseRoot mode a click on the border toggles IsChecked; otherwise a click inserts the item or
' opens its detail dialog.
Imports System.Windows.Markup
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class AutoCADTile
    '为了保证上传不冲突
    Public Shared PutInLock As Integer = 0
    ''' <summary>
    ''' Has no backing field: the text is stored in and read back from the Title element, so it can
    ''' only be used after InitializeComponent.
    ''' </summary>
    Public Property Header As String
        Set(value As String)
            Title.Text = value
        End Set
        Get
            Return Title.Text
        End Get
    End Property
    ''' <summary>
    ''' Only limits the mouse toggle in backborder_MouseLeftButtonUp; assigning IsChecked in code
    ''' ignores it.
    ''' </summary>
    Public Property CanChecked As Boolean = True
    Public Property IsChecked As Boolean
        Get
            Return IsCheckedPropertyValue
        End Get
        Set(value As Boolean)
            ' The event fires only on a real change, so assigning the same value again does not
            ' restyle the border.
            If (value <> IsCheckedPropertyValue) Then
                IsCheckedPropertyValue = value
                RaiseEvent IsCheckedChanged(Me, value)
            End If
        End Set
    End Property
    Public Event IsCheckedChanged(ByVal tile As AutoCADTile, ByVal IsChecked As Boolean)
    Private IsCheckedPropertyValue As Boolean


    '--------------------------------------------AutoCADTile部分-----------------------------------------
                                                                                                  

    Public Sub Parse(Str As String)
        ' Replaces Tile and links it back to this control, so parsing again rebinds the tile to
        ' the new item.
        Tile = AutoCADTileClass.Parse(Str)
        Tile.AttachTileContorl = Me
        Header = Tile.Header
        Try
            ' Category and kind are the names of the two folders above the file: for
            ' C:\lib\Doors\Single\a.dwg, RealKind is "Single" and RealCategory is "Doors". If
            ' there is no such parent, the exception is swallowed and both keep their previous
            ' values, which are Nothing on first construction.
            Dim StandardTypeDirectory = System.IO.Directory.GetParent(Tile.Path).FullName
            Dim CategoryDirectory = System.IO.Directory.GetParent(StandardTypeDirectory).FullName

            RealCategory = System.IO.Path.GetFileName(CategoryDirectory)
            RealKind = System.IO.Path.GetFileName(StandardTypeDirectory)

        Catch ex As Exception

        End Try
    End Sub
    Public Property Tile As AutoCADTileClass
    Public Property TagClass As AutoCADTagClass = Nothing
    Public Property TempTag As String = ""

    Public Property RealCategory As String
    Public Property RealKind As String
    ''' <summary>
    ''' ShowDetail calls ToArray on this list, so it must be assigned before the header or the
    ''' comment menu is clicked.
    ''' </summary>
    Public Property TileList As List(Of AutoCADTileClass)


    ''' <summary>
    ''' Parse must run before UpdateDraw, because UpdateDraw reads every displayed value from Tile.
    ''' </summary>
    Public Sub New(Str As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RenderOptions.SetBitmapScalingMode(Me.Image, Media.BitmapScalingMode.LowQuality)

        Parse(Str)

        UpdateDraw()

    End Sub
    Friend Sub UpdateDraw()

        ' Counts of 10000 or more are shown as whole ten-thousands with 万, using integer division:
        ' 25300 becomes "2万". Text that is not numeric makes CDbl throw.
        Dim temptext As String = Tile.ClickTimes
        If CDbl(temptext) >= 10000 Then
            temptext = CLng(temptext) \ 10000 & "万"
        End If
        ClickTimes.Content = temptext

        temptext = CStr(Tile.CommentCount)
        ' Comment counts of 1000 or more are shown as whole thousands with 千: 1999 becomes "1千".
        If CDbl(temptext) >= 1000 Then
            temptext = CLng(temptext) \ 1000 & "千"
        End If
        CommentLabel.Content = temptext

        If Tile.VipFree Then
            VIPBorder.Visibility = Windows.Visibility.Visible
        Else
            VIPBorder.Visibility = Windows.Visibility.Collapsed
        End If

        If Tile.CompanyFree Then
            CompanyBorder.Visibility = Windows.Visibility.Visible
        Else
            CompanyBorder.Visibility = Windows.Visibility.Collapsed
        End If
        ' At most one of the two badges is shown; any other state hides both.
        Select Case Tile.Recommendstate
            Case AutoCADTileClass.RecommendstateEnum.Tobedestryed
                RecommendBorder.Visibility = Windows.Visibility.Collapsed
                ToBeDestroyedBorder.Visibility = Windows.Visibility.Visible
            Case AutoCADTileClass.RecommendstateEnum.recommend
                RecommendBorder.Visibility = Windows.Visibility.Visible
                ToBeDestroyedBorder.Visibility = Windows.Visibility.Collapsed
            Case Else
                RecommendBorder.Visibility = Windows.Visibility.Collapsed
                ToBeDestroyedBorder.Visibility = Windows.Visibility.Collapsed

        End Select
        UpdateDate.Content = Tile.UpdateDate
        Writer.Content = Tile.WriterName

        favbutton.IsChecked = Tile.Fav

        If Tile.DratenoStandard Then
            DratenoStandard.Visibility = Visibility.Visible
        Else
            ' Hidden, unlike Collapsed, keeps the badge's layout space reserved.
            DratenoStandard.Visibility = Visibility.Hidden
        End If

    End Sub
    ''' <summary>
    ''' Loaded can fire again when the tile is put back into the visual tree; this flag keeps the
    ''' image request to a single call per tile.
    ''' </summary>
    Private ImageLoaded As Boolean = False
    Private Sub AutoCADTile_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        If Not ImageLoaded Then
            ImageLoaded = True
            Call AutoCADClass.LoadImage(Tile, Sub()
                                                  ' The BitmapImage is built inside BeginInvoke, on
                                                  ' the tile's UI thread. If LocalImagePath can't be
                                                  ' read, the image simply stays empty.
                                                  Me.Dispatcher.BeginInvoke(
                                                  Sub()
                                                      Try
                                                          Dim BitmapImage As New BitmapImage(New Uri(Tile.LocalImagePath))
                                                          Image.Source = BitmapImage
                                                      Catch ex As Exception

                                                      End Try
                                                  End Sub)
                                              End Sub)
        End If
    End Sub


    '修改类型
    Private ChangeKindThread As Thread
    Public Sub ChangKind(realCate As String, realkind As String)

        ' Only one kind change runs per tile, and calls made while it is alive are ignored. The
        ' tile stays disabled until ChangKindSub re-enables or hides it.
        If ChangeKindThread Is Nothing OrElse Not ChangeKindThread.IsAlive Then
            Me.IsEnabled = False
            ChangeKindThread = New Thread(New ParameterizedThreadStart(AddressOf ChangKindSub)) With {.IsBackground = True}
            ' ChangKindSub reads this anonymous object through late binding, which matches member
            ' names without regard to case (realCate and realcate).
            ChangeKindThread.Start(New With {.realCate = realCate, .realkind = realkind})

        End If
    End Sub
    Private Sub ChangKindSub(ob As Object)
        Dim realcate As String = ob.realcate
        Dim realkind As String = ob.realkind
        ' On success the tile is hidden and stays disabled; on failure it is only re-enabled.
        If AutoCADAPI.ChangeKind(Tile.ID, realcate, realkind, Tile.Path, Tile.tag) Then
            Me.Dispatcher.Invoke(
                Sub()

                    Me.Visibility = Windows.Visibility.Collapsed
                    Me.IsEnabled = False

                End Sub)
        Else
            Me.Dispatcher.Invoke(
                Sub()

                    Me.IsEnabled = True

                End Sub)
        End If
    End Sub
    '上传
    Private PutInThread As Thread
    Public Sub PutIn()
        ' Uses the same guard as ChangKind: calls made while this tile's upload thread is alive
        ' are ignored.
        If PutInThread Is Nothing OrElse Not PutInThread.IsAlive Then
            Me.IsEnabled = False
            PutInThread = New Thread(New ThreadStart(AddressOf PutInThreadSub)) With {.IsBackground = True}
            PutInThread.Start()

        End If
    End Sub
    Friend Sub PutInThreadSub()

        ' PutInLock is Shared, so every tile waits here until no other tile's upload or edit is
        ' running; the test and the set are one atomic step, so two tiles cannot both pass. It is
        ' cleared in Finally, so a failed or throwing call still lets the next tile proceed.
        Do While Interlocked.CompareExchange(PutInLock, 1, 0) <> 0
            Thread.Sleep(50)
        Loop

        Try

            ' ID 0 marks an item that is not yet on the server, so it is uploaded with the
            ' category and kind taken from its folders. Any other ID is edited using Tile's own
            ' RealCategory and RealKind.
            If Tile.ID = 0 Then

                ' On success the tile is hidden; on failure TempTag is cleared so a later attempt
                ' starts without the pending tag.
                If AutoCADAPI.PutIn(Tile.Path, TempTag, Tile.VipFree, Tile.price, Tile.Trial, Tile.Info, RealCategory, RealKind, Tile.CompanyFree, Tile.DratenoStandard, Tile.Recommendstate) Then
                    Me.Dispatcher.Invoke(
                        Sub()
                            Me.Visibility = Windows.Visibility.Collapsed
                            Me.IsEnabled = False

                        End Sub)
                Else

                    Me.Dispatcher.Invoke(
                    Sub()
                        TempTag = ""
                        Me.IsEnabled = True
                    End Sub)
                End If
            Else
                ' After a successful edit the tile stays visible and is redrawn from Tile, keeping
                ' TempTag.
                If AutoCADAPI.EditIn(Tile.ID, Tile.RealCategory, Tile.RealKind, TempTag, Tile.VipFree, Tile.price, Tile.Trial, Tile.Info, Tile.CompanyFree, Tile.DratenoStandard, Tile.Recommendstate) Then
                    Me.Dispatcher.Invoke(
                            Sub()
                                Me.IsEnabled = True
                                Call UpdateDraw()
                            End Sub)

                Else
                    Me.Dispatcher.Invoke(
                    Sub()
                        TempTag = ""
                        Me.IsEnabled = True
                    End Sub)
                End If


            End If


        Catch ex As Exception
            ' An exception only re-enables the tile, and TempTag is kept, unlike in the failure
            ' branches above.
            Me.Dispatcher.Invoke(
                           Sub()

                               Me.IsEnabled = True

                           End Sub)
        Finally

            PutInLock = 0

        End Try
    End Sub
    Private DeleteThread As Thread
    '删除
    Public Sub Delete()
        ' Uses the same one-thread-per-tile guard; a successful delete hides the tile, and a false
        ' result or an exception re-enables it.
        If DeleteThread Is Nothing OrElse Not DeleteThread.IsAlive Then
            Me.IsEnabled = False
            DeleteThread = New Thread(New ThreadStart(AddressOf DeleteThreadSub)) With {.IsBackground = True}
            DeleteThread.Start()

        End If
    End Sub
    Friend Sub DeleteThreadSub()
        Try
            If AutoCADAPI.Delete(Tile.ID, Tile.Path) Then
                Me.Dispatcher.Invoke(
                    Sub()
                        Me.Visibility = Windows.Visibility.Collapsed
                        Me.IsEnabled = False
                    End Sub)
            Else
                Me.Dispatcher.Invoke(
                    Sub()

                        Me.IsEnabled = True

                    End Sub)
            End If
        Catch ex As Exception

            Me.Dispatcher.Invoke(
                           Sub()

                               Me.IsEnabled = True

                           End Sub)

        End Try
    End Sub



    '-----------------------handle---------------------------------------------
    Private Sub handleGrid_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles handleGrid.MouseEnter
        ' The insert overlay appears only outside UseRoot mode and only for items that have a
        ' server ID.
        If Not CommonConstant.UseRoot AndAlso Tile.ID <> 0 Then
            InsertImage.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub handleGrid_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles handleGrid.MouseLeave
        InsertImage.Visibility = Windows.Visibility.Collapsed
    End Sub
    ''' <summary>
    ''' Pairs a press on backborder with a release on handleGrid, HeaderLabel or CommentPanel, so a
    ''' press that began outside the tile and is released on it triggers nothing. The release
    ''' handlers that read it reset it.
    ''' </summary>
    Private ClickDown As Boolean = False
    Private Sub backborder_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles backborder.MouseLeftButtonDown
        ClickDown = True

    End Sub
    Private Sub handleGrid_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles handleGrid.MouseLeftButtonUp

        ' IsLoading stays true until DownloadAndInsert's callback clears it on the main window's
        ' dispatcher.
        If ClickDown AndAlso e.ClickCount = 1 AndAlso Not CommonConstant.UseRoot AndAlso Tile.ID <> 0 Then
            CommonConstant.MainForm.IsLoading = True
            AutoCADClass.DownloadAndInsert(Tile,
                                                                  Sub()
                                                                      CommonConstant.MainForm.Dispatcher.Invoke(
                                                                          Sub()

                                                                              CommonConstant.MainForm.IsLoading = False
                                                                          End Sub)
                                                                  End Sub)

        End If
        ClickDown = False
    End Sub
    Private Sub HeaderLabel_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles HeaderLabel.MouseLeftButtonUp, CommentPanel.MouseLeftButtonUp

        ' There is no UseRoot check here, so the detail dialog opens in both modes.
        If ClickDown AndAlso e.ClickCount = 1 Then
            If Tile.ID <> 0 Then
                Call ShowDetail()
            End If
        End If


    End Sub
    Private Sub ShowDetail()
        Dim detailform = New AutoCADDetail
        detailform.TagPresent.TagClass = TagClass
        detailform.Owner = CommonConstant.MainForm
        detailform.SetSize(CommonConstant.MainForm.RenderSize, CommonConstant.MainForm.WindowState = WindowState.Maximized)
        ' The dialog gets the whole TileList and the current Tile. ShowDialog then blocks this
        ' handler until the dialog closes.
        detailform.Load(TileList.ToArray, Tile)

        detailform.ShowDialog()

    End Sub

    Private Sub HeaderLabel_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles HeaderLabel.MouseEnter

        HeaderLabel.Foreground = FindResource("BlueBrush")

    End Sub

    Private Sub HeaderLabel_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles HeaderLabel.MouseLeave

        HeaderLabel.Foreground = FindResource("TitleForeground")

    End Sub

    Private Sub AutoCADTile_IsCheckedChanged(sender As AutoCADTile, IsChecked As Boolean) Handles Me.IsCheckedChanged
        If IsChecked Then
            ' Checked tiles get the blue border and the shadow effect; unchecking removes the
            ' effect entirely.
            backborder.BorderBrush = FindResource("BlueBrush")
            backborder.Effect = FindResource("AutoCADTileEffect")

        Else
            backborder.BorderBrush = FindResource("TextBorderColor")
            backborder.Effect = Nothing
        End If

    End Sub

    Private Sub backborder_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles backborder.MouseLeftButtonUp
        If Me.CanChecked Then
            ' Requiring ClickCount 1 keeps the second release of a double click from toggling the
            ' tile straight back.
            If e.ClickCount = 1 AndAlso CommonConstant.UseRoot Then
                IsChecked = Not IsChecked


            End If
        End If
        ClickDown = False
    End Sub
    '----------------------------------右键菜单部分---------------------------------------
    Private Sub comment_Click(sender As Object, e As RoutedEventArgs) Handles comment.Click
        Call ShowDetail()
    End Sub


    Private Sub collect_Click(sender As Object, e As RoutedEventArgs)
        Call ToggleFav()
    End Sub
    Private Sub removefavsub(id As Integer)
        ' Runs on a background thread. Fav and the button change only after the API confirms, and
        ' the button is re-enabled whatever the result.
        If AutoCADAPI.RemoveFav(id) Then
            Me.Dispatcher.Invoke(
                Sub()
                    Toast.Show(CommonConstant.MainForm, "取消收藏", Toast.Dock.bottom, New Thickness(200, 0, 0, 20))

                    favbutton.IsChecked = False
                    Tile.Fav = False


                End Sub)
        End If
        Me.Dispatcher.Invoke(
               Sub()
                   favbutton.IsEnabled = True
               End Sub)
    End Sub
    Private Sub collectsub(id As Integer)
        ' The same pattern as removefavsub, setting Fav to True only when AddFav succeeds.
        If AutoCADAPI.AddFav(id) Then
            Me.Dispatcher.Invoke(
                Sub()
                    Toast.Show(CommonConstant.MainForm, "收藏成功", Toast.Dock.bottom, New Thickness(200, 0, 0, 20))
                    favbutton.IsChecked = True
                    Tile.Fav = True

                End Sub)
        End If
        Me.Dispatcher.Invoke(
              Sub()
                  favbutton.IsEnabled = True
              End Sub)
    End Sub

    Friend Sub ToggleFav()
        If Tile.ID <> "0" Then
            ' The button stays disabled until the worker finishes, so a second click can't start
            ' an overlapping toggle.
            favbutton.IsEnabled = False
            If Tile.Fav Then
                Dim T = New Thread(AddressOf removefavsub) With {.IsBackground = True}
                T.Start(Tile.ID)

            Else
                Dim T = New Thread(AddressOf collectsub) With {.IsBackground = True}
                T.Start(Tile.ID)
            End If

        End If
    End Sub
    Private Sub favbutton_Click(sender As Object, e As RoutedEventArgs) Handles favbutton.Click
        ' The toggle button has already flipped itself on click; this puts it back to the stored
        ' state, and only the worker changes it after the server confirms.
        favbutton.IsChecked = Tile.Fav
        ' While UID is "-1" the button does nothing else, and the context menu's favourite item is
        ' disabled.
        If LoginInfo.UID <> "-1" Then
            Call ToggleFav()

        End If

    End Sub

    Private Sub ContextM_Opened(sender As Object, e As RoutedEventArgs) Handles ContextM.Opened
        If LoginInfo.UID = "-1" Then
            collect.IsEnabled = False
        Else
            collect.IsEnabled = True
            ' The menu text is worked out each time the menu opens, so it follows favourite
            ' changes made through the button.
            If Tile.Fav Then
                collect.Header = "取消收藏"
            Else
                collect.Header = "收藏"
            End If
        End If


    End Sub

    Private Sub share_Click(sender As Object, e As RoutedEventArgs) Handles share.Click
        Dim form As New ShareTokenForm()
        ' The share token is "A:" followed by the item's MD5 in upper case.
        form.SetToken("A:" & Tile.MD5.ToUpper)
        form.Owner = CommonConstant.MainForm
        form.ShowDialog()
    End Sub
End Class
