''' <summary>
''' The classes MelroVan shares with SyteTro: the layer plan chosen in MelroVan is the one SyteTro
''' loads, and MelroVan's insert message parses in SyteTro.
''' </summary>
Public Class SharedTests
    Public Sub New()
        ' xUnit builds the class for each test, so the plan folder always exists before WritePlan
        ' saves into it.
        Directory.CreateDirectory(Global.MelroVan.CommonConstant.CADLayerPlanPath)
    End Sub

    ''' <summary>
    ''' Writes a plan file as LayerTranslator.Save does (a WPF control, so not loadable here).
    ''' </summary>
    Private Shared Function WritePlan(name As String, writer As String, info As String, olayer As String, tlayer As String) As String
        ' The file name without .xml is the name a plan is chosen by, as in AutoCADLayerPlan =
        ' "PlanB".
        Dim path = IO.Path.Combine(Global.MelroVan.CommonConstant.CADLayerPlanPath, name & ".xml")
        Dim setting = New Global.MelroVan.SettingHelper(path, info, True)
        setting.AttList.Add(New Global.MelroVan.SettingHelper.PropertyPair.Att("writer", writer))
        ' One layer mapping, with olayer as the source layer and tlayer as its target.
        Dim p As New Global.MelroVan.SettingHelper.PropertyPair("layer", "")
        p.AttList.Add(New Global.MelroVan.SettingHelper.PropertyPair.Att("olayer", olayer))
        p.AttList.Add(New Global.MelroVan.SettingHelper.PropertyPair.Att("tlayer", tlayer))
        p.AttList.Add(New Global.MelroVan.SettingHelper.PropertyPair.Att("remark", "r"))
        setting.PropertyList.Add(p)
        setting.Save(path)
        Return path
    End Function

    <Fact>
    Public Sub ChosenPlanIsThePlanSyteTroLoads()
        Dim keep As New Global.MelroVan.SettingHelper("Settings.xml")
        ' The server key is written before the plan choice is saved. The last assertion then
        ' checks that SaveSettings keeps other keys in the same file.
        keep.SetProperty("server", "http://127.0.0.1:1")
        keep.Save()
        WritePlan("PlanA", "w", "i", "WALL", "A-WALL")
        WritePlan("PlanB", "w", "i", "WALL", "B-WALL")

        Global.MelroVan.Settings.AutoCADLayerPlan = "PlanB"
        Global.MelroVan.Settings.SaveSettings()
        Global.SyteTro.Settings.LoadSettings()

        ' PlanB, not PlanA, must supply the mapping, looked up by the lowercase "wall" for the
        ' olayer "WALL".
        Assert.Equal("B-WALL", Global.SyteTro.Settings.LayerSwitchDict("wall"))
        Assert.Equal("http://127.0.0.1:1", New Global.MelroVan.SettingHelper("Settings.xml").GetProperty("server"))
    End Sub

    <Fact>
    Public Sub SavedPlanLoadsBackWithWriterInfoAndMapping()
        Dim path = WritePlan("Editor", "Alice", "my plan", "DOOR", "A-DOOR")

        Dim loaded As New Global.MelroVan.SettingHelper(path, "", False)
        Assert.Equal("Alice", loaded.GetAtt("writer"))
        ' Line breaks are stripped because Info can come back wrapped in CRLF.
        Assert.Equal("my plan", loaded.Info.Replace(vbCrLf, ""))
        Dim layer = Assert.Single(loaded.PropertyList)
        Assert.Equal({"olayer=DOOR", "tlayer=A-DOOR", "remark=r"}, layer.AttList.Select(Function(a) a.Name & "=" & a.Value).ToArray())
    End Sub

    <Fact>
    Public Sub InsertMessageParsesInSyteTro()
        Dim sent As New Global.MelroVan.CopyDataHelper.MessageHelper With {
            .MessageType = Global.MelroVan.CopyDataHelper.MessageHelper.MessageEnum.Insert, .FilePath = "C:\cache\a b.dwg"}

        ' The message goes through its ToString form, as it would when sent. The space in the path
        ' must survive, and the title must read "MelroVan" though the sender never set one.
        Dim got As New Global.SyteTro.CopyDataHelper.MessageHelper(sent.ToString())

        Assert.Equal(Global.SyteTro.CopyDataHelper.MessageHelper.MessageEnum.Insert, got.MessageType)
        Assert.Equal("C:\cache\a b.dwg", got.FilePath)
        Assert.Equal("MelroVan", got.Title)
    End Sub
End Class
