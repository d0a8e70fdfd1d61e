' Lists tags as checkboxes and keeps TagString as the "|"-joined TagIDs of the checked ones,
' raising SelectChanged only when that string changes. LoadTag builds the boxes once, while the
' control is still disabled, and then enables it so later calls do nothing. Box toggles and the
' Clear button all route through the TagString setter.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media

Public Class AutoCADTagSelecter

    Dim CBList As New List(Of CheckBox)
    Dim TagString_Private As String = "" ''|分割
    Dim CheckPause As Boolean = False

    ''' <summary>
    ''' 重置标签
    ''' </summary>
    Friend Sub CLearTag()
        TagString_Private = ""
        For Each CB In CBList
            Panel.Children.Remove(CB)
        Next
        CBList.Clear()
    End Sub

    Public Property TagString As String
        Get
            Return TagString_Private
        End Get
        Set(ByVal value As String)
            If TagString_Private = value Then Exit Property
            TagString_Private = value
            RaiseEvent SelectChanged(value)
        End Set
    End Property

    Friend Sub LoadTag(ByVal TagDict As AutoCADTagClass, ByVal TagFilter As String)

        If IsEnabled = False Then
            ' The field is written directly rather than through TagString, so loading a filter
            ' raises no SelectChanged.
            TagString_Private = TagFilter
            Dim DefaultSelect() As String = TagFilter.Split({"|"}, StringSplitOptions.RemoveEmptyEntries)

            For Each CB In CBList
                Panel.Children.Remove(CB)
            Next
            CBList.Clear()

            Try
                For Each TagItem In TagDict.TagList
                    Dim NewCB As New CheckBox With {.Style = FindResource("CheckBoxButton"), .Background = New SolidColorBrush(Colors.White), .BorderBrush = FindResource("TextBorderColor"),
            .Foreground = FindResource("TitleForeground"), .Content = TagItem.TagName, .Tag = TagItem, .Margin = New Thickness(3)}
                    ' Handlers are attached only after this, so pre-checking fires nothing; a
                    ' filter "3|7" checks the tags whose TagID string is "3" or "7".
                    NewCB.IsChecked = DefaultSelect.Contains(TagItem.TagID.ToString)
                    ' Inserting before the last child keeps whatever element sits last in Panel at
                    ' the end of the row.
                    Panel.Children.Insert(Panel.Children.Count - 1, NewCB)
                    CBList.Add(NewCB)
                    AddHandler NewCB.Checked, AddressOf Checked
                    AddHandler NewCB.Unchecked, AddressOf Checked
                Next
            Catch ex As Exception

            End Try

            IsEnabled = True
        End If

    End Sub

    Private Sub Clear_Click(sender As Object, e As RoutedEventArgs) Handles Clear.Click
        ' This suppresses Checked while the boxes are unchecked one by one, so SelectChanged is
        ' raised at most once, by the assignment below, instead of once per box.
        CheckPause = True
        For Each CB In CBList
            CB.IsChecked = False
        Next
        CheckPause = False
        TagString = ""
    End Sub

    Private Sub Checked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If CheckPause = True Then Exit Sub
        TagString = GetTag()
    End Sub

    Public Function GetTag() As String

        Dim TagList As New List(Of String)

        For Each CB In CBList
            If CB.IsChecked Then
                TagList.Add(CType(CB.Tag, AutoCADTagClass.Tag).TagID)
            End If
        Next
        Return String.Join("|", TagList.ToArray)
    End Function

    Public Event SelectChanged(ByVal tag As String)

End Class
