Imports System.Threading

''' <summary>
''' Fetching the images of render sets into the render cache.
''' </summary>
Public Class RenderClass
    ''' <summary>
    ''' Saves one image of the set, from its address Line, to the RenderCachePath file that
    ''' RenderDetail.LoadImageSub computes, then calls Callback; it runs on the caller's thread. The
    ''' first image is always fetched (the server counts it as a view of the set); the others come
    ''' from the cache when they are there.
    ''' </summary>
    Public Shared Sub GetImage(ByVal Tile As RenderTileClass, ByVal Line As String, ByVal First As Boolean, ByVal Callback As Action)
        Dim Name As String = IO.Path.GetFileName(Line).ToLower
        Dim TilePath As String = Tile.CacheFile(Name)
        If First OrElse Not IO.File.Exists(TilePath) Then RenderAPI.GetImage(Line, First, TilePath)
        Callback()
    End Sub

    ''' <summary>
    ''' Fetches the set's cover to Tile.LocalImagePath on a background thread, unless it is cached,
    ''' then calls Callback on that thread.
    ''' </summary>
    Public Shared Sub GetSnapImage(ByVal Tile As RenderTileClass, ByVal Callback As Action)
        Dim T As New Thread(Sub()
                                If Tile.ID <> 0 AndAlso Not IO.File.Exists(Tile.LocalImagePath) Then RenderAPI.GetCover(Tile)
                                Callback()
                            End Sub) With {.IsBackground = True}
        T.Start()
    End Sub
End Class
