' Shows up to six start-page tiles from the given strings in a three-column grid, and registers
' each tile's inner object in the shared TileList.
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Public Class RenderWelcomeControl
    Private TileList As New List(Of RenderTileClass)

    Friend Sub Load(CS() As String)
        Panel.Children.Clear()
        ' Math.Min caps the index at 5, so at most six tiles fit in two rows; for example, index 4
        ' lands at row 1, column 1.
        For Ind = 0 To Math.Min(5, CS.Count - 1)
            Dim NewTile As New RenderTile(CS(Ind)) With {.TileList = TileList, .CanChecked = False, .CanJump = True}
            NewTile.SetValue(Grid.RowProperty, Ind \ 3)
            NewTile.SetValue(Grid.ColumnProperty, Ind Mod 3)
            TileList.Add(NewTile.Tile)
            Me.Panel.Children.Add(NewTile)
        Next
    End Sub
End Class
