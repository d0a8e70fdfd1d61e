Imports System.Threading

''' <summary>
''' The main window: the AutoCAD library, the render library and the settings, with the sign-in
''' button. It is CommonConstant.MainForm.
''' </summary>
Public Class MainWindow
    Private IsLoadingPropertyValue As Boolean
    Private TagClass As AutoCADTagClass = Nothing

    ''' <summary>
    ''' Shows the busy overlay.
    ''' </summary>
    Public Property IsLoading As Boolean
        Get
            Return IsLoadingPropertyValue
        End Get
        Set(value As Boolean)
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

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        For Each Folder In {CommonConstant.CachePath, CommonConstant.RenderCachePath, CommonConstant.CADLayerPlanPath, CommonConstant.CADHandlePath}
            IO.Directory.CreateDirectory(Folder)
        Next
        AutoCADClass.InstallCADPlugin()
        IsLoading = True
        ' The first requests run off the UI thread; the controls are filled through the dispatcher.
        Dim th As New Thread(AddressOf LoadLibrarySub) With {.IsBackground = True}
        th.Start()
    End Sub

    Private Sub LoadLibrarySub()
        Dim Welcome = AutoCADAPI.GetWelcomeTiles()
        Dim Categories = AutoCADAPI.GetCategoryList()
        Dim Tags = AutoCADAPI.GetTagList()
        Dim Renders = RenderAPI.GetRenderList()
        Dispatcher.Invoke(Sub()
                              Dim KindDict As New Dictionary(Of String, String)
                              If Categories IsNot Nothing Then
                                  For Each Cate In Categories.Categoies
                                      For Each Kind In Cate.Kinds
                                          If Not KindDict.ContainsKey(Kind.ShowName) Then KindDict.Add(Kind.ShowName, Kind.RealName)
                                      Next
                                  Next
                              End If
                              KindSelecter.LoadKinds(KindDict)
                              TagClass = If(Tags, New AutoCADTagClass)
                              WelcomeShow.TagClass = TagClass
                              WelcomeShow.Load(Welcome)
                              TagSelecter.LoadTag(TagClass, "")
                              RenderWelcome.Load(Renders)
                              IsLoading = False
                              LoadTiles(1)
                          End Sub)
    End Sub

    ''' <summary>
    ''' Loads one page of tiles for the chosen kind and tags, and moves the pager to it.
    ''' </summary>
    Private Sub LoadTiles(Page As Integer)
        IsLoading = True
        Dim Kind As String = KindSelecter.SelectKind
        Dim Tags As String = TagSelecter.TagString
        Dim th As New Thread(Sub()
                                 Dim PageCount As Integer
                                 Dim Lines = AutoCADAPI.GetTileList(Kind, Tags, Page, PageCount)
                                 Dispatcher.Invoke(Sub() ShowTiles(Lines, Page, PageCount))
                             End Sub) With {.IsBackground = True}
        th.Start()
    End Sub

    Private Sub ShowTiles(Lines As String(), Page As Integer, PageCount As Integer)
        TilePanel.Children.Clear()
        ' The tiles of a page share one list, which the detail window pages through.
        Dim TileList As New List(Of AutoCADTileClass)
        For Each Line In Lines
            Dim Tile As New AutoCADTile(Line) With {.TileList = TileList, .TagClass = TagClass}
            TileList.Add(Tile.Tile)
            TilePanel.Children.Add(Tile)
        Next
        Pager.Count = Math.Max(1, PageCount)
        Pager.CurrentPage = Page
        IsLoading = False
    End Sub

    Private Sub KindSelecter_KindSelected(SelectKind As String) Handles KindSelecter.KindSelected
        LoadTiles(1)
    End Sub

    Private Sub TagSelecter_SelectChanged(tag As String) Handles TagSelecter.SelectChanged
        LoadTiles(1)
    End Sub

    Private Sub Pager_SelectPage(sender As Object, Page As Integer) Handles Pager.SelectPage
        LoadTiles(Page)
    End Sub

    Private Sub LoginButton_Click(sender As Object, e As RoutedEventArgs)
        ShowLoginForm()
    End Sub

    ''' <summary>
    ''' Asks for the account and the password and signs in; the callers read LoginInfo afterwards.
    ''' </summary>
    Public Sub ShowLoginForm()
        Dim NameForm As New GetString With {.Owner = Me, .Title = "账号"}
        If Not NameForm.ShowDialog().GetValueOrDefault Then Exit Sub
        Dim PasswordForm As New GetString With {.Owner = Me, .Title = "密码"}
        If Not PasswordForm.ShowDialog().GetValueOrDefault Then Exit Sub
        If LoginAPI.Login(NameForm.InputString, PasswordForm.InputString) Then
            CommonConstant.Company = LoginAPI.Company
            LoginButton.Content = LoginInfo.NickName
        Else
            MyMsgBox.ShowDialog(Me, "登录失败", "账号或密码错误，或者网络不可用。", MyMsgBox.MsgBoxStyle.Warning, True, False)
        End If
    End Sub

    ''' <summary>
    ''' Shows a writer's page over the content; User is New With {.id, .nickname}.
    ''' </summary>
    Public Sub ShowUserPage(User As Object)
        TempFrame.Content = New Page_UserHome With {.UserID = User.id, .UserNickname = User.nickname}
        TempFrame.Visibility = Visibility.Visible
    End Sub

    Public Sub CloseTempFrame()
        TempFrame.Visibility = Visibility.Collapsed
        TempFrame.Content = Nothing
    End Sub
End Class
