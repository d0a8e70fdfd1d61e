''' <summary>
''' Inserts a library drawing into a newly opened target through Host.Insert, which queues the
''' user's picks and sends MelroVan's insert message, then compares the target's dump line by line.
''' The cases cover placement under a view twist, scaling by the annotation scale, placing nothing
''' when the pick is cancelled or the library is empty, and renaming new layers by a layer plan.
''' Each test writes any plan files and Settings.xml it needs before the insert, and Dispose removes
''' them afterwards.
''' </summary>
Public Class InsertTests
    Implements IDisposable

    Private ReadOnly planFolder As String = Host.PlanFolder

    ''' <summary>
    ''' xUnit makes a new instance for each test and disposes it afterwards, so plans and settings
    ''' never carry over into the next test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(Path.Combine(CommonConstant.BasePath, "Settings.xml"))
        If Directory.Exists(planFolder) Then Directory.Delete(planFolder, True)
    End Sub

    ''' <summary>Writes a plan as MelroVan's LayerTranslator saves it: olayer, tlayer and remark.</summary>
    Private Sub WritePlan(name As String, ParamArray pairs As String())
        Directory.CreateDirectory(planFolder)
        ' Each pair is split at "=" into olayer and tlayer, so "door-new=DOOR" gives olayer
        ' "door-new" and tlayer "DOOR"; a pair without "=" throws.
        Dim rows = String.Concat(pairs.Select(Function(p) $"<layer olayer=""{p.Split("="c)(0)}"" tlayer=""{p.Split("="c)(1)}"" remark=""""></layer>"))
        File.WriteAllText(Path.Combine(planFolder, name & ".xml"),
            $"<?xml version=""1.0"" encoding=""utf-8"" standalone=""no""?><!--plan--><configuration writer=""me"">{rows}</configuration>")
    End Sub

    ''' <summary>
    ''' The top-level circle and the circle inside block Knob are both on DOOR-NEW, while the Knob
    ''' insert sits on FRAME, so a plan reaches layers at both levels.
    ''' </summary>
    Private Shared ReadOnly Door As String() = {"circle DOOR-NEW 1,0 0.5", "insert FRAME Knob 2,0", "block Knob", "circle DOOR-NEW 0,0 0.1", "end"}
    ''' <summary>Door inserted at the origin with DOOR-NEW mapped to DOOR.</summary>
    Private Shared ReadOnly Relayered As String() = {"layer 0", "layer FRAME", "layer DOOR", "circle DOOR 1,0,0 0.5",
        "insert FRAME Knob 2,0,0 1 0", "block Knob", "circle DOOR 0,0,0 0.1", "end"}

    <Fact>
    Public Sub LibraryLandsAtThePickedPointAsSeparateEntitiesTurnedByViewTwist()
        ' The second queued point, (10,20), is where the library lands, and the library is turned
        ' by minus the twist: its circle at (1,0) goes to (0,-1) and then to (10,19), and the knob
        ' at (2,0) goes to (10,18) with rotation -π/2.
        Dim db = Host.Insert(Host.Drawing("set VIEWTWIST 1.5707963267948966"), Host.Drawing(Door), New Point3d(3, 3, 0), New Point3d(10, 20, 0))
        Assert.Equal({"layer 0", "layer DOOR-NEW", "layer FRAME",
                      "circle DOOR-NEW 10,19,0 0.5", "insert FRAME Knob 10,18,0 1 -1.570796",
                      "block Knob", "circle DOOR-NEW 0,0,0 0.1", "end"}, Host.Lines(db))
    End Sub

    <Fact>
    Public Sub ABlkscFirstEntityScalesByTheInverseViewportScale()
        ' The library's first entity inserts a block whose name ends in _BLKSC.
        Dim library = Host.Drawing("insert 0 Mark_BLKSC 0,0", "circle 0 1,0 1", "block Mark_BLKSC", "end")
        ' With CANNOSCALEVALUE 0.01 the factor is 1/0.01 = 100, so the circle at (1,0) with radius
        ' 1 becomes a circle at (100,0) with radius 100.
        Dim db = Host.Insert(Host.Drawing("set CANNOSCALEVALUE 0.01"), library, New Point3d(0, 0, 0))
        Assert.Contains("circle 0 100,0,0 100", Host.Lines(db))
    End Sub

    <Fact>
    Public Sub ACancelledJigOrAnEmptyLibraryPlacesNothing()
        ' In the first case a Nothing takes the place of the point, which cancels the jig; in the
        ' second the library holds only a comment line while a point is still given.
        For Each insert In {({"circle 0 1,0 1"}, CObj(Nothing)), ({"# empty"}, CObj(New Point3d(1, 1, 0)))}
            Dim db = Host.Insert(Host.Drawing("layer 0"), Host.Drawing(insert.Item1), insert.Item2)
            Assert.Equal({"layer 0"}, Host.Lines(db))
        Next
    End Sub

    <Fact>
    Public Sub TheDefaultPlanMovesMappedNewLayersOntoTheirTargetsAndPurgesThem()
        ' No Settings.xml exists here, so the plan under this name is applied, and its lower-case
        ' olayer still matches DOOR-NEW.
        WritePlan("默认", "door-new=DOOR")
        Dim db = Host.Insert(Host.Drawing("layer 0"), Host.Drawing(Door), New Point3d(0, 0, 0))
        Assert.Equal(Relayered, Host.Lines(db))
    End Sub

    <Fact>
    Public Sub SettingsNamesThePlanAndOnlyNewLayersAreMapped()
        File.WriteAllText(Path.Combine(CommonConstant.BasePath, "Settings.xml"), "<configuration><layerplan>Site</layerplan></configuration>")
        WritePlan("默认", "DOOR-NEW=WRONG")
        WritePlan("Site", "DOOR-NEW=DOOR", "FRAME=F2")
        ' FRAME already exists in the target, so the Site plan's FRAME=F2 is ignored, the plan
        ' named in Settings.xml wins over the one mapping DOOR-NEW to WRONG, and the result
        ' matches Relayered.
        Dim db = Host.Insert(Host.Drawing("layer FRAME"), Host.Drawing(Door), New Point3d(0, 0, 0))
        Assert.Equal(Relayered, Host.Lines(db))
    End Sub

    <Fact>
    Public Sub AnOldLayerMappedInsideANewBlockGetsItsTargetMade()
        WritePlan("默认", "DOOR-NEW=DOOR", "FRAME=F2")
        Dim library = Host.Drawing("circle DOOR-NEW 1,0 0.5", "insert 0 Knob 2,0", "block Knob", "circle FRAME 0,0 0.1", "end")
        ' FRAME is old in the target, yet its circle inside the new block Knob moves to F2 and F2
        ' is created.
        Dim db = Host.Insert(Host.Drawing("layer FRAME"), library, New Point3d(0, 0, 0))
        Assert.Equal({"layer 0", "layer FRAME", "layer DOOR", "layer F2", "circle DOOR 1,0,0 0.5",
                      "insert 0 Knob 2,0,0 1 0", "block Knob", "circle F2 0,0,0 0.1", "end"}, Host.Lines(db))
    End Sub

    <Fact>
    Public Sub AMappingToTheSameNameInOtherCaseKeepsTheLayer()
        ' The target differs from the source name only in case, so DOOR-NEW and its circle stay as
        ' they are.
        WritePlan("默认", "DOOR-NEW=door-new")
        Dim db = Host.Insert(Host.Drawing("layer 0"), Host.Drawing(Door), New Point3d(0, 0, 0))
        Assert.Contains("layer DOOR-NEW", Host.Lines(db))
        Assert.Contains("circle DOOR-NEW 1,0,0 0.5", Host.Lines(db))
    End Sub
End Class
