Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' The comments of one AutoCAD tile or render set, as AutoCADDetail and RenderDetail show them, and
''' the box that posts a new one. The list comes from CommentAPI on a worker thread.
''' </summary>
Public Class AutoCADCommentControl
    Private FileID As Integer = 0

    Private CanCommentPropertyValue As Boolean = True
    ''' <summary>
    ''' False disables the box and its button, as RenderDetail does for a set the user may not see.
    ''' </summary>
    Public Property CanComment As Boolean
        Get
            Return CanCommentPropertyValue
        End Get
        Set(value As Boolean)
            CanCommentPropertyValue = value
            CommentPanel.IsEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Shows the comments of file id; the list of a file that is paged away from before it arrives
    ''' is dropped.
    ''' </summary>
    Public Sub Load(id As Integer)
        FileID = id
        CommentList.ItemsSource = Nothing
        StateLabel.Content = "正在加载评论..."
        StateLabel.Visibility = Visibility.Visible
        Dim T As New Thread(Sub() LoadSub(id))
        T.IsBackground = True
        T.Start()
    End Sub

    Private Sub LoadSub(id As Integer)
        Dim Comments As List(Of CommentClass) = Nothing
        Try
            Comments = CommentAPI.GetCommentList(id)
        Catch ex As Exception
        End Try
        Dispatcher.Invoke(Sub()
                              If id <> FileID Then Exit Sub
                              If Comments Is Nothing Then
                                  StateLabel.Content = "评论加载失败"
                              ElseIf Comments.Count = 0 Then
                                  StateLabel.Content = "暂无评论"
                              Else
                                  StateLabel.Visibility = Visibility.Collapsed
                                  CommentList.ItemsSource = Comments
                              End If
                          End Sub)
    End Sub

    ''' <summary>
    ''' Inside RenderDetail's own scrolling the list has all the height it needs and never scrolls; the
    ''' wheel then goes on to the host, which a ScrollViewer would otherwise keep.
    ''' </summary>
    Private Sub ListViewer_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs) Handles ListViewer.PreviewMouseWheel
        If ListViewer.ScrollableHeight > 0 Then Exit Sub
        e.Handled = True
        Me.RaiseEvent(New MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta) With {.RoutedEvent = MouseWheelEvent})
    End Sub

    Private Sub CommentBox_TextChanged(sender As Object, e As TextChangedEventArgs) Handles CommentBox.TextChanged
        SendButton.IsEnabled = CommentBox.Text.Trim <> ""
    End Sub

    Private Sub SendButton_Click(sender As Object, e As RoutedEventArgs) Handles SendButton.Click
        Dim id As Integer = FileID
        Dim Text As String = CommentBox.Text.Trim
        ' Disabled until the post ends, so one click posts once.
        CommentPanel.IsEnabled = False
        Dim T As New Thread(Sub() SendSub(id, Text))
        T.IsBackground = True
        T.Start()
    End Sub

    ''' <summary>
    ''' A posted comment shows when the list is loaded again; a failed one stays in the box.
    ''' </summary>
    Private Sub SendSub(id As Integer, Text As String)
        Dim Done As Boolean = CommentAPI.AddComment(id, Text)
        Dispatcher.Invoke(Sub()
                              CommentPanel.IsEnabled = CanComment
                              If Done Then
                                  CommentBox.Text = ""
                                  If id = FileID Then Load(id)
                              Else
                                  Toast.Show(Window.GetWindow(Me), "评论失败，请检查登录状态后再试", Toast.Dock.bottom, New Thickness(0, 0, 0, 70))
                              End If
                          End Sub)
    End Sub
End Class
