' A feedback window: the user types feedback, a counter shows how many characters remain, and OK
' starts a background thread that collects account details, machine details and the typed contact
' and feedback, URL-encodes them, and posts them to the server's feedback endpoint. An HTTP OK
' reply whose body reads as 1 shows a success box and closes the window. Every other outcome,
' including exceptions, shows a failure box and hides the loading indicator. The worker thread
' reaches the controls only through the Dispatcher.
Imports System.Net
Imports System.IO
Imports System.Threading
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class FeedBackForm
    ''' <summary>
    ''' Built from the shared server site when the class is first used; PostSub posts every
    ''' submission here.
    ''' </summary>
    Public Shared Address As String = CommonConstant.ServerSite & "/MelroVan/API/Feedback.ashx"
    Private Sub closebutton_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub FeedBack_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Func.ShowThis(Me)
    End Sub

    Private Sub TitleGrid_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Try
            Me.DragMove()
        Catch ex As Exception

        End Try

    End Sub

    Private Sub Written_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' Shows the remaining characters, e.g. MaxLength 500 with 120 typed shows 380.
        Me.Space.Text = Me.Written.MaxLength - Me.Written.Text.Length
        ' Submitting stays disabled while the box is empty.
        Me.OKButton.IsEnabled = (Not Me.Written.Text = "")
    End Sub

    Private Sub OKButton_Click(sender As Object, e As RoutedEventArgs)
        ' The loading overlay stays up until PostSub either closes the window or collapses it on
        ' failure.
        Me.Loading.Visibility = Visibility.Visible
        ' The blocking HTTP call runs off the UI thread so the window stays responsive;
        ' IsBackground lets the process exit without waiting for it.
        Dim th As Thread = New Thread(AddressOf PostSub) With {
            .IsBackground = True
            }
        th.Start()
    End Sub

#Disable Warning BC42105 ' 函数并非到达所有代码路径上的“Return”语句
#Disable Warning BC42106 ' 函数返回值并非到达所有代码路径上的“Return”语句
    Private Sub PostSub()
        Try
            Dim pdict As New Dictionary(Of String, String)
            ' A UID of "-1" means nobody is logged in, so a single marker key with an empty value
            ' replaces the account fields.
            If LoginInfo.UID <> "-1" Then
                pdict.Add("微信昵称", HttpUtility.UrlEncode(LoginInfo.NickName))
                pdict.Add("用户ID", HttpUtility.UrlEncode(LoginInfo.UID))
                pdict.Add("会员权限", HttpUtility.UrlEncode(CStr(LoginInfo.IsVIP)))
                pdict.Add("企业权限", HttpUtility.UrlEncode(CStr(LoginInfo.IsCompany)))
                pdict.Add("企业名称", HttpUtility.UrlEncode(CommonConstant.Company))
            Else
                pdict.Add("未登录用户", "")
            End If
            pdict.Add("电脑名称", HttpUtility.UrlEncode(Environment.MachineName))
            pdict.Add("电脑用户", HttpUtility.UrlEncode(Environment.UserName))
            ' An 8-byte pointer means the process runs as 64-bit, which is reported as x64; this
            ' is the process's bitness, not necessarily the OS's.
            pdict.Add("系统平台", If(System.Runtime.InteropServices.Marshal.SizeOf(GetType(IntPtr)) = 8, "x64", "x86"))
            pdict.Add("系统版本", HttpUtility.UrlEncode(Environment.OSVersion.ToString))
            pdict.Add("企业服务器硬件码", HttpUtility.UrlEncode(CommonConstant.LocalServerSN))
            ' The text boxes belong to the UI thread, and Invoke blocks until the read finishes,
            ' so pdict is complete before the request is built.
            Me.Dispatcher.Invoke(Sub()
                                     pdict.Add("联系方式", HttpUtility.UrlEncode(Me.Cont.Text))
                                     pdict.Add("用户反馈", HttpUtility.UrlEncode(Me.Written.Text))
                                 End Sub
                                )
            Dim Req As HttpWebRequest = Nothing
            Dim Rsp As HttpWebResponse = Nothing
            Try
                Req = Http.GetPOSTWebRequest(Address, pdict)
                Rsp = CType(Req.GetResponse(), HttpWebResponse)
                If Rsp.StatusCode = HttpStatusCode.OK Then
                    ' The body is parsed as a number, and only 1 counts as accepted; a non-numeric
                    ' body makes CDbl throw, which leads to the failure message.
                    If CDbl(Http.GetResponseAsString(Rsp, System.Text.Encoding.UTF8)) = 1 Then
                        Me.Dispatcher.Invoke(Sub()
                                                 MyMsgBox.ShowDialog(Me, "提交成功", "谢谢你的反馈，我们会尽快处理您所提到的问题！", MyMsgBox.MsgBoxStyle.Info, True, False)
                                                 Me.Close()
                                             End Sub
                        )
                        ' Leaving here skips the failure message below, while Finally still
                        ' releases the request and response.
                        Exit Sub
                    End If
                End If
            Catch ex As Exception

            Finally
                If (Req IsNot Nothing) Then Req.Abort()
                If (Rsp IsNot Nothing) Then Rsp.Close()
            End Try
        Catch ex As Exception
        End Try
        ' This runs on a non-OK status, a body other than 1, or any exception, and hiding the
        ' overlay lets the user retry.
        Me.Dispatcher.Invoke(Sub()
                                 MyMsgBox.ShowDialog(Me, "提交失败", "由于某种原因，意见反馈失败，请稍后再试！", MyMsgBox.MsgBoxStyle.Info, True, False)
                                 Me.Loading.Visibility = Visibility.Collapsed
                             End Sub
        )
    End Sub
#Enable Warning BC42105 ' 函数并非到达所有代码路径上的“Return”语句
#Enable Warning BC42106 ' 函数返回值并非到达所有代码路径上的“Return”语句

End Class
