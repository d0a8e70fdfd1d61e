''' <summary>
''' Holds one comment: its text, date as a string, author id and nickname, like flag and count, and
''' owning file id.
''' </summary>
Public Class CommentClass
    Public Enum CommentStyle
        AutoCAD
        Render
        Skechup
    End Enum
    Public Property ID As Integer
    Public Property Comment As String
    Public Property [Date] As String
    Public Property uid As Integer
    Public Property nickName As String
    Public Property liked As Boolean
    Public Property AllLiked As Integer
    Public Property FileID As Integer
End Class
