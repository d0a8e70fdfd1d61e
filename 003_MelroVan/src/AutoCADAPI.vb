''' <summary>
''' The design server's drawing calls. Each runs on the caller's thread and returns False, Nothing or
''' an empty list when the server fails to answer.
''' </summary>
Public Class AutoCADAPI
    Private Shared Function Api(ByVal Name As String) As String
        Return CommonConstant.ServerSite & "/MelroVan/API/AutoCAD/" & Name & ".ashx"
    End Function

    Public Shared Function AddFav(ByVal ID As Integer) As Boolean
        Return Http.Post(Api("AddFav"), Http.Fields("uid", LoginInfo.UID, "id", ID)) = "1"
    End Function

    Public Shared Function RemoveFav(ByVal ID As Integer) As Boolean
        Return Http.Post(Api("RemoveFav"), Http.Fields("uid", LoginInfo.UID, "id", ID)) = "1"
    End Function

    ''' <summary>
    ''' Saves the drawing to Tile.LocalFilePath.
    ''' </summary>
    Public Shared Function DownLoading(ByVal Tile As AutoCADTileClass) As Boolean
        Return Http.PostToFile(Api("Download"), Http.Fields("uid", LoginInfo.UID, "id", Tile.ID), Tile.LocalFilePath)
    End Function

    ''' <summary>
    ''' Saves the thumbnail to Tile.LocalImagePath.
    ''' </summary>
    Public Shared Function GetImage(ByVal Tile As AutoCADTileClass) As Boolean
        Return Http.PostToFile(Api("Image"), Http.Fields("id", Tile.ID), Tile.LocalImagePath)
    End Function

    ''' <summary>
    ''' Uploads a local drawing into RealCategory\RealKind.
    ''' </summary>
    Public Shared Function PutIn(ByVal Path As String, ByVal Tag As String, ByVal VipFree As Boolean, ByVal Price As Integer, ByVal Trial As Boolean, ByVal Info As String,
                                 ByVal RealCategory As String, ByVal RealKind As String, ByVal CompanyFree As Boolean, ByVal DratenoStandard As Boolean,
                                 ByVal Recommendstate As AutoCADTileClass.RecommendstateEnum) As Boolean
        Return Http.Upload(Api("PutIn"), Http.Fields("uid", LoginInfo.UID, "name", IO.Path.GetFileName(Path), "category", RealCategory, "kind", RealKind, "tag", Tag,
                           "vip", VipFree, "price", Price, "trial", Trial, "info", Info, "company", CompanyFree, "standard", DratenoStandard,
                           "recommend", CInt(Recommendstate)), Path) = "1"
    End Function

    Public Shared Function EditIn(ByVal ID As Integer, ByVal RealCategory As String, ByVal RealKind As String, ByVal Tag As String, ByVal VipFree As Boolean,
                                  ByVal Price As Integer, ByVal Trial As Boolean, ByVal Info As String, ByVal CompanyFree As Boolean, ByVal DratenoStandard As Boolean,
                                  ByVal Recommendstate As AutoCADTileClass.RecommendstateEnum) As Boolean
        Return Http.Post(Api("EditIn"), Http.Fields("uid", LoginInfo.UID, "id", ID, "category", RealCategory, "kind", RealKind, "tag", Tag,
                         "vip", VipFree, "price", Price, "trial", Trial, "info", Info, "company", CompanyFree, "standard", DratenoStandard,
                         "recommend", CInt(Recommendstate))) = "1"
    End Function

    Public Shared Function Delete(ByVal ID As Integer, ByVal Path As String) As Boolean
        Return Http.Post(Api("Delete"), Http.Fields("uid", LoginInfo.UID, "id", ID, "path", Path)) = "1"
    End Function

    ''' <summary>
    ''' Moves the drawing at Path into RealCategory\RealKind.
    ''' </summary>
    Public Shared Function ChangeKind(ByVal ID As Integer, ByVal RealCategory As String, ByVal RealKind As String, ByVal Path As String, ByVal Tag As String) As Boolean
        Return Http.Post(Api("ChangeKind"), Http.Fields("uid", LoginInfo.UID, "id", ID, "category", RealCategory, "kind", RealKind, "path", Path, "tag", Tag)) = "1"
    End Function

    ''' <summary>
    ''' The categories with their kinds; Nothing when the call fails.
    ''' </summary>
    Public Shared Function GetCategoryList() As AutoCADCategoryClass
        Dim Answer = Http.Post(Api("Categories"), Http.Fields())
        If Answer Is Nothing Then Return Nothing
        Dim Result As New AutoCADCategoryClass
        ' Each line is "category|kind".
        For Each Line In Answer.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim S = Line.Split("|"c)
            Dim Cate = Result.Categoies.FirstOrDefault(Function(C) C.RealName = S(0))
            If Cate Is Nothing Then
                Cate = New AutoCADCategoryClass.Category With {.ShowName = S(0), .RealName = S(0)}
                Result.Categoies.Add(Cate)
            End If
            Cate.Kinds.Add(New AutoCADCategoryClass.Kind With {.ShowName = S(1), .RealName = S(1)})
        Next
        Return Result
    End Function

    ''' <summary>
    ''' The tags; Nothing when the call fails.
    ''' </summary>
    Public Shared Function GetTagList() As AutoCADTagClass
        Dim Answer = Http.Post(Api("Tags"), Http.Fields())
        If Answer Is Nothing Then Return Nothing
        Dim Result As New AutoCADTagClass
        ' Each line is "id|name".
        For Each Line In Answer.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim S = Line.Split("|"c)
            Result.TagList.Add(New AutoCADTagClass.Tag With {.TagID = CInt(S(0)), .TagName = S(1)})
        Next
        Return Result
    End Function

    ''' <summary>
    ''' One page (from 1) of tile lines for AutoCADTile. Kind is a kind's RealName, or "" or "*" for
    ''' all; Tags is "3|7" for the tiles that carry every one of those tag ids, "" for no filter.
    ''' PageCount gets the number of pages, 0 when the call fails.
    ''' </summary>
    Public Shared Function GetTileList(ByVal Kind As String, ByVal Tags As String, ByVal Page As Integer, ByRef PageCount As Integer) As String()
        PageCount = 0
        Dim Lines = Http.PostLines(Api("List"), Http.Fields("uid", LoginInfo.UID, "kind", If(Kind = "*", "", Kind), "tags", Tags, "page", Page))
        If Lines.Length = 0 Then Return Lines
        ' The first line is the page count.
        PageCount = CInt(Lines(0))
        Return Lines.Skip(1).ToArray()
    End Function

    ''' <summary>
    ''' The first tiles for AutoCADWelcomeShow: the first page of all drawings, recommended ones first.
    ''' </summary>
    Public Shared Function GetWelcomeTiles() As String()
        Return GetTileList("", "", 1, 0)
    End Function

    ''' <summary>
    ''' One page (from 1) of online layer plans, "id|title|info|writer|writerId" each; empty past the
    ''' last page or when the call fails.
    ''' </summary>
    Public Shared Function GetLayerPlanList(ByVal Page As Integer) As List(Of String)
        Return Http.PostLines(Api("LayerPlans"), Http.Fields("page", Page)).ToList()
    End Function

    ''' <summary>
    ''' Saves an online layer plan's file to SavePath.
    ''' </summary>
    Public Shared Function GetLayerPlanFile(ByVal ID As String, ByVal SavePath As String) As Boolean
        Return Http.PostToFile(Api("LayerPlan"), Http.Fields("id", ID), SavePath)
    End Function
End Class
