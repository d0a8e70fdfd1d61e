' Builds and shows a modal message window owned by a caller's window. The shared ShowDialog fills
' in the title and text, and lets SetStyle pick the icon and button captions for the chosen style.
' It then hides any buttons the caller turned off and blocks until a click sets DialogResult,
' which becomes the return value.
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Windows
Public Class MyMsgBox
    Public Enum MsgBoxStyle
        Question
        Info
        Warning
    End Enum
    ''' <param name="style">0 询问,1 表示提示 2 代表警告,默认询问</param>
    ''' <param name="button1">是否显示第一个按钮</param>
    ''' <param name="button2">是否显示第二个按钮</param>
    Public Overloads Shared Function ShowDialog(sender As Window, title As String, info As String, style As MsgBoxStyle, button1 As Boolean, button2 As Boolean) As Boolean
        ' Owner is set before showing, so the dialog stays tied to the caller's window.
        Dim msg As New MyMsgBox With {.Owner = sender, .Title = title}
        msg.info.Text = info
        msg.Tlabel.Content = title
        msg.SetStyle(style)
        ' Hiding runs after SetStyle, so a caller can still collapse a button the style left
        ' visible. The Info style collapses the cancel button even when button2 is True.
        If Not button1 Then
            msg.CommitButton.Visibility = Visibility.Collapsed
        End If
        If Not button2 Then
            msg.CancelButton.Visibility = Visibility.Collapsed
        End If
        ' The commit button yields True, and the cancel and close buttons yield False.
        Return msg.ShowDialog()
    End Function
    ''' <summary>
    ''' Each style maps to one icon and one set of captions: Question gives 是/否, Info gives only 确定
    ''' with no cancel button, and Warning gives 确定/取消.
    ''' </summary>
    Friend Sub SetStyle(Style As MsgBoxStyle)
        Dim picture As Bitmap = Nothing
        Select Case Style
            Case MsgBoxStyle.Question
                picture = My.Resources.question
                CommitButtonLabel.Content = "是"
                CancelButtonLabel.Content = "否"
            Case MsgBoxStyle.Info
                picture = My.Resources.info_sign
                CommitButtonLabel.Content = "确定"
                CancelButton.Visibility = Visibility.Collapsed
            Case MsgBoxStyle.Warning
                picture = My.Resources.warning
                CommitButtonLabel.Content = "确定"
                CancelButtonLabel.Content = "取消"
        End Select
        ' The WPF Image needs an ImageSource, so the GDI+ bitmap is re-encoded as PNG and loaded
        ' through a stream; the bitmap, fetched fresh each time, is then disposed.
        Dim image As MemoryStream = New MemoryStream()
        picture.Save(image, ImageFormat.Png)
        picture.Dispose()
        Dim bitmap As Media.Imaging.BitmapImage = New Media.Imaging.BitmapImage()
        bitmap.BeginInit()
        bitmap.StreamSource = image
        bitmap.EndInit()
        Me.Img.Source = bitmap
    End Sub

    Private Sub closebutton_Click(sender As Object, e As RoutedEventArgs)
        ' Setting DialogResult on a modal window closes it and makes ShowDialog return.
        DialogResult = False
    End Sub

    Private Sub CommitButton_Click(sender As Object, e As RoutedEventArgs) Handles CommitButton.Click
        DialogResult = True
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        DialogResult = False
    End Sub

    Private Sub TitleGrid_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles TitleGrid.MouseLeftButtonDown
        Try
            ' DragMove throws when the left button is not down. The empty catch drops that case,
            ' so a drag on the title bar never raises an error.
            DragMove()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MyMsgBox_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Func.ShowThis(Me)
    End Sub
End Class
