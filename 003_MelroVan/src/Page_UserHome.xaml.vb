' WPF page that holds a user's ID and nickname, pushes each changed value into its child controls,
' and has a close button that asks the main form to close its temporary frame.
Imports System.Windows
Public Class Page_UserHome
    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub

    Dim UserIDPropertyValue As String = ""
    Public Property UserID As String
        Get
            Return UserIDPropertyValue
        End Get
        Set(ByVal value As String)
            ' The early exit means Issue.UserID is only reassigned on a real change, and assigning
            ' "" to the initial value does nothing.
            If value = UserIDPropertyValue Then Exit Property
            UserIDPropertyValue = value
            Issue.UserID = value
        End Set
    End Property

    Dim UserNicknamePropertyValue As String
    Public Property UserNickname As String
        Get
            Return UserNicknamePropertyValue
        End Get
        Set(ByVal value As String)
            ' VB string comparison treats Nothing as equal to "", so assigning "" to the unset
            ' nickname leaves uername untouched.
            If value = UserNicknamePropertyValue Then Exit Property
            UserNicknamePropertyValue = value
            uername.Text = value
        End Set
    End Property

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs) Handles CloseButton.Click
        CommonConstant.MainForm.CloseTempFrame()
    End Sub
End Class
