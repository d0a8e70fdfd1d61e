''' <summary>
''' Keeps ID-and-name tag records and returns the first name whose ID matches, or an empty string
''' when no record matches.
''' </summary>
Public Class AutoCADTagClass
    Property TagList As New List(Of Tag)
    Class Tag
        Property TagID As Integer
        Property TagName As String
    End Class

    Public Function GetTagNameById(ByVal id As Integer) As String
        For Each m In TagList
            If m.TagID = id Then Return m.TagName
        Next
        Return ""
    End Function

End Class
