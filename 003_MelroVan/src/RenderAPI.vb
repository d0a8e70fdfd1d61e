''' <summary>
''' The design server's render set calls. Each runs on the caller's thread and returns False or an
''' empty list when the server fails to answer.
''' </summary>
Public Class RenderAPI
    Private Shared Function Api(ByVal Name As String) As String
        Return CommonConstant.ServerSite & "/MelroVan/API/Render/" & Name & ".ashx"
    End Function

    Public Shared Function AddFav(ByVal ID As Integer) As Boolean
        Return Http.Post(Api("AddFav"), Http.Fields("uid", LoginInfo.UID, "id", ID)) = "1"
    End Function

    Public Shared Function RemoveFav(ByVal ID As Integer) As Boolean
        Return Http.Post(Api("RemoveFav"), Http.Fields("uid", LoginInfo.UID, "id", ID)) = "1"
    End Function

    ''' <summary>
    ''' The addresses of the set's images, cover.jpg among them.
    ''' </summary>
    Public Shared Function GetImageList(ByVal RealCategory As String, ByVal ID As Integer) As String()
        Return Http.PostLines(Api("Images"), Http.Fields("category", RealCategory, "id", ID))
    End Function

    ''' <summary>
    ''' Saves one image of a set from its address; First marks the first image of a viewing, which
    ''' the server counts as a click on the set.
    ''' </summary>
    Public Shared Function GetImage(ByVal Url As String, ByVal First As Boolean, ByVal SavePath As String) As Boolean
        Return Http.PostToFile(Url, Http.Fields("first", First), SavePath)
    End Function

    ''' <summary>
    ''' Saves the set's cover to Tile.LocalImagePath.
    ''' </summary>
    Public Shared Function GetCover(ByVal Tile As RenderTileClass) As Boolean
        Return Http.PostToFile(Api("Cover"), Http.Fields("id", Tile.ID), Tile.LocalImagePath)
    End Function

    ''' <summary>
    ''' Publishes a set named Header in RealCategory; its images go in that set's folder on the server.
    ''' </summary>
    Public Shared Function PutIn(ByVal Header As String, ByVal Tag As String, ByVal VipFree As Boolean, ByVal Price As Integer, ByVal Trial As Boolean,
                                 ByVal Info As String, ByVal RealCategory As String, ByVal CompanyFree As Boolean) As Boolean
        Return Http.Post(Api("PutIn"), Http.Fields("uid", LoginInfo.UID, "name", Header, "category", RealCategory, "tag", Tag, "vip", VipFree,
                         "price", Price, "trial", Trial, "info", Info, "company", CompanyFree)) = "1"
    End Function

    Public Shared Function EditIn(ByVal ID As Integer, ByVal Tag As String, ByVal VipFree As Boolean, ByVal Price As Integer, ByVal Trial As Boolean,
                                  ByVal Info As String, ByVal CompanyFree As Boolean) As Boolean
        Return Http.Post(Api("EditIn"), Http.Fields("uid", LoginInfo.UID, "id", ID, "tag", Tag, "vip", VipFree, "price", Price, "trial", Trial,
                         "info", Info, "company", CompanyFree)) = "1"
    End Function

    Public Shared Function Delete(ByVal ID As Integer, ByVal Header As String, ByVal RealCategory As String) As Boolean
        Return Http.Post(Api("Delete"), Http.Fields("uid", LoginInfo.UID, "id", ID, "name", Header, "category", RealCategory)) = "1"
    End Function

    Public Shared Function ChangeCategory(ByVal ID As Integer, ByVal Header As String, ByVal RealCategory As String, ByVal NewCategory As String) As Boolean
        Return Http.Post(Api("ChangeCategory"), Http.Fields("uid", LoginInfo.UID, "id", ID, "name", Header, "category", RealCategory, "newcategory", NewCategory)) = "1"
    End Function

    ''' <summary>
    ''' Tile lines of every set, newest first, for RenderWelcomeControl.
    ''' </summary>
    Public Shared Function GetRenderList() As String()
        Return Http.PostLines(Api("List"), Http.Fields("uid", LoginInfo.UID, "writer", ""))
    End Function

    ''' <summary>
    ''' Tile lines of the sets that one user published, for RenderIssueControl.
    ''' </summary>
    Public Shared Function GetUserRenderList(ByVal UserID As String) As String()
        Return Http.PostLines(Api("List"), Http.Fields("uid", LoginInfo.UID, "writer", UserID))
    End Function
End Class
