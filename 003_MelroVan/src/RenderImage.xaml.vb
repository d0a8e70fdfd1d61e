' Shows a picture loaded from a local file path and lets the user save a copy of that file.
' Setting LocalPath loads the image, and the download button copies the same path to a location
' picked in a save dialog. Success shows a toast and failure shows a warning box. Hovering over
' the border fades the button in to 0.6 opacity, and leaving fades it back to 0.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media.Imaging

Partial Public Class RenderImage
    Private LocalPathPropertyValue As String
    Public Property LocalPath As String
        Get
            Return LocalPathPropertyValue
        End Get
        Set(value As String)
            ' Assigning the same path again does nothing, so the image is not reloaded.
            If value <> LocalPathPropertyValue Then
                LocalPathPropertyValue = value
                ' Any exception from building the URI or bitmap leaves the former image shown,
                ' while LocalPath already returns the new value.
                Try
                    image.Source = New BitmapImage(New Uri(LocalPath))
                Catch ex As Exception

                End Try
            End If
        End Set
    End Property

    Private Sub DownButton_Click(sender As Object, e As RoutedEventArgs) Handles DownButton.Click
        Dim sf As New Forms.SaveFileDialog
        sf.Title = "选择保存位置"
        sf.RestoreDirectory = False
        sf.Filter = "图形文件|*.jpg"
        ' The dialog suggests the source file's own name.
        sf.FileName = IO.Path.GetFileName(LocalPath)
        If sf.ShowDialog = Forms.DialogResult.OK Then
            Try
                ' Overwrite is allowed, so a file already at the chosen path is replaced; a
                ' missing source throws and ends up in the warning box.
                IO.File.Copy(LocalPath, sf.FileName, True)
                Toast.Show(CommonConstant.MainForm, "保存完成", Toast.Dock.bottom, New Thickness(0, 0, 0, 70))
            Catch ex As Exception
                MyMsgBox.ShowDialog(CommonConstant.MainForm, "保存失败", ex.Message, MyMsgBox.MsgBoxStyle.Warning, True, False)
            End Try
        End If
    End Sub

    Private Sub MainBorder_MouseEnter(sender As Object, e As MouseEventArgs) Handles MainBorder.MouseEnter
        ' Only To is set, so each fade starts from the current opacity and a leave can take over
        ' from an unfinished enter.
        Dim da As New Animation.DoubleAnimation
        da.Duration = New Duration(TimeSpan.FromMilliseconds(200))
        da.To = 0.6
        DownButton.BeginAnimation(OpacityProperty, da)
    End Sub

    Private Sub MainBorder_MouseLeave(sender As Object, e As MouseEventArgs) Handles MainBorder.MouseLeave
        Dim da As New Animation.DoubleAnimation
        da.Duration = New Duration(TimeSpan.FromMilliseconds(200))
        da.To = 0
        DownButton.BeginAnimation(OpacityProperty, da)
    End Sub
End Class
