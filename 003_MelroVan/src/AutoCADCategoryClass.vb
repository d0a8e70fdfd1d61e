''' <summary>
''' Holds a two-level catalogue of categories and their kinds, each pairing a display name with a
''' real name.
''' </summary>
Public Class AutoCADCategoryClass
    Public Property Categoies As New List(Of Category)
    Public Class Category
        Public Property ShowName As String
        Public Property RealName As String
        Public Property Kinds As New List(Of Kind)

    End Class
    Public Class Kind
        Public Property ShowName As String
        Public Property RealName As String
    End Class
End Class
