' A WPF paging bar that holds a page count, a display limit and the current page, and rebuilds a
' row of numbered buttons in PagerPanel whenever any of those values changes. Each property setter
' raises its own changed event, and the handlers in this class answer each of those events by
' calling UpdatePager. UpdatePager picks a layout by comparing Count with MaxDisplay. Clicking a
' page button, Prev or Next never changes CurrentPage itself; it only raises SelectPage with the
' wanted page, so the host must handle SelectPage and set CurrentPage for the bar to move.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Partial Public Class DataPager


    ''' <summary>
    ''' The changed events fire only when a setter receives a different value, so setting the same
    ''' value again does not rebuild the buttons.
    ''' </summary>
    Public Event CountChanged(sender As Object, NewCount As Integer)
    Public Event CurrentPageChanged(sender As Object, NewPage As Integer)
    Public Event MaxDiaplayCountChanged(sender As Object, MaxCount As Integer)
    ''' <summary>
    ''' Carries the page the user asked for through a number button, Prev or Next; the old page
    ''' stays highlighted until a handler sets CurrentPage.
    ''' </summary>
    Public Event SelectPage(sender As Object, Page As Integer)

    ''' <summary>
    ''' Backing fields, read through the properties. CurrentPage stays 0 until it is first set,
    ''' which is outside the 1 to Count range the layouts are built for.
    ''' </summary>
    Dim CountPropertyValue As Integer = 1
    Dim MaxDisplayPropertyValue As Integer = 15
    Dim CurrentPagePropertyValue As Integer = 0

    Public Property Count As Integer
        Get
            Return CountPropertyValue
        End Get
        Set(value As Integer)
            If value <> CountPropertyValue Then
                CountPropertyValue = value
                RaiseEvent CountChanged(Me, CountPropertyValue)
            End If
        End Set
    End Property

    Public Property MaxDisplay As Integer
        Get
            Return MaxDisplayPropertyValue
        End Get
        Set(value As Integer)
            If value <> MaxDisplayPropertyValue Then
                MaxDisplayPropertyValue = value
                RaiseEvent MaxDiaplayCountChanged(Me, MaxDisplayPropertyValue)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Values above Count are cut down to the Count of that moment, so Count should be set before
    ''' CurrentPage. For example, with Count 10, setting 12 stores 10 and raises CurrentPageChanged
    ''' only if the page was not already 10.
    ''' </summary>
    Public Property CurrentPage As Integer
        Get
            Return CurrentPagePropertyValue
        End Get
        Set(value As Integer)
            If value > Count Then value = Count
            If value <> CurrentPagePropertyValue Then
                CurrentPagePropertyValue = value
                RaiseEvent CurrentPageChanged(Me, CurrentPagePropertyValue)
            End If
        End Set
    End Property

    Private Sub DataPager_CurrentPageChanged(sender As Object, NewPage As Integer) Handles Me.CurrentPageChanged
        UpdatePager()
    End Sub

    ''' <summary>
    ''' Discards every button and builds the row again, so no button or Click handler carries over
    ''' from the previous layout. The current page gets a disabled BlueBrush button with no handler,
    ''' and each "…" button is disabled too, so only other page numbers reach N_Click. With
    ''' MaxDisplay 15 and CurrentPage within 1 to Count, each layout shows at most 15 buttons,
    ''' ellipses included.
    ''' </summary>
    Public Sub UpdatePager()
        PagerPanel.Children.Clear()

        Dim N As Button
        ' When the list is short enough, every page is shown; for example, Count 5 with
        ' CurrentPage 3 gives 1, 2, [3], 4, 5.
        If Count <= MaxDisplay Then
            For i = 1 To CurrentPage - 1
                ' FindResource throws if a key is not found in the resources within reach of this
                ' control.
                N = New Button With {.Content = i, .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("TitleForeground")}
                AddHandler N.Click, AddressOf N_Click
                PagerPanel.Children.Add(N)
            Next
            N = New Button With {.Content = CurrentPage, .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("BlueBrush"), .IsEnabled = False}
            PagerPanel.Children.Add(N)
            For i = CurrentPage + 1 To Count
                N = New Button With {.Content = i, .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("TitleForeground")}
                AddHandler N.Click, AddressOf N_Click
                PagerPanel.Children.Add(N)
            Next
        ElseIf Count - MaxDisplay = 1 Then
            ' Here there is exactly one page too many, so a single ellipsis hides two pages at one
            ' end. Count / 2 is floating division; with Count 16, pages up to 8 show 1 to 13, …,
            ' 16, which hides 14 and 15.
            If CurrentPage <= Count / 2 Then
                For i = 1 To CurrentPage - 1
                    N = New Button With {.Content = i, .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("TitleForeground")}
                    AddHandler N.Click, AddressOf N_Click
                    PagerPanel.Children.Add(N)
                Next
                N = New Button With {.Content = CurrentPage, .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("BlueBrush"), .IsEnabled = False}
                PagerPanel.Children.Add(N)
                ' The run stops at MaxDisplay - 2 so that it, the ellipsis and the last page add
                ' up to MaxDisplay buttons; if CurrentPage is already MaxDisplay - 2, the loop
                ' runs zero times.
                For i = CurrentPage + 1 To MaxDisplay - 2
                    N = New Button With {.Content = i, .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("TitleForeground")}
                    AddHandler N.Click, AddressOf N_Click
                    PagerPanel.Children.Add(N)
                Next
                N = New Button With {.Content = "…", .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("TitleForeground"), .IsEnabled = False}
                PagerPanel.Children.Add(N)
                N = New Button With {.Content = Count, .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("TitleForeground")}
                AddHandler N.Click, AddressOf N_Click
                PagerPanel.Children.Add(N)
            Else
                ' Mirror layout for the back half: first page, ellipsis, then Count - MaxDisplay +
                ' 3 through Count. With Count 16 and MaxDisplay 15 that run is 4 to 16, which
                ' hides 2 and 3 and again makes 15 buttons.
                N = New Button With {.Content = 1, .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("TitleForeground")}
                AddHandler N.Click, AddressOf N_Click
                PagerPanel.Children.Add(N)
                N = New Button With {.Content = "…", .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("TitleForeground"), .IsEnabled = False}
                PagerPanel.Children.Add(N)
                For i = Count - MaxDisplay + 3 To CurrentPage - 1
                    N = New Button With {.Content = i, .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("TitleForeground")}
                    AddHandler N.Click, AddressOf N_Click
                    PagerPanel.Children.Add(N)
                Next
                N = New Button With {.Content = CurrentPage, .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("BlueBrush"), .IsEnabled = False}
                PagerPanel.Children.Add(N)
                For i = CurrentPage + 1 To Count
                    N = New Button With {.Content = i, .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("TitleForeground")}
                    AddHandler N.Click, AddressOf N_Click
                    PagerPanel.Children.Add(N)
                Next
            End If
        Else
            ' The cutoff of 7 pages from either end is fixed and does not follow MaxDisplay. With
            ' MaxDisplay 15 it keeps the middle run below off page 2 and page Count - 1, so each
            ' ellipsis stands for at least one page and no page shows twice.
            If CurrentPage <= 7 Then
                ' Near the start, the same shape as the front-half layout is used. With MaxDisplay
                ' 15 and Count 40, CurrentPage 5 shows 1 to 13, …, 40.
                For i = 1 To CurrentPage - 1
                    N = New Button With {.Content = i, .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("TitleForeground")}
                    AddHandler N.Click, AddressOf N_Click
                    PagerPanel.Children.Add(N)
                Next
                N = New Button With {.Content = CurrentPage, .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("BlueBrush"), .IsEnabled = False}
                PagerPanel.Children.Add(N)
                For i = CurrentPage + 1 To MaxDisplay - 2
                    N = New Button With {.Content = i, .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("TitleForeground")}
                    AddHandler N.Click, AddressOf N_Click
                    PagerPanel.Children.Add(N)
                Next
                N = New Button With {.Content = "…", .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("TitleForeground"), .IsEnabled = False}
                PagerPanel.Children.Add(N)
                N = New Button With {.Content = Count, .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("TitleForeground")}
                AddHandler N.Click, AddressOf N_Click
                PagerPanel.Children.Add(N)
            ElseIf CurrentPage > Count - 7 Then
                N = New Button With {.Content = 1, .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("TitleForeground")}
                AddHandler N.Click, AddressOf N_Click
                PagerPanel.Children.Add(N)
                N = New Button With {.Content = "…", .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("TitleForeground"), .IsEnabled = False}
                PagerPanel.Children.Add(N)
                For i = Count - MaxDisplay + 3 To CurrentPage - 1
                    N = New Button With {.Content = i, .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("TitleForeground")}
                    AddHandler N.Click, AddressOf N_Click
                    PagerPanel.Children.Add(N)
                Next
                N = New Button With {.Content = CurrentPage, .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("BlueBrush"), .IsEnabled = False}
                PagerPanel.Children.Add(N)
                For i = CurrentPage + 1 To Count
                    N = New Button With {.Content = i, .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("TitleForeground")}
                    AddHandler N.Click, AddressOf N_Click
                    PagerPanel.Children.Add(N)
                Next
            Else
                ' Splits the MaxDisplay - 4 slots left after the first page, the last page and two
                ' ellipses. R pages go before the current page and L - 1 after it. With MaxDisplay
                ' 15, R = 11 \ 2 = 5 and L = 6, so page 20 of 40 shows 1, …, 15 to 19, [20], 21 to
                ' 25, …, 40.
                Dim R = (MaxDisplay - 4) \ 2
                Dim L = MaxDisplay - 4 - R
                N = New Button With {.Content = 1, .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("TitleForeground")}
                AddHandler N.Click, AddressOf N_Click
                PagerPanel.Children.Add(N)
                N = New Button With {.Content = "…", .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("TitleForeground"), .IsEnabled = False}
                PagerPanel.Children.Add(N)
                For i = CurrentPage - R To CurrentPage - 1
                    N = New Button With {.Content = i, .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("TitleForeground")}
                    AddHandler N.Click, AddressOf N_Click
                    PagerPanel.Children.Add(N)
                Next
                N = New Button With {.Content = CurrentPage, .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("BlueBrush"), .IsEnabled = False}
                PagerPanel.Children.Add(N)
                For i = CurrentPage + 1 To CurrentPage + L - 1
                    N = New Button With {.Content = i, .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("TitleForeground")}
                    AddHandler N.Click, AddressOf N_Click
                    PagerPanel.Children.Add(N)
                Next
                N = New Button With {.Content = "…", .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("TitleForeground"), .IsEnabled = False}
                PagerPanel.Children.Add(N)
                N = New Button With {.Content = Count, .Style = FindResource("DataPagerNumber"), .Background = FindResource("Background"), .Foreground = FindResource("TitleForeground")}
                AddHandler N.Click, AddressOf N_Click
                PagerPanel.Children.Add(N)
            End If
        End If

        ' Disables the arrows at the ends of the range; Prev_Click and Next_Click also clamp their
        ' target, so the requested page stays within 1 to Count.
        Prev.IsEnabled = CurrentPage <> 1
        [Next].IsEnabled = CurrentPage <> Count
    End Sub

    ''' <summary>
    ''' The rebuild keeps the stored CurrentPage as it is; only the CurrentPage setter compares it
    ''' with Count.
    ''' </summary>
    Private Sub DataPager_CountChanged(sender As Object, NewCount As Integer) Handles Me.CountChanged
        UpdatePager()
    End Sub

    Private Sub DataPager_MaxDiaplayCountChanged(sender As Object, MaxCount As Integer) Handles Me.MaxDiaplayCountChanged
        UpdatePager()
    End Sub

    ''' <summary>
    ''' Only enabled page buttons carry this handler, and their Content is the Integer page number
    ''' set in UpdatePager, which converts back for the event argument.
    ''' </summary>
    Private Sub N_Click(sender As Object, e As RoutedEventArgs)
        Dim b As Button = sender
        RaiseEvent SelectPage(b, b.Content)
    End Sub

    ''' <summary>
    ''' Asks for the page before the current one, never below 1.
    ''' </summary>
    Private Sub Prev_Click(sender As Object, e As RoutedEventArgs) Handles Prev.Click
        RaiseEvent SelectPage(sender, Math.Max(1, CurrentPage - 1))
    End Sub

    ''' <summary>
    ''' Asks for the page after the current one, never above Count.
    ''' </summary>
    Private Sub Next_Click(sender As Object, e As RoutedEventArgs) Handles [Next].Click
        RaiseEvent SelectPage(sender, Math.Min(Count, CurrentPage + 1))
    End Sub
End Class
