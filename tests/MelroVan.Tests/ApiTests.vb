Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' MelroVan's server jobs, through its API classes, against the design server stand-in.
''' </summary>
Public Class ApiTests
    Implements IClassFixture(Of DesignServerFixture)

    Private ReadOnly Fixture As DesignServerFixture

    ''' <summary>
    ''' xUnit builds a new ApiTests for each test but passes the one shared fixture, so accounts,
    ''' favourites and comments left by one test are still there for the next. Each test therefore
    ''' starts by pointing ServerSite back at the fixture, because the silent-server test leaves it
    ''' pointing elsewhere. It also signs in as "ann", which puts back a real UID after a test sets
    ''' it to "-1". The server's Login reads only the name, so any password passes.
    ''' </summary>
    Public Sub New(ByVal Fixture As DesignServerFixture)
        Me.Fixture = Fixture
        CommonConstant.ServerSite = Fixture.Site
        Assert.True(LoginAPI.Login("ann", "any password"))
    End Sub

    ''' <summary>
    ''' Parses page 1 of the tile list into tiles. The page count the call reports is not kept,
    ''' since a literal sits where the count variable goes.
    ''' </summary>
    Private Shared Function Tiles(Optional ByVal Kind As String = "", Optional ByVal Tags As String = "") As List(Of AutoCADTileClass)
        Return AutoCADAPI.GetTileList(Kind, Tags, 1, 0).Select(Function(L) AutoCADTileClass.Parse(L)).ToList()
    End Function

    ''' <summary>
    ''' Single throws unless exactly one tile on page 1 has this header, so each fixture drawing
    ''' needs a unique name and all of them must fit on one page.
    ''' </summary>
    Private Shared Function Tile(ByVal Header As String) As AutoCADTileClass
        Return Tiles().Single(Function(T) T.Header = Header)
    End Function

    Private Shared Function RenderSet(ByVal Header As String) As RenderTileClass
        Return RenderAPI.GetRenderList().Select(Function(L) RenderTileClass.Parse(L)).Single(Function(T) T.Header = Header)
    End Function

    ''' <summary>
    ''' Turns a job that reports completion through a callback into a blocking call. The job is
    ''' handed an action that sets the event, and the test fails if that action is not called within
    ''' 10000 ms.
    ''' </summary>
    Private Shared Sub Wait(ByVal Job As Action(Of Action))
        Dim Done As New ManualResetEvent(False)
        Job(Sub() Done.Set())
        Assert.True(Done.WaitOne(10000))
    End Sub

    <Fact>
    Public Sub SignInFillsLoginInfoUnpaidUntilTheAccountSaysOtherwise()
        ' The server sends the name back URL-encoded, so getting "张三" back proves that non-ASCII
        ' names are decoded.
        Assert.True(LoginAPI.Login("张三", ""))
        Assert.Equal("张三", LoginInfo.NickName)
        ' "-1" marks no account; FavouriteAddedAndRemoved sets it to check that a call is refused.
        Assert.NotEqual("-1", LoginInfo.UID)
        Assert.False(LoginInfo.IsVIP OrElse LoginInfo.IsCompany)
        ' This calls the in-process server directly. Users() merges the Paid entry into each
        ' account it reads, so the second sign-in comes back as "1|1|Acme". Only this UID becomes
        ' paid, so "ann" stays unpaid for the VIP download check.
        Fixture.Server.SetPaid(LoginInfo.UID, True, True, "Acme")
        Assert.True(LoginAPI.Login("张三", ""))
        Assert.True(LoginInfo.IsVIP AndAlso LoginInfo.IsCompany)
        Assert.Equal("Acme", LoginAPI.Company)
    End Sub

    <Fact>
    Public Sub FavouriteAddedAndRemoved()
        Dim Bed = Tile("bed")
        ' SetFav drops any equal "uid|id" line before adding one, so adding twice leaves a single
        ' favourite.
        Assert.True(AutoCADAPI.AddFav(Bed.ID))
        Assert.True(Tile("bed").Fav)
        Assert.True(AutoCADAPI.RemoveFav(Bed.ID))
        Assert.False(Tile("bed").Fav)
        ' Render sets use the same favs.txt and the same run of IDs as drawings.
        Assert.True(RenderAPI.AddFav(RenderSet("Sunny").ID))
        Assert.True(RenderSet("Sunny").Fav)
        Assert.True(RenderAPI.RemoveFav(RenderSet("Sunny").ID))
        Assert.False(RenderSet("Sunny").Fav)
        ' The server gives UIDs from 1 upward, so "-1" matches no account, User returns Nothing,
        ' and SetFav answers "0".
        LoginInfo.UID = "-1"
        Assert.False(AutoCADAPI.AddFav(Bed.ID))
    End Sub

    <Fact>
    Public Sub DrawingDownloadedToLocalFilePathAndThumbnailLoaded()
        ' Points CADHandlePath at a path inside the fixture's folder that the fixture never
        ' creates.
        CommonConstant.CADHandlePath = Path.Combine(Fixture.Data, "NoAutoCAD")
        Dim Bed = Tile("bed")
        Wait(Sub(Done) AutoCADClass.DownloadAndInsert(Bed, Done))
        ' The fixture wrote "drawing Beds\Single\bed" into bed.dwg, so this text proves the local
        ' file holds the server's bytes.
        Assert.Equal("drawing Beds\Single\bed", File.ReadAllText(Bed.LocalFilePath))
        ' Bed was read before the download, so the fresh tile should show one more click.
        Assert.Equal(Bed.ClickTimes + 1, Tile("bed").ClickTimes)
        Wait(Sub(Done) AutoCADClass.LoadImage(Bed, Done))
        Assert.Equal("thumbnail Beds\Single\bed", File.ReadAllText(Bed.LocalImagePath))
        ' The server keeps a VIP drawing from an unpaid account.
        Assert.False(AutoCADAPI.DownLoading(Tile("vip")))
    End Sub

    <Fact>
    Public Sub PageOfTilesFilteredByKindAndTag()
        ' Both kinds come from the fixture's Beds\Single and Beds\Double folders, and the expected
        ' list is in name order.
        Assert.Equal({"Double", "Single"}, AutoCADAPI.GetCategoryList().Categoies.Single(Function(C) C.RealName = "Beds").Kinds.Select(Function(K) K.RealName))
        ' tags.txt holds "3|Wood" and "7|Metal", so ID 7 gives "Metal".
        Assert.Equal("Metal", AutoCADAPI.GetTagList().GetTagNameById(7))
        Dim Count As Integer
        ' Kind Single with tag 3 matches bed (3|7) and vip (3). Cot carries only 7, and king is a
        ' Double. Both matches fit on one page, so Count is 1.
        Dim Page = AutoCADAPI.GetTileList("Single", "3", 1, Count).Select(Function(L) AutoCADTileClass.Parse(L)).ToList()
        Assert.Equal(1, Count)
        Assert.Equal({"bed", "vip"}, Page.Select(Function(T) T.Header).OrderBy(Function(H) H))
        Assert.All(Page, Sub(T) Assert.Equal("Beds", T.RealCategory))
        ' Only bed's record carries both 3 and 7. Cot has only 7, and king and vip have only 3, so
        ' a drawing must carry every tag asked for.
        Assert.Equal({"bed"}, Tiles("*", "3|7").Select(Function(T) T.Header))
        ' The recommended drawing leads the welcome tiles.
        Assert.Equal("bed", AutoCADTileClass.Parse(AutoCADAPI.GetWelcomeTiles().First()).Header)
        ' Both Single matches are on page 1, so page 2 is empty.
        Assert.Empty(AutoCADAPI.GetTileList("Single", "", 2, Count))
    End Sub

    <Fact>
    Public Sub LayerPlanPagesEndInAnEmptyPage()
        ' Twelve plans fill page 1 with ten. Each line of page 2 reads "id|file name|comment
        ' text|writer|writerid", taken from the plan's XML.
        Assert.Equal(10, AutoCADAPI.GetLayerPlanList(1).Count)
        Assert.Equal({"11|Plan11|plan 11|ann|4", "12|Plan12|plan 12|ann|4"}, AutoCADAPI.GetLayerPlanList(2))
        Assert.Empty(AutoCADAPI.GetLayerPlanList(3))
        ' The copy is saved under the fixture's folder, so Dispose deletes it.
        Dim Saved As String = Path.Combine(Fixture.Data, "plans", "Plan11.xml")
        Assert.True(AutoCADAPI.GetLayerPlanFile("11", Saved))
        Assert.Contains("plan 11", File.ReadAllText(Saved))
    End Sub

    <Fact>
    Public Sub FeedbackPostedAsFeedBackFormPostsItIsAnswered1()
        Dim pdict As New Dictionary(Of String, String)
        ' The values are URL-encoded before posting. The server's ParseQueryString decodes the
        ' form body, so the "&" and "=" in the text stay inside one field instead of splitting it.
        pdict.Add("用户ID", WebUtility.UrlEncode(LoginInfo.UID))
        pdict.Add("用户反馈", WebUtility.UrlEncode("Tiles & kinds = 好"))
        Dim Req = Http.GetPOSTWebRequest(CommonConstant.ServerSite & "/MelroVan/API/Feedback.ashx", pdict)
        Using Rsp As HttpWebResponse = Req.GetResponse()
            ' The server answers the text "1", which is read as a number here.
            Assert.Equal(1, CDbl(Http.GetResponseAsString(Rsp, Text.Encoding.UTF8)))
        End Using
        ' Single holds only while this is the one test that posts feedback into the shared folder.
        Assert.Contains("用户反馈: Tiles & kinds = 好", File.ReadAllText(Directory.GetFiles(Path.Combine(Fixture.Data, "feedback")).Single()))
    End Sub

    <Fact>
    Public Sub CommentPostedAndListed()
        Dim Cot = Tile("cot")
        ' The text holds "|" and a line break, both separators in comments.txt. The server stores
        ' the text URL-encoded, so the line still splits into six fields.
        Assert.True(CommentAPI.AddComment(Cot.ID, "Sturdy | light" & vbLf & "cot"))
        Dim Posted = CommentAPI.GetCommentList(Cot.ID).Single()
        Assert.Equal("Sturdy | light" & vbLf & "cot", Posted.Comment)
        ' The nickname comes from the signed-in account's name, not from anything in the request.
        Assert.Equal("ann", Posted.nickName)
        Assert.Equal(1, Tile("cot").CommentCount)
    End Sub

    <Fact>
    Public Sub BannersListedWithTheirImagesOnTheServer()
        Dim Banner = MarqueeAPI.GetMarquee().Single()
        Assert.Equal("https://news.example/", Banner.Arg)
        ' Host is the request's authority, which is the fixture's Site. Uri.EscapeDataString turns
        ' the space in "spring sale.png" into %20.
        Assert.Equal(Fixture.Site & "/MelroVan/Files/Marquee/spring%20sale.png", Banner.ImagePath)
    End Sub

    <Fact>
    Public Sub DrawingUploadedEditedMovedAndDeleted()
        Dim Local As String = Path.Combine(Fixture.Data, "upload", "Tables", "Round", "oak.dwg")
        Directory.CreateDirectory(Path.GetDirectoryName(Local))
        File.WriteAllText(Local, "oak")
        ' A tile parsed from a local path has ID 0 until the server lists it.
        Dim NewTile = AutoCADTileClass.Parse(Local)
        Assert.Equal(0, NewTile.ID)
        Assert.True(AutoCADAPI.PutIn(NewTile.Path, "3", False, 0, False, "An oak table", "Tables", "Round", False, True, AutoCADTileClass.RecommendstateEnum.normal))
        ' A second upload of the same path is refused.
        Assert.False(AutoCADAPI.PutIn(NewTile.Path, "3", False, 0, False, "Again", "Tables", "Round", False, True, AutoCADTileClass.RecommendstateEnum.normal))
        Dim Oak = Tile("oak")
        ' The server's path is relative to its AutoCAD folder and keeps the category and kind
        ' folders.
        Assert.Equal("Tables\Round\oak.dwg", Oak.Path)
        Assert.Equal("An oak table", Oak.Info)
        Assert.Equal("ann", Oak.WriterName)
        Assert.True(AutoCADAPI.EditIn(Oak.ID, Oak.RealCategory, Oak.RealKind, "7", True, 5, True, "Oiled oak", False, True, AutoCADTileClass.RecommendstateEnum.Tobedestryed))
        Oak = Tile("oak")
        Assert.True(Oak.VipFree)
        Assert.Equal(AutoCADTileClass.RecommendstateEnum.Tobedestryed, Oak.Recommendstate)
        Assert.Equal("Oiled oak", Oak.Info)
        Assert.True(AutoCADAPI.ChangeKind(Oak.ID, "Tables", "Square", Oak.Path, Oak.tag))
        Assert.Equal("Square", Tile("oak").RealKind)
        Assert.True(AutoCADAPI.Delete(Oak.ID, Oak.Path))
        Assert.DoesNotContain(Tiles(), Function(T) T.Header = "oak")
        ' Deleting again fails because the ID is gone.
        Assert.False(AutoCADAPI.Delete(Oak.ID, Oak.Path))
    End Sub

    <Fact>
    Public Sub RenderImagesSavedWhereRenderDetailLooks()
        Dim Sunny = RenderSet("Sunny")
        Dim Lines = RenderAPI.GetImageList(Sunny.RealCategory, Sunny.ID)
        ' The two image lines come back in file-name order.
        Assert.Equal({"a.jpg", "cover.jpg"}, Lines.Select(Function(L) IO.Path.GetFileName(L)))
        ' The server counts a view of a set when one of its images is fetched with first=1, which
        ' is what the ClickTimes check below expects.
        Wait(Sub(Done) RenderClass.GetImage(Sunny, Lines(0), True, Done))
        ' The cache file is named by the MD5 of ID, category and file name; for Sunny in Living
        ' that is ID & "Living" & "a.jpg".
        Assert.Equal("image a", File.ReadAllText(CommonConstant.RenderCachePath & "\" & MD5.CalStrMD5(Sunny.ID & Sunny.RealCategory & "a.jpg")))
        Assert.Equal(Sunny.ClickTimes + 1, RenderSet("Sunny").ClickTimes)
        Wait(Sub(Done) RenderClass.GetSnapImage(Sunny, Done))
        Assert.Equal("cover", File.ReadAllText(Sunny.LocalImagePath))
    End Sub

    <Fact>
    Public Sub RenderSetPublishedEditedMovedAndDeleted()
        Assert.True(RenderAPI.PutIn("Loft", "Modern,Bright", False, 0, False, "A loft", "Living", False))
        ' Sunny came from the fixture, not from ann, so ann's only render set is the one just
        ' published.
        Dim Loft = RenderTileClass.Parse(RenderAPI.GetUserRenderList(LoginInfo.UID).Single())
        Assert.Equal("Modern,Bright", Loft.tag)
        Assert.True(RenderAPI.EditIn(Loft.ID, "Modern", True, 3, False, "A big loft", False))
        Assert.True(RenderSet("Loft").VipFree)
        Assert.True(RenderAPI.ChangeCategory(Loft.ID, Loft.Header, Loft.RealCategory, "Kitchen"))
        Assert.Equal("Kitchen", RenderSet("Loft").RealCategory)
        Assert.True(RenderAPI.Delete(Loft.ID, Loft.Header, "Kitchen"))
        Assert.Empty(RenderAPI.GetUserRenderList(LoginInfo.UID))
    End Sub

    <Fact>
    Public Sub PluginInstalledAndUninstalledForEachAutoCADRelease()
        ' A release key made only for this test, created under the current user.
        Dim Product As String = "Software\Autodesk\AutoCAD\R99.0\ACAD-9999:409"
        Registry.CurrentUser.CreateSubKey(Product).Dispose()
        Try
            AutoCADClass.InstallCADPlugin()
            Using App = Registry.CurrentUser.OpenSubKey(Product & "\Applications\SyteTro")
                Assert.EndsWith("SyteTro.dll", CStr(App.GetValue("LOADER")))
                Assert.Equal(2, App.GetValue("LOADCTRLS"))
                Assert.Equal(1, App.GetValue("MANAGED"))
            End Using
            AutoCADClass.UnInstallCADPlugin()
            ' Uninstalling removes only the Applications\SyteTro key; the release key stays.
            Assert.Null(Registry.CurrentUser.OpenSubKey(Product & "\Applications\SyteTro"))
            Assert.NotNull(Registry.CurrentUser.OpenSubKey(Product))
        Finally
            ' False means no error if the tree is already gone.
            Registry.CurrentUser.DeleteSubKeyTree("Software\Autodesk\AutoCAD\R99.0", False)
        End Try
    End Sub

    <Fact>
    Public Sub ServerThatDoesNotAnswerGivesWhatCallersTestFor()
        ' Port 0 gets a free port. The listener accepts connections but never answers, so every
        ' call waits out Http.Timeout.
        Dim Silent As New TcpListener(IPAddress.Loopback, 0)
        Silent.Start()
        ' Http.Timeout is shared by every test, so it is saved here and put back in Finally.
        Dim Timeout As Integer = Http.Timeout
        Try
            CommonConstant.ServerSite = "http://127.0.0.1:" & CType(Silent.LocalEndpoint, IPEndPoint).Port
            Http.Timeout = 500
            ' Starting Count at 5 proves that a failed call writes 0 back.
            Dim Count As Integer = 5
            Assert.Empty(AutoCADAPI.GetTileList("", "", 1, Count))
            Assert.Equal(0, Count)
            Assert.Null(AutoCADAPI.GetCategoryList())
            Assert.Empty(AutoCADAPI.GetLayerPlanList(1))
            Assert.False(AutoCADAPI.AddFav(1))
            ' The tile is built by hand because a silent server lists none.
            Assert.False(AutoCADAPI.DownLoading(New AutoCADTileClass With {.ID = 9, .MD5 = "silent", .Path = "a.dwg"}))
            Assert.Empty(MarqueeAPI.GetMarquee())
            Assert.Empty(CommentAPI.GetCommentList(1))
            ' ServerSite stays pointed at the dead port after this test; the next test's
            ' constructor puts it back.
            Assert.False(LoginAPI.Login("ann", ""))
        Finally
            Http.Timeout = Timeout
            Silent.Stop()
        End Try
    End Sub
End Class
