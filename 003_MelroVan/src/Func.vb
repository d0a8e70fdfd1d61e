''' <summary>
''' Small helpers that the windows call.
''' </summary>
Public Class Func
    ''' <summary>
    ''' Brings a window that has just loaded to the front and gives it focus.
    ''' </summary>
    Public Shared Sub ShowThis(w As Window)
        w.Activate()
    End Sub

    ''' <summary>
    ''' The address of a user's avatar on the design server.
    ''' </summary>
    Public Shared Function UserAvatarUrl(id As String) As String
        Return CommonConstant.ServerSite & "/MelroVan/API/Avatar.ashx?id=" & Uri.EscapeDataString(id)
    End Function
End Class
