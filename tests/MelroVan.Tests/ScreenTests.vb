''' <summary>
''' The main window's and the layer-plan editor's markup, read as XML: WPF does not run under Mono,
''' so these check what the user would see of the welcome tiles, the tabs, the watermarks and the editor.
''' </summary>
Public Class ScreenTests
    Private Shared ReadOnly P As XNamespace = "http://schemas.microsoft.com/winfx/2006/xaml/presentation"
    Private Shared ReadOnly L As XNamespace = "clr-namespace:MelroVan"

    Private Shared Function Xaml(name As String) As XElement
        Return XElement.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "003_MelroVan", "src", name))
    End Function

    <Fact>
    Public Sub WelcomeShowHoldsTwoRowsOfFiveWholeTiles()
        Dim Tile = Xaml("AutoCADTile.xaml"), Main = Xaml("MainWindow.xaml")
        Assert.True(CInt(Main.Descendants(L + "AutoCADWelcomeShow").Single().Attribute("Height")) >= 2 * CInt(Tile.Attribute("Height")))
        ' The window's frame, the page margins and the scroll bar take under 80.
        Assert.True(CInt(Main.Attribute("MinWidth")) - 80 >= 5 * CInt(Tile.Attribute("Width")))
    End Sub

    <Fact>
    Public Sub PartsLoadedOnceStayOutOfTheTabs()
        Dim Main = Xaml("MainWindow.xaml")
        For Each Part In {"ImageMarquee", "SettingControl", "AutoCADWelcomeShow", "RenderWelcomeControl"}
            Assert.Empty(Main.Descendants(L + Part).Single().Ancestors(P + "TabItem"))
        Next
    End Sub

    <Fact>
    Public Sub WatermarkShowsWhileTheBoxIsEmpty()
        Dim Style = Xaml("AppResources.xaml").Elements(P + "Style").Single(Function(S) S.Attribute("TargetType") = "local:TextBoxWithWatetmark")
        Dim Mark = Style.Descendants(P + "TextBlock").Single(Function(T) T.Attribute("Text") = "{TemplateBinding WaterMark}")
        Dim Show = Style.Descendants(P + "Trigger").Single(Function(T) T.Attribute("Property") = "Text" AndAlso T.Attribute("Value") = "")
        Assert.Equal(Mark.Attributes.First(Function(A) A.Name.LocalName = "Name").Value, Show.Element(P + "Setter").Attribute("TargetName").Value)
    End Sub

    <Fact>
    Public Sub EditorPartsSitInRowsTheGridHas()
        Dim Root = Xaml("LayerTranslator.xaml").Element(P + "Grid")
        Dim Rows = Root.Element(P + "Grid.RowDefinitions").Elements().Count()
        For Each Part In Root.Elements().Where(Function(E) E.Attribute("Grid.Row") IsNot Nothing)
            Assert.True(CInt(Part.Attribute("Grid.Row")) < Rows, Part.Name.LocalName & " names a row the grid lacks")
        Next
    End Sub
End Class
