''' <summary>
''' The tag row of AutoCADDetail. It is RenderTagPresenter, which shows tag names as labels, given the
''' names of an AutoCAD tile's tag ids: "3|7", as AutoCADTagSelecter writes them, shows the names of
''' tags 3 and 7 in TagClass.
''' </summary>
Public Class AutoCADTagPresent
    Inherits RenderTagPresenter

    Public Property TagClass As AutoCADTagClass = Nothing

    Public Shadows Sub Load(tag As String)
        Dim Names As New List(Of String)
        If TagClass IsNot Nothing Then
            For Each id As String In If(tag, "").Split({"|"}, StringSplitOptions.RemoveEmptyEntries)
                If IsNumeric(id) Then Names.Add(TagClass.GetTagNameById(CInt(id)))
            Next
        End If
        MyBase.Load(String.Join(",", Names))
    End Sub
End Class
