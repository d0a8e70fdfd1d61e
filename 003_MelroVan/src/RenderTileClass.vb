''' <summary>
''' One render set as the design server lists it, the record behind a RenderTile. The server's line
''' holds the fields below in order, separated by tabs; a line without a tab is a set not yet on the
''' server (ID 0) named by that line.
''' </summary>
Public Class RenderTileClass
    Public Property ID As Integer
    Public Property Header As String = ""
    Public Property RealCategory As String = ""
    ''' <summary>
    ''' Tag names joined by ",", as RenderTagPresenter shows them.
    ''' </summary>
    Public Property tag As String = ""
    Public Property Info As String = ""
    Public Property WriterID As Integer
    Public Property WriterName As String = ""
    Public Property UpdateDate As String = ""
    Public Property ClickTimes As Integer
    Public Property CommentCount As Integer
    Public Property VipFree As Boolean
    Public Property CompanyFree As Boolean
    Public Property price As Integer
    Public Property Trial As Boolean
    ''' <summary>
    ''' The set's share token.
    ''' </summary>
    Public Property Token As String = ""
    Public Property Fav As Boolean
    ''' <summary>
    ''' The RenderTile that shows this record. Held as Object so that this class loads without WPF.
    ''' </summary>
    Public Property AttachTileContorl As Object

    ''' <summary>
    ''' The cover, cached under the name RenderDetail.LoadImageSub gives the set's images.
    ''' </summary>
    Public ReadOnly Property LocalImagePath As String
        Get
            Return CacheFile("cover.jpg")
        End Get
    End Property

    ''' <summary>
    ''' Where the set's image of that lower-case file name is cached, as RenderDetail.LoadImageSub computes it.
    ''' </summary>
    Public Function CacheFile(ByVal Name As String) As String
        Return CommonConstant.RenderCachePath & "\" & MelroVan.MD5.CalStrMD5(ID & RealCategory & Name)
    End Function

    Public Shared Function Parse(ByVal Line As String) As RenderTileClass
        Dim Tile As New RenderTileClass
        Dim F() As String = Line.Split(vbTab)
        If F.Length < 16 Then
            Tile.Header = Line
            Return Tile
        End If
        Tile.ID = CInt(F(0))
        Tile.Header = F(1)
        Tile.RealCategory = F(2)
        Tile.tag = F(3)
        Tile.Info = F(4)
        Tile.WriterID = CInt(F(5))
        Tile.WriterName = F(6)
        Tile.UpdateDate = F(7)
        Tile.ClickTimes = CInt(F(8))
        Tile.CommentCount = CInt(F(9))
        Tile.VipFree = F(10) = "1"
        Tile.CompanyFree = F(11) = "1"
        Tile.price = CInt(F(12))
        Tile.Trial = F(13) = "1"
        Tile.Token = F(14)
        Tile.Fav = F(15) = "1"
        Return Tile
    End Function

    ''' <summary>
    ''' Redraws the attached tile from this record; call it on the tile's UI thread.
    ''' </summary>
    Public Sub Update()
        If AttachTileContorl IsNot Nothing Then CType(AttachTileContorl, RenderTile).UpdateDraw()
    End Sub
End Class
