' A dialog that asks for one string. Each edit copies the text into InputString and enables commit
' only when the text is non-empty and not in illegalStr, compared case-insensitively. Commit or
' close sets DialogResult, which ends ShowDialog with True or False, and callers read InputString
' afterwards.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class GetString
    ''' <summary>
    ''' Empty by default, so until a caller fills it only empty input blocks commit.
    ''' </summary>
    Friend illegalStr() As String = {}
    Friend Property InputString As String = ""
    Private Sub Commit(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = True
    End Sub

    Private Sub closebutton_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
    End Sub

    Private Sub TextB_TextChanged(sender As Object, e As TextChangedEventArgs)
        Me.InputString = Me.TextB.Text
        ' For example, with illegalStr {"Temp"}, typing "TEMP" disables commit.
        Me.CommitButton.IsEnabled = (Me.InputString <> "" AndAlso Not illegalStr.Contains(InputString, New CustormComparer))
    End Sub

    Private Class CustormComparer
        Inherits EqualityComparer(Of String)
        Overloads Overrides Function Equals(x As String, y As String) As Boolean
            ' Lowercasing both sides makes the match ignore case.
            Return (x.ToLower = y.ToLower)
        End Function

        Overloads Overrides Function GetHashCode(obj As String) As Integer
            Return obj.GetHashCode
        End Function
    End Class

    Private Sub TitleGrid_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Me.DragMove()
    End Sub

    Private Sub GetString_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Func.ShowThis(Me)
        ' Focusing the box lets the user type at once.
        Me.TextB.Focus()
    End Sub
End Class
