Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports C3DChnStockSubassemblies
Imports Xunit

Public Class DaylightWithExternalFileTests

    ' A flat 2 m bench after each 6 m step; the cut bench has a ditch that fits, the fill ditch sits
    ' at the toe of the first step.
    Private Const CutSection As String =
        "Cut False 3 0.5 False 1" & vbLf &
        "6 1 2 -0.02 True 0.5 0.5 0.5 0 2 S1 E1 B1 LD1 LB1" & vbLf &
        "6 1 2 -0.02 False 0 0 0 0 0 S2 E2 """" LD2,X """"" & vbLf &
        "6 1 0 0 False 0 0 0 0 0 """" """" """" """" """"" & vbLf
    ''' <summary>
    ''' Fill header: infinity off, three steps, minimum height 0.5, fixed slope off with a value of
    ''' 0.5. Each row falls 6 at 0.5 per unit out with a bench 3 wide at -0.02, and only the first
    ''' row has a ditch.
    ''' </summary>
    Private Const FillSection As String =
        "Fill False 3 0.5 False 0.5" & vbLf &
        "6 0.5 3 -0.02 True 0.5 1 0.5 0 1 FS1 FE1 FB1 FLD1 FLB1" & vbLf &
        "6 0.5 3 -0.02 False 0 0 0 0 0 """" """" """" """" """"" & vbLf &
        "6 0.5 0 0 False 0 0 0 0 0 """" """" """" """" """"" & vbLf

    ''' <summary>
    ''' Each call writes a new GUID-named temp file with the given extension. Tests therefore share
    ''' a path, and with it a cached parse, only when they pass the same file.
    ''' </summary>
    Private Shared Function ConfigFile(text As String, Optional extension As String = ".txt") As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & extension)
        File.WriteAllText(path, text)
        Return path
    End Function

    ''' <summary>
    ''' Draws against a level ground at the elevation, with the origin at 100.
    ''' </summary>
    Private Shared Function Draw(file As String, groundElevation As Double, Optional setInputs As Action(Of CorridorState) = Nothing) As Host
        ' Ground elevations are absolute. Ground 110 is therefore 10 above the origin.
        Dim host As New Host()
        host.Ground("TargetDTM", -100, groundElevation, 100, groundElevation)
        ' FileName is set after the defaults, so it overrides the path built from AECCCONTENT_DIR.
        ' The caller's inputs run next and can override it again.
        host.Draw(New DaylightWithExternalFile(), Sub(state)
                                                      state.ParamsString.Add("FileName", file)
                                                      setInputs?.Invoke(state)
                                                  End Sub)
        Return host
    End Function

    <Fact>
    Public Sub DeclaresItsTargetInputsAndOutputs()
        ' The default FileName appends the fixed file name directly to this value, hence the
        ' trailing slash.
        Environment.SetEnvironmentVariable("AECCCONTENT_DIR", "/content/")
        Dim daylight As New DaylightWithExternalFile()
        Dim state As New CorridorState()
        daylight.GetLogicalNames(state)
        Assert.Equal(1, state.ParamsLong.Value("TargetDTM"))

        state = New CorridorState()
        daylight.GetInputParameters(state)
        ' Side 1 draws the left side (see LeftSideMirrorsTheSection), so 0 is the right.
        ' PlaceLinedMaterial 4 draws no lining shape.
        Assert.Equal({0L, 4L}, {state.ParamsLong.Value("Side"), state.ParamsLong.Value("PlaceLinedMaterial")})
        Assert.Equal("/content/External Configuration File.txt", state.ParamsString.Value("FileName"))
        Assert.Equal(0.15, state.ParamsDouble.Value("MaterialThickness"))
        Assert.Equal("Rip Rap", state.ParamsString.Value("MaterialName"))

        state = New CorridorState()
        daylight.GetOutputParameters(state)
        ' Exactly two double outputs are declared, in this order, and both are marked Output.
        Assert.Equal({"Daylight Offset", "Daylight Elevation"}, state.ParamsDouble.Select(Function(p) p.Name))
        Assert.All(state.ParamsDouble, Sub(p) Assert.Equal(ParamAccessType.Output, p.Access))
    End Sub

    <Fact>
    Public Sub ShippedDefaultFileDrawsASection()
        ' The default file is looked for beside the test binaries.
        Environment.SetEnvironmentVariable("AECCCONTENT_DIR", AppContext.BaseDirectory)
        Dim host As New Host()
        host.Ground("TargetDTM", -100, 120, 100, 120)
        host.Draw(New DaylightWithExternalFile())

        Assert.Empty(host.State.Errors)
        Assert.Equal((24.08, 20.0), host.PointWith("DaylightCut"))
        Assert.Equal(AppContext.BaseDirectory & "External Configuration File.txt", host.State.ParamsString.Value("FileName"))
    End Sub

    <Theory>
    <InlineData(DrawingUnits.Feet, 10, 3)>
    <InlineData(DrawingUnits.Meters, 3, 1)>
    Public Sub AssemblyModeDrawsTheFixedPreviewInProjectUnits(units As DrawingUnits, v1 As Double, v2 As Double)
        ' Assembly mode ignores the ground and draws a fixed preview scaled by the database units.
        ' For feet, 10 and 3 give (5, 10), (8, 10) and the outer end (10.5, 15) in cut, mirrored
        ' below for fill, and a closing point at (10.5, 0).
        Dim host As New Host(CorridorMode.Assembly)
        host.Database.Units = units
        host.Draw(New DaylightWithExternalFile(), Sub(state) state.ParamsString.Add("FileName", ConfigFile(CutSection & FillSection)))

        Dim outer As Double = v1 / 2 + v2 + v1 / 4
        Assert.Equal({(0.0, 0.0), (v1 / 2, v1), (v1 / 2 + v2, v1), (outer, 1.5 * v1), (v1 / 2, -v1), (v1 / 2 + v2, -v1), (outer, -1.5 * v1), (outer, 0.0)},
                     host.Points())
        Assert.Equal(2, host.State.Links.Where(Function(l) l.Display = CorridorLinkDisplay.DisplayOnly).Count())
        Assert.Equal((v1 / 2 + v2, v1), host.PointWith("HingeCut"))
    End Sub

    <Fact>
    Public Sub ParsedFileIsReusedWhileItsNameAndWriteTimeStay()
        ' All three draws use one path, so the later two can reuse the parse that is cached on the
        ' path and its last write time.
        Dim file As String = ConfigFile(CutSection & FillSection)
        Dim writeTime As Date = IO.File.GetLastWriteTimeUtc(file)
        ' With ground 20 up, step 1 ends at (6, 6) and its bench at (8, 5.96). Step 2 ends at (14,
        ' 11.96) and its bench at (16, 11.92). The last step runs past its height of 6, rising
        ' 8.08 to reach 20, so it lands at 24.08.
        Assert.Equal((24.08, 20.0), Draw(file, 120).PointWith("DaylightCut"))

        ' Vertical first step: only read again once the write time changes.
        IO.File.WriteAllText(file, CutSection.Replace("6 1 2 -0.02 True", "6 9999 2 -0.02 True") & FillSection)
        ' Restoring the old write time keeps the cached parse, so the new contents have no effect
        ' yet.
        IO.File.SetLastWriteTimeUtc(file, writeTime)
        Assert.Equal((24.08, 20.0), Draw(file, 120).PointWith("DaylightCut"))
        IO.File.SetLastWriteTimeUtc(file, writeTime.AddMinutes(1))
        ' Once re-read, step 1 at slope 9999 rises almost straight up. Every later point moves 6
        ' in, and the daylight lands at 18.08.
        Assert.Equal((18.08, 20.0), Draw(file, 120).PointWith("DaylightCut"))
    End Sub

    <Theory>
    <InlineData(".csv", "", "The configuration file must be a .txt file.")>
    <InlineData(".txt", "missing", "The configuration file was not found.")>
    <InlineData(".txt", "Cut False 3 0.5 False", "The configuration file does not read at line 1 of its 8 lines.")>
    Public Sub FileThatCannotBeUsedIsRecordedAndNothingIsDrawn(extension As String, change As String, message As String)
        Dim file As String = ConfigFile(CutSection.Replace("Cut False 3 0.5 False 1", If(change = "missing", "Cut False 3 0.5 False 1", change)) & FillSection, extension)
        If change = "missing" Then IO.File.Delete(file)
        Dim host As Host = Draw(file, 120)

        ' Each failure leaves exactly one message and no point.
        Assert.Equal(message, Assert.Single(host.Messages()))
        Assert.Empty(host.State.Points)
    End Sub

    <Fact>
    Public Sub CutGradesStepsBenchesAndDitchesUpToTheGroundWithTheFileCodes()
        Dim host As Host = Draw(ConfigFile(CutSection & FillSection), 110)

        ' Step 1, its bench with the ditch cut back from the bench's outer end, then step 2 as the
        ' daylight stretch: a whole step 2 would end above the ground.
        Assert.Equal({(0.0, 0.0), (6.0, 6.0), (6.232, 5.995), (6.5, 5.46), (7.0, 5.46), (8.0, 5.96), (12.04, 10.0)}, host.Points())
        Assert.Equal({"HingeCut", "Hinge", "S1"}, host.State.Points(0).Codes)
        Assert.Equal({"E1", "BenchIn"}, host.State.Points(1).Codes)
        Assert.Equal({"BenchOut", "Ditchtop_In_Cut"}, host.State.Points(2).Codes)
        ' The bench end carries B1 from step 1 and S2 as the start of step 2.
        Assert.Equal({"Ditchtop_Out_Cut", "B1", "S2"}, host.State.Points(5).Codes)
        Assert.Equal({"Daylight", "DaylightCut", "E2"}, host.State.Points(6).Codes)
        Assert.Equal({"Daylight", "Top", "Datum", "LD1"}, host.State.Links(0).Codes)
        Assert.Equal({"Bench", "Top", "Datum", "LB1"}, host.State.Links(1).Codes)
        ' Ditch links carry no code from the file.
        Assert.Equal({"Ditch", "Top", "Datum"}, host.State.Links(3).Codes)
        ' The file's code field LD2,X splits on its comma into two codes, appended after the fixed
        ' ones.
        Assert.Equal({"Daylight", "Top", "Datum", "DaylightCut", "LD2", "X"}, host.State.Links(5).Codes)
        Assert.Empty(host.State.Errors)
    End Sub

    <Fact>
    Public Sub CutDaylightRisingLessThanTheMinimumHeightExtendsThePreviousStep()
        ' Step 3 would rise 0.38 above the bench of step 2: that bench goes, and step 2 runs on.
        Dim host As Host = Draw(ConfigFile(CutSection & FillSection), 112.3)

        Assert.Equal({(0.0, 0.0), (6.0, 6.0), (6.232, 5.995), (6.5, 5.46), (7.0, 5.46), (8.0, 5.96), (14.34, 12.3)}, host.Points())
        Assert.Equal({"Daylight", "DaylightCut", "E2"}, host.State.Points(6).Codes)
    End Sub

    <Theory>
    <InlineData("Cut", 110, 1)>
    <InlineData("Fill", 90, -1)>
    Public Sub InfinityRepeatsTheLastRowUntilTheGround(section As String, groundElevation As Double, up As Double)
        ' Infinity is on and there is one row: height 3, slope 1, a flat bench 1 wide. The row
        ' repeats every 4 out until the ground at 10, or -10, is met 1 out after the third repeat.
        Dim host As Host = Draw(ConfigFile(section & " True 1 0.5 False 1" & vbLf & "3 1 1 0 False 0 0 0 0 0 """" E """" """" """"" & vbLf &
                                           If(section = "Cut", FillSection, CutSection)), groundElevation)

        ' The up factor flips elevations for fill, so one list serves both sections.
        Assert.Equal({(0.0, 0.0), (3.0, 3 * up), (4.0, 3 * up), (7.0, 6 * up), (8.0, 6 * up), (11.0, 9 * up), (12.0, 9 * up), (13.0, 10 * up)}, host.Points())
        Assert.Equal({"Daylight", "Daylight" & section, "E"}, host.State.Points(7).Codes)
    End Sub

    <Theory>
    <InlineData("Cut", 112.3, 1)>
    <InlineData("Fill", 87.7, -1)>
    Public Sub InfinityRollbackExtendsTheRepeatedLastRowAtItsOwnSlope(section As String, groundElevation As Double, up As Double)
        ' Row 2 (slope 2) repeats; a further repeat would rise only 0.3, so the step from (10, 9) runs on at slope 2.
        Dim host As Host = Draw(ConfigFile(section & " True 2 0.5 False 1" & vbLf & "3 1 2 0 False 0 0 0 0 0 """" """" """" """" """"" & vbLf &
                                           "3 2 1 0 False 0 0 0 0 0 """" """" """" """" """"" & vbLf &
                                           If(section = "Cut", FillSection, CutSection)), groundElevation)

        ' Row 1 gives (3, 3) and its bench (5, 3). Row 2 at slope 2 gives (6.5, 6), then its
        ' repeat gives (9, 9) and (10, 9). Rising the last 3.3 at slope 2 takes 1.65 out, to
        ' 11.65.
        Assert.Equal({(0.0, 0.0), (3.0, 3 * up), (5.0, 3 * up), (6.5, 6 * up), (7.5, 6 * up), (9.0, 9 * up), (10.0, 9 * up), (11.65, 12.3 * up)}, host.Points())
    End Sub

    <Fact>
    Public Sub FixedSlopeOptionGradesTheLastStretch()
        Dim host As Host = Draw(ConfigFile(CutSection.Replace("Cut False 3 0.5 False 1", "Cut False 3 0.5 True 0.5") & FillSection), 110)

        ' From the end of step 1's bench at (8, 5.96), rising 0.5 per unit out.
        Assert.Equal((16.08, 10.0), host.PointWith("DaylightCut"))
    End Sub

    <Fact>
    Public Sub CutDitchThatDoesNotFitIsLeftOutWithAWarning()
        ' Only the ditch's last value changes, from 2 to 1, which leaves the ditch no room on the
        ' bench 2 wide.
        Dim host As Host = Draw(ConfigFile(CutSection.Replace("0.5 0.5 0.5 0 2", "0.5 0.5 0.5 0 1") & FillSection), 110)

        Dim warning = Assert.Single(host.State.Errors)
        Assert.Equal(CorridorErrorLevel.Warning, warning.Level)
        Assert.Equal("The ditch of cut step 1 does not fit on its bench and is left out.", warning.Message)
        ' Without the ditch, the bench of step 1 is one stretch from (6, 6) to (8, 5.96), and the
        ' daylight does not move.
        Assert.Equal({(0.0, 0.0), (6.0, 6.0), (8.0, 5.96), (12.04, 10.0)}, host.Points())
    End Sub

    <Fact>
    Public Sub FillGradesDownWithTheDitchAtTheToe()
        Dim host As Host = Draw(ConfigFile(CutSection & FillSection), 85)

        ' Step 1 falls to (12, -6). The ditch at its toe dips to -6.5, then climbs to the bench at
        ' 13.471, and the bench ends at (15, -6.06). Step 2 reaches (27, -12.06) and its bench
        ' (30, -12.12). The last step falls 2.88 over 5.76, to 35.76.
        Assert.Equal({(0.0, 0.0), (12.0, -6.0), (12.5, -6.5), (13.0, -6.5), (13.471, -6.029), (15.0, -6.06),
                      (27.0, -12.06), (30.0, -12.12), (35.76, -15.0)}, host.Points())
        Assert.Equal({"HingeFill", "Hinge", "FS1"}, host.State.Points(0).Codes)
        Assert.Equal({"FE1", "Ditchtop_In_Fill"}, host.State.Points(1).Codes)
        ' In fill the bench starts where the ditch's outer top meets it.
        Assert.Equal({"BenchIn", "Ditchtop_Out_Fill"}, host.State.Points(4).Codes)
        Assert.Equal({"BenchOut", "FB1"}, host.State.Points(5).Codes)
        Assert.Equal({"Daylight", "Top", "Datum", "FLD1"}, host.State.Links(0).Codes)
        Assert.Equal({"Bench", "Top", "Datum", "FLB1"}, host.State.Links(4).Codes)
        Assert.Equal({"Daylight", "DaylightFill"}, host.State.Points(8).Codes)
        Assert.Equal({"Daylight", "Top", "Datum", "DaylightFill"}, host.State.Links.Last().Codes)
        Assert.Empty(host.State.Errors)
    End Sub

    <Fact>
    Public Sub FillMeetingTheGroundOnABenchKeepsItsDitch()
        Dim host As Host = Draw(ConfigFile(CutSection & FillSection), 93.97)

        ' Ground -6.03 lies on the bench line falling 0.02 per unit from (12, -6), so it is met at
        ' 13.5, past the ditch.
        Assert.Equal({(0.0, 0.0), (12.0, -6.0), (12.5, -6.5), (13.0, -6.5), (13.471, -6.029), (13.5, -6.03)}, host.Points())
        Assert.Equal({"BenchOut", "FB1"}, host.State.Points(5).Codes)
    End Sub

    <Fact>
    Public Sub FillDaylightFallingLessThanTheMinimumHeightExtendsThePreviousStep()
        ' With the fixed slope 0.5, step 2 would end 0.3 below the bench of step 1.
        Dim host As Host = Draw(ConfigFile(CutSection & FillSection.Replace("Fill False 3 0.5 False 0.5", "Fill False 3 0.5 True 0.5")), 93.7)

        ' The ground at -6.3 is met by step 1 running on at 0.5, at 12.6, with no ditch or bench
        ' drawn.
        Assert.Equal({(0.0, 0.0), (12.6, -6.3)}, host.Points())
    End Sub

    <Fact>
    Public Sub FillDitchThatDoesNotFitIsLeftOutWithAWarning()
        ' Only the ditch's third value changes, from 0.5 to 3.
        Dim host As Host = Draw(ConfigFile(CutSection & FillSection.Replace("0.5 1 0.5 0 1", "0.5 1 3 0 1")), 85)

        Assert.Equal("The ditch of fill step 1 does not fit on its bench and is left out.", Assert.Single(host.Messages()))
        ' The bench then runs straight from (12, -6) to (15, -6.06).
        Assert.Equal({(0.0, 0.0), (12.0, -6.0), (15.0, -6.06)}, host.Points().Take(3))
    End Sub

    <Fact>
    Public Sub LeftSideMirrorsTheSection()
        Dim file As String = ConfigFile(CutSection & FillSection)
        Dim right = Draw(file, 112.5).Points()
        Dim left = Draw(file, 112.5, Sub(state) state.ParamsLong.Add("Side", 1)).Points()

        ' Each left point is the matching right point with its offset negated.
        Assert.Equal(right.Select(Function(p) (-p.Item1 + 0.0, p.Item2)), left)
    End Sub

    <Theory>
    <InlineData(0, 6)>
    <InlineData(1, 2)>
    <InlineData(2, 1)>
    <InlineData(3, 3)>
    <InlineData(4, 0)>
    Public Sub LinedMaterialGoesUnderTheChosenLinks(placeLinedMaterial As Long, shapes As Integer)
        ' Option 0 lines all 6 links, as many as options 1, 2 and 3 together (2 + 1 + 3). Option
        ' 4, the default, lines none.
        Dim host As Host = Draw(ConfigFile(CutSection & FillSection), 110, Sub(state)
                                                                            state.ParamsLong.Add("PlaceLinedMaterial", placeLinedMaterial)
                                                                              state.ParamsString.Add("MaterialName", "Lining")
                                                                          End Sub)

        Assert.Equal(shapes, host.State.Shapes.Count)
        Assert.All(host.State.Shapes, Sub(s) Assert.Equal("Lining", s.Code))
        ' Each lining shape is closed by four links.
        Assert.All(host.State.Shapes, Sub(s) Assert.Equal(4, s.Links.Length))
    End Sub

    <Fact>
    Public Sub MaterialThicknessAtOrBelowZeroIsRecordedAndReplaced()
        Dim host As Host = Draw(ConfigFile(CutSection & FillSection), 112.5, Sub(state)
                                                                              state.ParamsLong.Add("PlaceLinedMaterial", 1)
                                                                              state.ParamsDouble.Add("MaterialThickness", 0)
                                                                          End Sub)

        Assert.Equal("MaterialThickness", Assert.Single(host.Messages()))
        ' The zero is recorded under the input name and replaced in the state by the default 0.15.
        Assert.Equal(0.15, host.State.ParamsDouble.Value("MaterialThickness"))
        ' Under the first 1:1 slope, 0.15 square to it.
        Assert.Contains((0.106, -0.106), host.Points())
    End Sub

    <Fact>
    Public Sub WithoutTargetSurfaceNothingIsDrawn()
        Dim host As New Host()
        ' No ground is mapped, so the surface lookup is recorded as a Warning and nothing is
        ' drawn.
        host.Draw(New DaylightWithExternalFile(), Sub(state) state.ParamsString.Add("FileName", ConfigFile(CutSection & FillSection)))

        Dim warning = Assert.Single(host.State.Errors)
        Assert.Equal(CorridorError.LogicalNameNotFound, warning.Error)
        Assert.Equal(CorridorErrorLevel.Warning, warning.Level)
        Assert.Empty(host.State.Points)
    End Sub

End Class
