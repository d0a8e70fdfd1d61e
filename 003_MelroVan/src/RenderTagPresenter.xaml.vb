' Shows a comma-separated string as a row of styled labels, one per non-empty item, replacing any
' labels shown before.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls

''' <summary>
''' Interaction logic for RenderTagPresenter.xaml
''' </summary>
Partial Public Class RenderTagPresenter
    Inherits System.Windows.Controls.UserControl

    Public Sub New()
        InitializeComponent()

    End Sub

#Region "方法"
    Public Sub Load(S As String)
        ' Clearing first makes each Load call replace the tags rather than append to them.
        WP.Children.Clear()
        Dim Ts() As String = S.Split(","c)
        For Each T As String In Ts
            ' Items left empty by doubled or trailing commas are skipped, so "a,,b," yields two
            ' labels.
            If T = "" Then Continue For
            Dim L As New Label With {.Content = T, .Style = FindResource("RadiusCornerLabel"), .Background = New SolidColorBrush(Colors.White), .BorderBrush = FindResource("TextBorderColor"), .Foreground = FindResource("TitleForeground"), .Margin = New Thickness(5, 0, 0, 0), .Padding = New Thickness(5)}
            WP.Children.Add(L)
        Next
    End Sub
#End Region

End Class
