' Lists layer plans saved as XML files in a local folder, pages in more plans from an online list,
' lets the user make one plan active, and hosts an editor for creating or changing plans. Local
' plans are rebuilt as item controls when the window loads and again after the editor commits.
' Checking an item saves its title to settings and unchecks all the others. Online pages are
' fetched on a background thread, which shares EndLoad, OnlineLoading and CurrentPage with the UI
' thread. Opening the editor animates the outer scroll viewer down to it.
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class AutoCADPlanForm

    ''' <summary>
    ''' Set once a requested online page comes back empty; after that LoadOnline returns at once and
    ''' no more pages are requested.
    ''' </summary>
    Dim EndLoad As Boolean = False
    ''' <summary>
    ''' Last online page requested; LoadOnline increments it before starting the worker, so the
    ''' first request asks for page 1.
    ''' </summary>
    Dim CurrentPage As Integer = 0
    ''' <summary>
    ''' True while a worker is fetching, so repeated bottom-of-scroll events don't start overlapping
    ''' fetches; the worker clears it when it finishes.
    ''' </summary>
    Dim OnlineLoading As Boolean = False

    Private Sub AutoCADPlanForm_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Func.ShowThis(Me)
        LoadLocal()
    End Sub

    Private Sub closebutton_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub TitleGrid_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)

        Try
            ' DragMove throws if the left button is already released, and the empty catch ignores
            ' that.
            DragMove()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub GoDown_Click(sender As Object, e As RoutedEventArgs)
        TabC.SelectedItem = OnlineTab
    End Sub

    Friend Sub LoadLocal()
        ' Clearing first lets the method run again after a commit without duplicating items.
        LP.Children.Clear()
        Dim LayerPlanFiles = Directory.GetFiles(CommonConstant.CADLayerPlanPath, "*.xml")
        System.Array.Sort(LayerPlanFiles, New StringLogicalComparerFileName(1))
        For Each s As String In LayerPlanFiles
            ' A three-letter extension pattern in GetFiles also matches longer extensions such as
            ' ".xmlx", so this check keeps only names that really end in ".xml".
            If s.ToLower.EndsWith(".xml") Then
                Dim Plan = AutoCADLayerPlanItem.Parse(s)
                ' Files that parse to Nothing are skipped silently.
                If Plan IsNot Nothing Then
                    Plan.PlanForm = Me
                    AddHandler Plan.IsChecked, AddressOf AutoCADLayerPlanItem_Checked
                    ' A checked plan goes to index 0 so the active plan shows first; unchecked
                    ' plans keep the sorted file order.
                    If Plan.Checked Then
                        LP.Children.Insert(0, Plan)
                    Else
                        LP.Children.Add(Plan)
                    End If
                End If
            End If
        Next
        ' The online-tab shortcut is only hidden here, never shown again.
        If LP.Children.Count <> 0 Then
            GoDown.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    Private Sub AutoCADLayerPlanItem_Checked(sender As Object)
        ' The item's title becomes the active plan name and is saved immediately.
        Settings.AutoCADLayerPlan = CType(sender, AutoCADLayerPlanItem).Title.Content
        Settings.SaveSettings()
        Toast.Show(Me, "已切换到方案 " & Settings.AutoCADLayerPlan, Toast.Dock.bottom, New Thickness(0, 0, 0, 20))
        ' Keeps a single selection by unchecking every other item in the list.
        For Each li As AutoCADLayerPlanItem In LP.Children
            If Not li.Equals(sender) Then
                li.Checked = False
            End If
        Next
    End Sub

    Private Sub TabC_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TabC.SelectionChanged
        ' Fetches only while the panel is empty, so revisiting the tab doesn't reload; later pages
        ' come from the scroll handler.
        If TabC.SelectedItem.Equals(OnlineTab) AndAlso OnlineP.Children.Count = 0 Then
            LoadOnline()
        End If
    End Sub

    Private Sub LoadOnline()
        If EndLoad Then Exit Sub
        If OnlineLoading Then Exit Sub
        OnlineLoading = True
        Loading.Visibility = Windows.Visibility.Visible
        CurrentPage += 1
        Dim myThread As New Thread(AddressOf LoadOnlineSub)
        myThread.IsBackground = True
        myThread.Start()
    End Sub

    Private Sub LoadOnlineSub()
        Try
            Dim PlanLines = AutoCADAPI.GetLayerPlanList(CurrentPage)
            If PlanLines.Count = 0 Then
                EndLoad = True
            Else
                For Each Line As String In PlanLines
                    ' Each line holds five pipe-separated fields, id|title|info|writer|writerId;
                    ' for example "12|A|B|C|7" gives PlanID 12 and WriterID 7. A non-numeric id or
                    ' a short line throws into the general catch, which ends that page, and items
                    ' already added stay.
                    Dim Fields = Line.Split("|")
                    Dim PlanID As Integer = CInt(Fields(0))
                    Dim PlanTitle As String = Fields(1)
                    Dim PlanInfo As String = Fields(2)
                    Dim PlanWriter As String = Fields(3)
                    Dim WriterID As Integer = CInt(Fields(4))
                    ' Controls must be created on the UI thread, so each item is built inside
                    ' Dispatcher.Invoke from that line's captured fields.
                    Dispatcher.Invoke(
                        Sub()
                            Dim Plan As AutoCADLayerPlanItem = New AutoCADLayerPlanItem With {.PlanForm = Me}
                            Plan.Title.Content = PlanTitle
                            Plan.Info.Text = PlanInfo
                            Plan.Writer.Text = PlanWriter
                            Plan.OnlineID = PlanID
                            Plan.WriterID = WriterID
                            Plan.Online = True
                            OnlineP.Children.Add(Plan)
                        End Sub)
                Next
            End If
        Catch ex As ThreadAbortException

        Catch ex As Exception

        End Try
        ' Runs whether or not the fetch threw, so the loading indicator always hides before
        ' OnlineLoading is reset.
        Dispatcher.Invoke(Sub()
                              Loading.Visibility = Windows.Visibility.Hidden
                          End Sub)
        OnlineLoading = False
    End Sub

    Private Sub OnlineSc_ScrollChanged(sender As Object, e As ScrollChangedEventArgs) Handles OnlineSc.ScrollChanged
        If OnlineSc.IsOnBottom Then
            ' LoadOnline's guards drop this call while a fetch is running or after the last page.
            LoadOnline()
        End If
    End Sub

    Private Sub OpenDir_Click(sender As Object, e As RoutedEventArgs)
        Process.Start(CommonConstant.CADLayerPlanPath)
    End Sub

    Private Sub ChooseExist_Click(sender As Object, e As RoutedEventArgs)
        Dim ofd As New Forms.OpenFileDialog() With {.Title = "选择现有方案文件", .Filter = "方案文件|*.xml", .InitialDirectory = CommonConstant.CADLayerPlanPath}
        If ofd.ShowDialog() = Forms.DialogResult.OK Then
            ' Clearing the grid first keeps at most one editor on screen.
            Dim LayerTranslator As New LayerTranslator With {.PlanForm = Me}
            LayerTranslator.Load(ofd.FileName)
            AddHandler LayerTranslator.Canceled, AddressOf LT_Canceled
            AddHandler LayerTranslator.Committed, AddressOf LT_Committed
            LayerTranlatorGrid.Children.Clear()
            LayerTranlatorGrid.Children.Add(LayerTranslator)
            ScrollVScrollToLT()
        End If
    End Sub

    Private Sub CreateNew_Click(sender As Object, e As RoutedEventArgs)
        Dim LayerTranslator As New LayerTranslator With {.PlanForm = Me}
        AddHandler LayerTranslator.Canceled, AddressOf LT_Canceled
        AddHandler LayerTranslator.Committed, AddressOf LT_Committed
        LayerTranslator.Load("")
        LayerTranlatorGrid.Children.Clear()
        LayerTranlatorGrid.Children.Add(LayerTranslator)
        ScrollVScrollToLT()
    End Sub


    Private Sub LT_Canceled()
        ' Cancel removes the editor; a commit only reloads the local list and leaves the editor in
        ' place.
        LayerTranlatorGrid.Children.Clear()
    End Sub

    Private Sub LT_Committed()
        LoadLocal()
    End Sub

    ''' <summary>
    ''' True while the scroll animation runs; DA_Completed clears it, or the catch in
    ''' ScrollVScrollToLT does if it fails.
    ''' </summary>
    Dim ScrollPause As Boolean = False

    Private Sub ScrollVScrollToLT()
        ScrollPause = True
        Try
            Dim relativePoint As New Point(0, ScrollV.VerticalOffset)
            ' Adding the current offset to the grid's position relative to the viewer gives its
            ' content position: offset 300 with the grid 150 below the viewer's top gives 450, so
            ' ToY is 430.
            Dim Point = LayerTranlatorGrid.TransformToVisual(ScrollV).Transform(relativePoint)
            Dim ToY As Double = Point.Y - 20
            ScrollTo(ScrollV.VerticalOffset, ToY)
        Catch ex As Exception
            ScrollPause = False
        End Try

    End Sub

    Private Sub DA_Completed()
        ScrollPause = False
    End Sub

    Private Sub ScrollTo(FromY As Double, ToY As Double)
        Try
            Dim dA As New Media.Animation.DoubleAnimation()
            AddHandler dA.Completed, AddressOf DA_Completed
            dA.Duration = New Duration(New TimeSpan(0, 0, 0, 0, 100))
            dA.From = FromY
            dA.To = ToY
            ScrollPause = True
            ' VerticalOffset is read-only in WPF, so the scroll is animated through this attached
            ' property over 100 ms.
            ScrollV.BeginAnimation(ScrollViewProp.MyVerticalOffsetProperty, dA)
        Catch ex As Exception
        End Try
    End Sub

End Class
