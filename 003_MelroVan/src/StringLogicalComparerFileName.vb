''' <summary>
''' Orders file paths by their file names as the shell does, digits as numbers ("2" before "10").
''' Order 1 sorts ascending, -1 descending.
''' </summary>
Public Class StringLogicalComparerFileName
    Implements IComparer(Of String)

    Private ReadOnly Order As Integer

    Public Sub New(order As Integer)
        Me.Order = order
    End Sub

    Public Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare
        Return Order * WinAPI.StrCmpLogicalW(IO.Path.GetFileName(x), IO.Path.GetFileName(y))
    End Function
End Class
