Imports System.Web

''' <summary>
''' Comments on a drawing or a render set, by its ID.
''' </summary>
Public Class CommentAPI
    ''' <summary>
    ''' The file's comments, oldest first; an empty list when the call fails. Each server line is
    ''' "id|uid|date|nickname|text" with nickname and text url-encoded.
    ''' </summary>
    Public Shared Function GetCommentList(ByVal FileID As Integer) As List(Of CommentClass)
        Dim Result As New List(Of CommentClass)
        For Each Line In Http.PostLines(CommonConstant.ServerSite & "/MelroVan/API/Comments.ashx", Http.Fields("id", FileID))
            Dim S = Line.Split("|"c)
            Result.Add(New CommentClass With {.ID = CInt(S(0)), .uid = CInt(S(1)), .Date = S(2), .nickName = HttpUtility.UrlDecode(S(3)),
                                              .Comment = HttpUtility.UrlDecode(S(4)), .FileID = FileID})
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Posts a comment as the signed-in user.
    ''' </summary>
    Public Shared Function AddComment(ByVal FileID As Integer, ByVal Text As String) As Boolean
        Return Http.Post(CommonConstant.ServerSite & "/MelroVan/API/AddComment.ashx", Http.Fields("uid", LoginInfo.UID, "id", FileID, "text", Text)) = "1"
    End Function
End Class
