''' <summary>
''' The signed-in account. UID stays "-1" while nobody is signed in; LoginAPI.Login fills it.
''' </summary>
Public Class LoginInfo
    Public Shared UID As String = "-1"
    Public Shared NickName As String = ""
    Public Shared IsVIP As Boolean = False
    Public Shared IsCompany As Boolean = False
End Class
