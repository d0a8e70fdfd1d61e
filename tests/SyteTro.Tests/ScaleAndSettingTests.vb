''' <summary>
''' Opens drawings that set the current layout, viewport and annotation scale and checks the scale
''' SyteTro takes from them, then saves a settings file and reads it back, both for overwritten keys
''' and after the property limit is cut.
''' </summary>
Public Class ScaleAndSettingTests

    <Theory>
    <InlineData("set CANNOSCALEVALUE 0.02", 0.02)>
    <InlineData("layout A@1;viewport 0 1 1;viewport 0 3 0.5;end;set CTAB A@1;set CVPORT 3;set CANNOSCALEVALUE 0.02", 0.5)>
    <InlineData("layout A@1;viewport 0 1 1;viewport 0 3 0.5;end;set CTAB A@1;set CVPORT 1;set CANNOSCALEVALUE 0.02", 1.0)>
    <InlineData("layout A1;viewport 0 1 1;end;set CTAB A1;set CVPORT 4;set CANNOSCALEVALUE 0.02", 0.02)>
    Public Sub CurrentScaleFollowsTheSpaceAndTheActiveViewport(drawing As String, scale As Double)
        Dim result As Double
        Host.Run(Sub()
                     ' Semicolons separate the drawing's lines, so one InlineData string can hold
                     ' a whole layout.
                     Application.DocumentManager.Open(Host.Drawing(drawing.Split(";"c)))
                     result = GetViewPortScale.GetCurrentScale()
                 End Sub)
        Assert.Equal(scale, result)
    End Sub

    <Fact>
    Public Sub SettingsSaveAndLoadBack()
        ' Through Host, LocalApplicationData is its temporary folder.
        Host.Run(Sub() Directory.CreateDirectory(CommonConstant.BasePath))
        ' Setting "a" twice keeps the last value, 3, and the unset key "c" reads back as an empty
        ' string.
        Dim saved As New SettingHelper("t.xml", "info", True)
        saved.SetProperty("a", "1")
        saved.SetProperty("b", "2")
        saved.SetProperty("a", "3")
        saved.Save()
        Dim loaded As New SettingHelper("t.xml")
        Assert.Equal({"3", "2", ""}, {loaded.GetProperty("a"), loaded.GetProperty("b"), loaded.GetProperty("c")})
        ' Once the limit is cut to 1 and the file saved again, "b" no longer reads back.
        saved.MaxPropertyCount = 1
        saved.Save()
        Assert.Equal("", New SettingHelper("t.xml").GetProperty("b"))
    End Sub
End Class
