' Handles one tile in a WrapPanel of picture tiles. A tile starts as a placeholder (Temp True) and
' becomes a picture tile once a .jpg, picked by clicking the image, loads through Url. The tiles
' keep cover on a single picture tile: setting IsCover clears it on the other picture tiles, a
' loaded picture takes cover when no tile has it, and deleting a tile passes cover to the first
' remaining picture. Leaving the placeholder state attaches CMenu and raises Upgrade.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging

Partial Public Class RenderImageEditor
    Private IsCoverPropertyValue As Boolean = False
    Public Property IsCover As Boolean
        Get
            Return IsCoverPropertyValue
        End Get
        Set(value As Boolean)
            ' Only a real change runs, so clearing another tile that is already False stops at
            ' once and cannot recurse.
            If value <> IsCoverPropertyValue Then
                IsCoverPropertyValue = value
                Try
                    If value Then
                        ' Parent must be a WrapPanel whose children are all RenderImageEditor;
                        ' otherwise the cast throws into the catch, leaving the flag set but the
                        ' Cover overlay unchanged.
                        Dim pa As WrapPanel = Parent
                        For Each item As RenderImageEditor In pa.Children
                            ' Placeholder tiles and this tile are skipped.
                            If Not item.Temp AndAlso Not item.Equals(Me) Then
                                item.IsCover = False
                            End If
                        Next
                        Cover.Visibility = Visibility.Visible
                    Else
                        Cover.Visibility = Visibility.Hidden
                    End If
                Catch ex As Exception

                End Try
            End If
        End Set
    End Property
    Private UrlPropertyValue As String = ""
    Public Property Url As String
        Get
            Return UrlPropertyValue
        End Get
        Set(value As String)
            If UrlPropertyValue <> value Then
                ' The URL is stored only after the picture loads. On failure a placeholder tile
                ' reverts to the add placeholder with an empty URL and stays a placeholder; a
                ' picture tile keeps its picture and URL.
                Try
                    Image.Source = New BitmapImage(New Uri(value))
                    UrlPropertyValue = value
                    Try
                        ' If no tile is cover yet, the newly loaded picture takes it; this runs
                        ' while Temp may still be True.
                        If (CType(Parent, WrapPanel).Children.Cast(Of RenderImageEditor).Where(Function(EI As RenderImageEditor) EI.IsCover).ToArray.Count = 0) Then
                            IsCover = True
                        End If
                    Catch ex As Exception

                    End Try

                    ' Reached only after a successful load; on a tile that already shows a
                    ' picture, Temp is already False and nothing more happens.
                    Temp = False
                Catch ex As Exception
                    If Temp Then
                        Image.Source = New BitmapImage(New Uri("pack://application:,,,/MelroVan;component/Resources/add.png"))
                        UrlPropertyValue = ""
                    End If
                    MyMsgBox.ShowDialog(CommonConstant.MainForm, "无效文件", "你选择的图形文件无效，请重新选择", MyMsgBox.MsgBoxStyle.Warning, True, False)
                End Try
            End If

        End Set
    End Property
    Private TempPropertyValue As Boolean = True
    Public Property Temp As Boolean
        Get
            Return TempPropertyValue
        End Get
        Set(value As Boolean)
            If TempPropertyValue <> value Then
                TempPropertyValue = value
                If value = False Then
                    ' Placeholders get no context menu; it is attached once, when the tile first
                    ' becomes a picture.
                    MainGrid.ContextMenu = FindResource("CMenu")
                    ' Nothing in this class sets Temp back to True, so Upgrade fires at most once
                    ' per tile.
                    RaiseEvent Upgrade(Me)
                End If
            End If
        End Set
    End Property
    Public Event Upgrade(sender As RenderImageEditor)
    Private ImageDown As Boolean = False
    Private Sub deletebutton_Click(sender As Object, e As RoutedEventArgs) Handles deletebutton.Click
        Dim pa As WrapPanel = Parent
        ' Removing first keeps the deleted tile out of the candidates. Example: with A as cover,
        ' then B and C, deleting C leaves A as cover, and deleting A makes B the cover.
        pa.Children.Remove(Me)
        Dim Pictures() As RenderImageEditor = pa.Children.Cast(Of RenderImageEditor).Where(Function(EI As RenderImageEditor) Not EI.Temp).ToArray
        If Pictures.Count > 0 Then
            Pictures.First.IsCover = True
        End If
    End Sub
    Private Sub RenderImageEditor_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        ' Placeholders show no delete-button fade.
        If Not Temp Then
            Dim da As New Animation.DoubleAnimation
            da.Duration = New Duration(TimeSpan.FromMilliseconds(200))
            da.To = 0.6
            deletebutton.BeginAnimation(OpacityProperty, da)
        End If
    End Sub
    Private Sub RenderImageEditor_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        ' A press on the picture that is released elsewhere must not count for a later release.
        ImageDown = False
        If Not Temp Then
            Dim da As New Animation.DoubleAnimation
            da.Duration = New Duration(TimeSpan.FromMilliseconds(200))
            da.To = 0
            deletebutton.BeginAnimation(OpacityProperty, da)
        End If
    End Sub

    Private Sub Image_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Image.MouseLeftButtonDown
        ImageDown = True
    End Sub

    Private Sub Image_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Image.MouseLeftButtonUp
        ' A dialog opens only when both the press and the release happen on the image.
        If ImageDown Then
            Dim fd As New Forms.OpenFileDialog
            fd.Filter = "图形文件|*.jpg"
            If fd.ShowDialog = Forms.DialogResult.OK Then
                Url = fd.FileName
            End If
        End If
        ImageDown = False
    End Sub

    Private Sub SetCover_Click(sender As Object, e As RoutedEventArgs)
        ' Going through IsCover clears cover on the other picture tiles.
        IsCover = True
    End Sub
End Class
