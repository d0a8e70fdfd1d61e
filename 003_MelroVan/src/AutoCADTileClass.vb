''' <summary>
''' One drawing as the design server lists it, the record behind an AutoCADTile. The server's line
''' holds the fields below in order, separated by tabs; a line without a tab is a bare local drawing
''' path, which gives a tile with ID 0 that AutoCADTile.PutIn uploads.
''' </summary>
Public Class AutoCADTileClass
    Public Enum RecommendstateEnum
        normal
        recommend
        Tobedestryed
    End Enum

    Public Property ID As Integer
    Public Property Header As String = ""
    ''' <summary>
    ''' On the server "Category\Kind\name.dwg"; for an ID 0 tile the local drawing's full path.
    ''' </summary>
    Public Property Path As String = ""
    ''' <summary>
    ''' Tag ids joined by "|", as AutoCADTagSelecter writes them, e.g. "3|7".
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
    Public Property DratenoStandard As Boolean
    Public Property Recommendstate As RecommendstateEnum = RecommendstateEnum.normal
    Public Property price As Integer
    Public Property Trial As Boolean
    ''' <summary>
    ''' The MD5 of the drawing file, which is also its share token.
    ''' </summary>
    Public Property MD5 As String = ""
    Public Property Fav As Boolean
    Public Property RealCategory As String = ""
    Public Property RealKind As String = ""
    ''' <summary>
    ''' The AutoCADTile that shows this record. Held as Object so that this class loads without WPF.
    ''' </summary>
    Public Property AttachTileContorl As Object

    Public ReadOnly Property LocalImagePath As String
        Get
            Return IO.Path.Combine(CommonConstant.CachePath, "AutoCAD", MD5 & ".png")
        End Get
    End Property

    ''' <summary>
    ''' Where DownLoading saves the drawing; a local tile's own file.
    ''' </summary>
    Public ReadOnly Property LocalFilePath As String
        Get
            If ID = 0 Then Return Path
            Return IO.Path.Combine(CommonConstant.CachePath, "AutoCAD", MD5 & IO.Path.GetExtension(Path))
        End Get
    End Property

    Public Shared Function Parse(ByVal Line As String) As AutoCADTileClass
        Dim Tile As New AutoCADTileClass
        Dim F() As String = Line.Split(vbTab)
        If F.Length < 18 Then
            Tile.Path = Line
            Tile.Header = IO.Path.GetFileNameWithoutExtension(Line)
            Return Tile
        End If
        Tile.ID = CInt(F(0))
        Tile.Header = F(1)
        Tile.Path = F(2)
        Tile.tag = F(3)
        Tile.Info = F(4)
        Tile.WriterID = CInt(F(5))
        Tile.WriterName = F(6)
        Tile.UpdateDate = F(7)
        Tile.ClickTimes = CInt(F(8))
        Tile.CommentCount = CInt(F(9))
        Tile.VipFree = F(10) = "1"
        Tile.CompanyFree = F(11) = "1"
        Tile.DratenoStandard = F(12) = "1"
        Tile.Recommendstate = CInt(F(13))
        Tile.price = CInt(F(14))
        Tile.Trial = F(15) = "1"
        Tile.MD5 = F(16)
        Tile.Fav = F(17) = "1"
        ' The path's folders are the category and the kind: "Cat\Kind\a.dwg".
        Dim Parts = Tile.Path.Split({"\"c, "/"c})
        If Parts.Length >= 3 Then
            Tile.RealCategory = Parts(Parts.Length - 3)
            Tile.RealKind = Parts(Parts.Length - 2)
        End If
        Return Tile
    End Function

    ''' <summary>
    ''' Redraws the attached tile from this record; call it on the tile's UI thread.
    ''' </summary>
    Public Sub Update()
        If AttachTileContorl IsNot Nothing Then CType(AttachTileContorl, AutoCADTile).UpdateDraw()
    End Sub
End Class
