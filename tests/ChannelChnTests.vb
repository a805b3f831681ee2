Imports Autodesk.Civil.Runtime
Imports C3DChnStockSubassemblies
Imports Xunit

Public Class ChannelChnTests

    <Fact>
    Public Sub DeclaresItsTargetsAndInputs()
        ' Two targets are declared under ParamsLong: the profile target Depth and the surface
        ' target ExistingSurface, each checked against the value it is stored with.
        Dim names As New CorridorState()
        Dim channel As New ChannelChn()
        channel.GetLogicalNames(names)
        Assert.Equal(3, names.ParamsLong.Value("Depth"))
        Assert.Equal(1, names.ParamsLong.Value("ExistingSurface"))

        Dim inputs As New CorridorState()
        channel.GetInputParameters(inputs)
        ' Nineteen double inputs are declared. The layout numbers in the next test follow from the
        ' three defaults pinned here.
        Assert.Equal(19, inputs.ParamsDouble.Count)
        Assert.Equal(10, inputs.ParamsDouble.Value("Depth"))
        Assert.Equal(2, inputs.ParamsDouble.Value("SideSlope"))
        Assert.Equal(0.3, inputs.ParamsDouble.Value("DitchBottomThickness"))
    End Sub

    <Fact>
    Public Sub LayoutDrawsTheWholeSectionWithDitchesAndFullCushion()
        ' Layout mode has no surface and no profile, so the default depth of 10 is used and both
        ' sides get a full bench with a ditch.
        Dim host As New Host(CorridorMode.Layout)
        host.Draw(New ChannelChn())

        ' The bottom half-width is 10.5 and the side rises 2 per unit out, so depth 10 puts the
        ' top at 10.5 + 10 / 2 = 15.5. The bench adds 5 more, out to 20.5.
        Assert.Equal((15.5, 10.0), host.PointWith("Channel_Top_Right"))
        Assert.Equal((-15.5, 10.0), host.PointWith("Channel_Top_Left"))
        Assert.Equal((20.5, 10.0), host.PointWith("Channel_Out_Right"))
        Assert.Equal((-20.5, 10.0), host.PointWith("Channel_Out_Left"))
        ' The cushion side rises 10.02 over 5.01, the same slope of 2 as the channel side, so it
        ' runs parallel to it.
        Assert.Equal({((-15.705, 9.74), (-10.695, -0.28))}, host.LinksWith("Cushion_Bottom_Left"))
        Assert.Equal({((-10.695, -0.28), (10.695, -0.28))}, host.LinksWith("Cushion_Bottom"))
        Assert.Equal({((10.695, -0.28), (15.705, 9.74))}, host.LinksWith("Cushion_Bottom_Right"))
        Dim points = host.Points()
        For Each corner In {(15.8, 10.0), (16.0, 10.5), (-15.8, 10.0), (-16.0, 10.5)}
            Assert.Contains(corner, points)
        Next
        Assert.Equal(11, host.State.Shapes.Count)
        ' The right ditch is one closed shape made of eight links.
        Assert.Contains(host.State.Shapes, Function(s) s.Code = "Ditch_Right" AndAlso s.Links.Length = 8)
        Assert.Empty(host.State.Errors)
    End Sub

    <Fact>
    Public Sub CorridorRunTakesDepthFromTheProfileAndTestsTheGround()
        ' The ground is high on the left and falls below the channel on the right.
        Dim host As New Host()
        ' Relative to the origin at 100, the ground stands 15 high up to offset 0, falls to -4 at
        ' offset 12, and stays at -4 beyond that.
        host.Ground("ExistingSurface", -40, 115, 0, 115, 12, 96, 40, 96)
        host.Profile("Depth", 0, 112.5, 100, 112.5)
        host.Draw(New ChannelChn())

        ' Depth is the profile elevation 112.5 less the origin elevation 100.
        Assert.Equal(12.5, host.State.ParamsDouble.Value("Depth"))
        ' The top is at 10.5 + 12.5 / 2 = 16.75.
        Assert.Equal((16.75, 12.5), host.PointWith("Channel_Top_Right"))
        ' A ditch only where the ground is above the bench's end, the bench full width elsewhere.
        Assert.Contains(host.State.Shapes, Function(s) s.Code = "Ditch_Left")
        ' On the right the ground at -4 lies below the bench at 12.5, so there is no ditch and the
        ' bench reaches 16.75 + 5 = 21.75.
        Assert.DoesNotContain(host.State.Shapes, Function(s) s.Code = "Ditch_Right")
        Assert.Equal((21.75, 12.5), host.PointWith("Channel_Out_Right"))
        ' The cushion is cut where it leaves the ground, and left out where it is wholly above it.
        Assert.Single(host.LinksWith("Cushion_Bottom_Left"))
        ' The bottom link stops where the ground line meets elevation -0.28. Solving 15 - 19x / 12
        ' = -0.28 gives x = 9.651.
        Assert.Equal({((-10.695, -0.28), (9.651, -0.28))}, host.LinksWith("Cushion"))
        Assert.Empty(host.LinksWith("Cushion_Bottom"))
        Assert.Empty(host.LinksWith("Cushion_Bottom_Right"))
        Assert.Empty(host.State.Errors)
    End Sub

    <Fact>
    Public Sub CushionSideLinkIsCutAtTheGround()
        Dim host As New Host()
        ' The ground is level, 8 above the origin.
        host.Ground("ExistingSurface", -40, 108, 40, 108)
        host.Draw(New ChannelChn())

        ' The side link rises from (-10.695, -0.28) at slope 2 and reaches elevation 8 after 8.28
        ' / 2 = 4.14 out, at 14.835. Both side links carry the Cushion code.
        Assert.Equal({((-14.835, 8.0), (-10.695, -0.28))}, host.LinksWith("Cushion").Take(1))
        Assert.Equal(((10.695, -0.28), (14.835, 8.0)), host.LinksWith("Cushion").Last())
    End Sub

    <Fact>
    Public Sub ValuesOutOfRangeAreRecordedAndReplaced()
        Dim host As New Host(CorridorMode.Layout)
        ' Inputs set here come after the defaults and replace them, so the out-of-range values
        ' reach Draw.
        host.Draw(New ChannelChn(), Sub(state)
                                        state.ParamsDouble.Add("BottomW", 0)
                                        state.ParamsDouble.Add("DitchBottomW", -1)
                                        state.ParamsDouble.Add("DitchInnerLiningW", 0)
                                    End Sub)

        ' Errors are recorded in input order. BottomW must be above zero, while DitchBottomW may
        ' be zero but not negative, so each gets its own error kind. A zero lining width raises
        ' none.
        Assert.Equal({CorridorError.ValueShouldNotBeLessThanOrEqualToZero, CorridorError.ValueShouldNotBeLessThanZero},
                     host.State.Errors.Select(Function(e) e.Error))
        Assert.Equal({"width of bottom", "bottom width of ditch"}, host.Messages())
        ' The replaced bottom width gives the same 10.5 half-width as the default.
        Assert.Equal((10.5, 0.0), host.PointWith("Channel_Bottom_Right"))
        ' A zero lining width is allowed: the ditch starts 0.7 before the bench's end.
        Assert.Contains((19.8, 9.2), host.Points())
    End Sub

    <Fact>
    Public Sub BenchNarrowerThanTheDitchDrawsNothing()
        Dim host As New Host(CorridorMode.Layout)
        ' A bench of 0.9 is too narrow for the ditch, so one error is recorded and no point at all
        ' is drawn.
        host.Draw(New ChannelChn(), Sub(state) state.ParamsDouble.Add("BenchW", 0.9))

        Assert.Equal(CType(-2147221481, CorridorError), Assert.Single(host.State.Errors).Error)
        Assert.Equal("width of bench", host.Messages()(0))
        Assert.Empty(host.State.Points)
    End Sub

    <Fact>
    Public Sub ProfileAtOrBelowTheOriginDrawsNothing()
        Dim host As New Host()
        host.Ground("ExistingSurface", -40, 108, 40, 108)
        ' A profile at 100 gives a depth of 0, which is rejected with the input name as its
        ' message.
        host.Profile("Depth", 0, 100, 100, 100)
        host.Draw(New ChannelChn())

        Assert.Equal("Depth", Assert.Single(host.State.Errors).Message)
        Assert.Empty(host.State.Points)
    End Sub

    <Fact>
    Public Sub CorridorRunWithoutExistingSurfaceDrawsNothing()
        Dim host As New Host()
        ' No surface is mapped, so the ExistingSurface lookup fails. It is recorded at Error
        ' level, where the daylight subassembly records the same failure as a Warning.
        host.Draw(New ChannelChn())

        Dim recorded = Assert.Single(host.State.Errors)
        Assert.Equal(CorridorError.LogicalNameNotFound, recorded.Error)
        Assert.Equal(CorridorErrorLevel.Error, recorded.Level)
        Assert.Empty(host.State.Points)
    End Sub

End Class
