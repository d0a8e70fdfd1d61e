' Modal window that shows a token string and copies it to the clipboard. SetToken fills the text
' box before the window is shown, and the commit handler copies the text and closes with True.
Imports System.Windows
Public Class ShareTokenForm
    Friend Sub SetToken(str As String)
        Token.Text = str
    End Sub
    Private Sub CommitButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' If the copy throws, the window stays open and a failure toast is shown instead.
            Clipboard.SetText(Token.Text)
            Toast.Show(CommonConstant.MainForm, "已经复制到剪贴板", Toast.Dock.bottom, New Thickness(200, 0, 0, 20))
            DialogResult = True
        Catch ex As Exception
            Toast.Show(CommonConstant.MainForm, "复制失败", Toast.Dock.bottom, New Thickness(200, 0, 0, 20))
        End Try
    End Sub

    Private Sub closebutton_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub
    Private Sub TitleGrid_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        Try
            DragMove()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub ShareTokenForm_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Func.ShowThis(Me)
    End Sub

End Class
