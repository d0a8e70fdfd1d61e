Imports System.Threading
Imports System.Windows

''' <summary>
''' The render sets that one user published, on that user's Page_UserHome. The list comes from
''' RenderAPI on a worker thread; the signed-in user may delete the sets on their own page.
''' </summary>
Public Class RenderIssueControl
    Private TileList As New List(Of RenderTileClass)

    Private UserIDPropertyValue As String = ""
    Public Property UserID As String
        Get
            Return UserIDPropertyValue
        End Get
        Set(value As String)
            UserIDPropertyValue = value
            Panel.Children.Clear()
            TileList = New List(Of RenderTileClass)
            StateLabel.Content = "正在加载..."
            StateLabel.Visibility = Visibility.Visible
            Dim T As New Thread(Sub() LoadSub(value))
            T.IsBackground = True
            T.Start()
        End Set
    End Property

    ''' <summary>
    ''' The list of a user who is no longer shown when it arrives is dropped.
    ''' </summary>
    Private Sub LoadSub(ID As String)
        Dim Lines As String() = RenderAPI.GetUserRenderList(ID)
        Dispatcher.Invoke(Sub()
                              If ID <> UserID Then Exit Sub
                              For Each Line In Lines
                                  ' The writer link would open this same page again.
                                  Dim NewTile As New RenderTile(Line) With {.TileList = TileList, .CanChecked = False, .CanJump = False,
                                                                            .CanDelete = (ID = LoginInfo.UID)}
                                  TileList.Add(NewTile.Tile)
                                  Panel.Children.Add(NewTile)
                              Next
                              If Lines.Length = 0 Then
                                  StateLabel.Content = "暂无发布的套图"
                              Else
                                  StateLabel.Visibility = Visibility.Hidden
                              End If
                          End Sub)
    End Sub
End Class
