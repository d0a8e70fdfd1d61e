' Builds up to ten AutoCADTile controls from the given strings and lays them out as two rows of
' five, by index. Every tile shares this control's TileList and TagClass and cannot be checked.
Imports System.Windows.Controls

Public Class AutoCADWelcomeShow
    Dim TileList As New List(Of AutoCADTileClass)
    Friend TagClass As AutoCADTagClass = Nothing
    Friend Sub Load(CS As String())
        Me.Panel.Children.Clear()
        For i = 0 To Math.Min(9, CS.Count - 1)
            Dim Tile As New AutoCADTile(CS(i))
            Tile.TileList = TileList
            Tile.TagClass = TagClass
            Tile.CanChecked = False
            Tile.SetValue(Grid.RowProperty, i \ 5)
            Tile.SetValue(Grid.ColumnProperty, i Mod 5)
            TileList.Add(Tile.Tile)
            Me.Panel.Children.Add(Tile)
        Next
    End Sub
End Class
