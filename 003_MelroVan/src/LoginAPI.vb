Imports System.Web

Public Class LoginAPI
    ''' <summary>
    ''' The signed-in account's company name, "" when it has none.
    ''' </summary>
    Public Shared Company As String = ""

    ''' <summary>
    ''' Signs in and fills LoginInfo and Company. The server answers
    ''' "uid|nickname|vip|company|company name" (nickname and company name url-encoded), or "0".
    ''' </summary>
    Public Shared Function Login(ByVal Name As String, ByVal Password As String) As Boolean
        Dim Answer = Http.Post(CommonConstant.ServerSite & "/MelroVan/API/Login.ashx", Http.Fields("name", Name, "password", Password))
        If Answer Is Nothing Then Return False
        Dim S = Answer.Split("|"c)
        If S.Length <> 5 Then Return False
        LoginInfo.UID = S(0)
        LoginInfo.NickName = HttpUtility.UrlDecode(S(1))
        LoginInfo.IsVIP = S(2) = "1"
        LoginInfo.IsCompany = S(3) = "1"
        Company = HttpUtility.UrlDecode(S(4))
        Return True
    End Function
End Class
