' Builds a row of radio buttons: one "全部分类" button tagged "*" and one per dictionary key, tagged
' with that key's value. Checking a button stores its tag in SelectKind and raises KindSelected
' with it.
Imports System.Windows
Imports System.Windows.Controls

Public Class AutoCADKindSelecter

    Public Property SelectKind As String = "*"
    Public Event KindSelected(ByVal SelectKind As String)

    Public Sub LoadKinds(ByVal KindDict As Dictionary(Of String, String))

        Dim cButton As New RadioButton With {
            .Style = FindResource("CheckedButton"), .Margin = New Thickness(2), .Foreground = FindResource("TitleForeground"),
            .BorderBrush = FindResource("TextBorderColor"), .Content = "全部分类", .Tag = "*"}
        Panel.Children.Add(cButton)
        ' IsChecked is set before the handler is attached, so this default selection raises no
        ' KindSelected and SelectKind keeps its initial "*".
        cButton.IsChecked = True
        AddHandler cButton.Checked, AddressOf Checked

        For Each Kind In KindDict.Keys
            cButton = New RadioButton With {
            .Style = FindResource("CheckedButton"), .Margin = New Thickness(2), .Foreground = FindResource("TitleForeground"),
            .BorderBrush = FindResource("TextBorderColor"), .Content = Kind, .Tag = KindDict(Kind)}
            Panel.Children.Add(cButton)
            AddHandler cButton.Checked, AddressOf Checked
        Next

        IsEnabled = True

    End Sub

    Private Sub Checked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SelectKind = sender.tag
        RaiseEvent KindSelected(SelectKind)
    End Sub

End Class
