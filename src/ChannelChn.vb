' Draws one cross-section of a lined trapezoidal channel as a Civil 3D corridor subassembly built
' on SATemplate. The two Get overrides register logical names and default double parameters, and
' DrawImplement reads them back by the same string keys, falling back to the class constants when
' a read fails or a value is out of range. DrawImplement then works outward from the flowline at
' offset and elevation zero: bottom slab, sloped side linings, benches with two pave layers,
' ditches, curbs and a cushion datum line. Outside Layout mode it takes the depth from a target
' profile and tests points against an existing surface to choose ditch and cushion geometry.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime

''' <summary>
''' Every field is a constant default in the units of the corridor cross-section; the worked numbers
''' in DrawImplement's comments all use these defaults.
''' </summary>
Public Class ChannelChn
    Inherits SATemplate
    ''' <summary>
    ''' Default rise from the channel bottom to the top of each side lining. When a target profile
    ''' is assigned, DrawImplement replaces it with the profile's elevation minus the origin
    ''' elevation.
    ''' </summary>
    Private Const Depth As Double = 10
    ''' <summary>
    ''' Full bottom width, split evenly about the flowline, so the default puts the bottom edges at
    ''' offsets -10.5 and 10.5.
    ''' </summary>
    Private Const BottomW As Double = 21
    ''' <summary>
    ''' Used below as rise per unit of run of the side linings: with Depth 10 and SideSlope 2 the
    ''' lining's top edge sits 5 outside its bottom edge. Declared Integer, but it is widened to
    ''' Double when stored and read.
    ''' </summary>
    Private Const SideSlope As Integer = 2
    ''' <summary>
    ''' Height of the block that hangs below each bottom edge; the bottom slab outline drops this
    ''' far at its two outer ends.
    ''' </summary>
    Private Const RetainBlockH As Double = 0.65
    ''' <summary>
    ''' Width of each hanging block, measured inward from the bottom edge, so the default inner
    ''' block faces sit at offsets ±10.05.
    ''' </summary>
    Private Const RetainBlockW As Double = 0.45
    ''' <summary>
    ''' Thickness of the bottom lining between the blocks; the blocks' inner top corners sit at
    ''' elevation -BottomLiningD, -0.08 by default.
    ''' </summary>
    Private Const BottomLiningD As Double = 0.08
    ''' <summary>
    ''' Side lining thickness measured square to the slope; DrawImplement turns it into a vertical
    ''' drop of SideSlopeD·sqrt(1+SideSlope²), 0.1·sqrt(5) ≈ 0.2236 by default.
    ''' </summary>
    Private Const SideSlopeD As Double = 0.1
    ''' <summary>
    ''' Full bench width from the top of the side lining to the channel's outer point, with any
    ''' ditch inside it. It must be at least the ditch's three widths together (1.0 by default) or
    ''' nothing is drawn.
    ''' </summary>
    Private Const BenchW As Integer = 5
    ''' <summary>
    ''' Thickness of the upper pave layer, measured down from the bench top.
    ''' </summary>
    Private Const Pave1D As Double = 0.06
    ''' <summary>
    ''' Thickness of the lower pave layer under the upper one; its bottom face is where the cushion
    ''' line behind the lining ends.
    ''' </summary>
    Private Const Pave2D As Double = 0.2
    ''' <summary>
    ''' Curb width, laid outward from the curb's inner face.
    ''' </summary>
    Private Const CurbW As Double = 0.2
    ''' <summary>
    ''' Curb height, measured up from the bench top elevation.
    ''' </summary>
    Private Const CurbH As Double = 0.5
    ''' <summary>
    ''' Gap from the top outer corner of the side lining to the curb's inner face.
    ''' </summary>
    Private Const BufferW As Double = 0.3
    ''' <summary>
    ''' Cushion thickness, used twice: below the bottom slab's inner block corners and as the offset
    ''' of the line drawn behind each side lining.
    ''' </summary>
    Private Const CutCushionD As Double = 0.2
    ''' <summary>
    ''' Depth of the ditch's open channel, measured down from the bench top.
    ''' </summary>
    Private Const DitchD As Double = 0.5
    ''' <summary>
    ''' Width of the ditch's open bottom, between its inner and outer linings.
    ''' </summary>
    Private Const DitchBottomW As Double = 0.4
    ''' <summary>
    ''' Width of the ditch wall nearer the channel.
    ''' </summary>
    Private Const DitchInnerLiningW As Double = 0.3
    ''' <summary>
    ''' Width of the ditch wall farther from the channel; its outer face is the channel's outer
    ''' point.
    ''' </summary>
    Private Const DitchOuterLiningW As Double = 0.3
    ''' <summary>
    ''' Thickness of the ditch floor below the open bottom, so the ditch outline reaches DitchD +
    ''' DitchBottomThickness (0.8 by default) below the bench top.
    ''' </summary>
    Private Const DitchBottomThickness As Double = 0.3
    ''' <summary>
    ''' Adds two logical names after the base class ones: "Depth", which DrawImplement resolves
    ''' through ParamsProfile, and "ExistingSurface", which it resolves through ParamsSurface.
    ''' </summary>
    Protected Overloads Overrides Sub GetLogicalNamesImplement(ByVal corridorState As CorridorState)
        MyBase.GetLogicalNamesImplement(corridorState)

        With corridorState.ParamsLong
            .Add("Depth", 3).DisplayName = "Depth of Channel"
            .Add("ExistingSurface", 1).DisplayName = "Existing Surface"
        End With

    End Sub

    ''' <summary>
    ''' Registers each dimension under the exact key DrawImplement reads, seeded with the class
    ''' constant, so a key renamed in one place must change in both.
    ''' </summary>
    Protected Overloads Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)

        MyBase.GetInputParametersImplement(corridorState)

        With corridorState.ParamsDouble
            .Add("Depth", Depth)
            .Add("BottomW", BottomW)
            ' SideSlope is an Integer constant and is stored here as a Double.
            .Add("SideSlope", SideSlope)
            .Add("RetainBlockH", RetainBlockH)
            .Add("RetainBlockW", RetainBlockW)
            .Add("BottomLiningD", BottomLiningD)
            .Add("SideSlopeD", SideSlopeD)
            ' BenchW is also an Integer constant stored as a Double.
            .Add("BenchW", BenchW)
            .Add("Pave1D", Pave1D)
            .Add("Pave2D", Pave2D)
            .Add("CurbW", CurbW)
            .Add("CurbH", CurbH)
            .Add("BufferW", BufferW)
            .Add("CutCushionD", CutCushionD)
            .Add("DitchD", DitchD)
            .Add("DitchBottomW", DitchBottomW)
            .Add("DitchInnerLiningW", DitchInnerLiningW)
            .Add("DitchOuterLiningW", DitchOuterLiningW)
            .Add("DitchBottomThickness", DitchBottomThickness)
        End With


    End Sub

    ''' <summary>
    ''' Adds no outputs of its own; DrawImplement still ends by passing the depth it used back to
    ''' ParamsDouble under "Depth".
    ''' </summary>
    Protected Overloads Overrides Sub GetOutputParametersImplement(ByVal corridorState As CorridorState)
        MyBase.GetOutputParametersImplement(corridorState)
    End Sub

    ''' <summary>
    ''' Runs in fixed order: read the parameters, validate them, take depth from the profile and
    ''' register the surface, then add points, links and shapes from the flowline outward. Later
    ''' steps use point objects made by earlier ones, so the order matters. Each Exit Sub stops
    ''' drawing at the point it is reached, and any points and links already added stay in the
    ''' collections. At the end it passes the depth it used, which may come from the profile, back
    ''' to ParamsDouble under "Depth".
    ''' </summary>
    Protected Overloads Overrides Sub DrawImplement(ByVal corridorState As CorridorState)
        With corridorState
            ' get input parameters
            Dim paramDoubleCollection As ParamDoubleCollection = corridorState.ParamsDouble
            ' The "Depth" entry here is the optional target profile, separate from the numeric
            ' "Depth" in ParamsDouble.
            Dim paramProfileCollection As ParamProfileCollection = corridorState.ParamsProfile
            ' The "ExistingSurface" entry is read again at each surface test below rather than
            ' once.
            Dim paramSurfaceCollection As ParamSurfaceCollection = corridorState.ParamsSurface

            ' These locals share the names of the class constants and hide them inside this
            ' method, so the defaults are reached as ChannelChn.Name.
            Dim Depth As Double
            Dim BottomW As Double
            Dim SideSlope As Double
            Dim RetainBlockH As Double
            Dim RetainBlockW As Double
            Dim BottomLiningD As Double
            Dim SideSlopeD As Double
            Dim BenchW As Double
            Dim Pave1D As Double
            Dim Pave2D As Double
            Dim CurbW As Double
            Dim CurbH As Double
            Dim BufferW As Double
            Dim CutCushionD As Double
            Dim DitchD As Double
            Dim DitchBottomW As Double
            Dim DitchInnerLiningW As Double
            Dim DitchOuterLiningW As Double
            Dim DitchBottomThickness As Double

            ' Each read is wrapped on its own, so a missing or unreadable parameter falls back to
            ' its own constant without affecting the others.
            Try
                Depth = paramDoubleCollection.Value("Depth")
            Catch
                Depth = ChannelChn.Depth
            End Try
            Try
                BottomW = paramDoubleCollection.Value("BottomW")
            Catch
                BottomW = ChannelChn.BottomW
            End Try
            Try
                SideSlope = paramDoubleCollection.Value("SideSlope")
            Catch
                SideSlope = ChannelChn.SideSlope
            End Try
            Try
                RetainBlockH = paramDoubleCollection.Value("RetainBlockH")
            Catch
                RetainBlockH = ChannelChn.RetainBlockH
            End Try
            Try
                RetainBlockW = paramDoubleCollection.Value("RetainBlockW")
            Catch
                RetainBlockW = ChannelChn.RetainBlockW
            End Try
            Try
                BottomLiningD = paramDoubleCollection.Value("BottomLiningD")
            Catch
                BottomLiningD = ChannelChn.BottomLiningD
            End Try
            Try
                SideSlopeD = paramDoubleCollection.Value("SideSlopeD")
            Catch
                SideSlopeD = ChannelChn.SideSlopeD
            End Try
            Try
                BenchW = paramDoubleCollection.Value("BenchW")
            Catch
                BenchW = ChannelChn.BenchW
            End Try
            Try
                Pave1D = paramDoubleCollection.Value("Pave1D")
            Catch
                Pave1D = ChannelChn.Pave1D
            End Try
            Try
                Pave2D = paramDoubleCollection.Value("Pave2D")
            Catch
                Pave2D = ChannelChn.Pave2D
            End Try
            Try
                CurbW = paramDoubleCollection.Value("CurbW")
            Catch
                CurbW = ChannelChn.CurbW
            End Try
            Try
                CurbH = paramDoubleCollection.Value("CurbH")
            Catch
                CurbH = ChannelChn.CurbH
            End Try
            Try
                BufferW = paramDoubleCollection.Value("BufferW")
            Catch
                BufferW = ChannelChn.BufferW
            End Try
            Try
                CutCushionD = paramDoubleCollection.Value("CutCushionD")
            Catch
                CutCushionD = ChannelChn.CutCushionD
            End Try
            Try
                DitchD = paramDoubleCollection.Value("DitchD")
            Catch
                DitchD = ChannelChn.DitchD
            End Try
            Try
                DitchBottomW = paramDoubleCollection.Value("DitchBottomW")
            Catch
                DitchBottomW = ChannelChn.DitchBottomW
            End Try
            Try
                DitchInnerLiningW = paramDoubleCollection.Value("DitchInnerLiningW")
            Catch
                DitchInnerLiningW = ChannelChn.DitchInnerLiningW
            End Try
            Try
                DitchOuterLiningW = paramDoubleCollection.Value("DitchOuterLiningW")
            Catch
                DitchOuterLiningW = ChannelChn.DitchOuterLiningW
            End Try
            Try
                DitchBottomThickness = paramDoubleCollection.Value("DitchBottomThickness")
            Catch
                DitchBottomThickness = ChannelChn.DitchBottomThickness
            End Try


            ' initialize error checking
            If Depth <= 0.0 Then
                ' Each failed range check records an error and then carries on with the default,
                ' so one bad value still gives a full drawing.
                Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanOrEqualToZero, "depth of channel", "ChannelChn")
                Depth = ChannelChn.Depth
            End If
            If BottomW <= 0.0 Then
                Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanOrEqualToZero, "width of bottom", "ChannelChn")
                BottomW = ChannelChn.BottomW
            End If
            ' A zero slope would divide Depth by zero when the lining's top offset is computed,
            ' and the bend lines would not meet the level cushion line.
            If SideSlope <= 0.0 Then
                Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanOrEqualToZero, "x:1 slope for Channel side slope", "ChannelChn")
                SideSlope = ChannelChn.SideSlope
            End If
            If RetainBlockH <= 0.0 Then
                Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanOrEqualToZero, "height of retain block", "ChannelChn")
                RetainBlockH = ChannelChn.RetainBlockH
            End If
            If RetainBlockW <= 0.0 Then
                Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanOrEqualToZero, "width of retain block", "ChannelChn")
                RetainBlockW = ChannelChn.RetainBlockW
            End If

            ' The bottom lining must stay thinner than RetainBlockH or the inner block corners
            ' rise above the bottom surface.
            If BottomLiningD <= 0.0 Then
                Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanOrEqualToZero, "depth of channel¡¯s bottom lining", "ChannelChn")
                BottomLiningD = ChannelChn.BottomLiningD
            End If
            If SideSlopeD <= 0.0 Then
                Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanOrEqualToZero, "depth of side lining", "ChannelChn")
                SideSlopeD = ChannelChn.SideSlopeD
            End If

            ' Zero is rejected here, and the bench-versus-ditch check below then needs BenchW of
            ' at least the combined ditch widths.
            If BenchW <= 0.0 Then
                Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanOrEqualToZero, " width of bench", "ChannelChn")
                BenchW = ChannelChn.BenchW
            End If
            If Pave1D <= 0.0 Then
                Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanOrEqualToZero, "depth of bench¡¯s up pave", "ChannelChn")
                Pave1D = ChannelChn.Pave1D
            End If
            ' Same range rule as the other depth checks, with the error code given as a number
            ' cast to CorridorError.
            If Pave2D <= 0 Then
                Utilities.RecordError(corridorState, CType(-2147221480, CorridorError), "depth of bench¡¯s down pave", "ChannelChn")
                Pave2D = ChannelChn.Pave2D
            End If
            If CurbW <= 0.0 Then
                Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanOrEqualToZero, "width of curb which is on bench pave", "ChannelChn")
                CurbW = ChannelChn.CurbW
            End If
            If CurbH <= 0.0 Then
                Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanOrEqualToZero, "height of curb", "ChannelChn")
                CurbH = ChannelChn.CurbH
            End If
            If BufferW <= 0.0 Then
                Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanOrEqualToZero, "distance between the edge of bench and the edge of curb", "ChannelChn")
                BufferW = ChannelChn.BufferW
            End If
            If CutCushionD <= 0.0 Then
                Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanOrEqualToZero, "thickness of cushion", "ChannelChn")
                CutCushionD = ChannelChn.CutCushionD
            End If

            If DitchD <= 0.0 Then
                Utilities.RecordError(corridorState, CType(-2147221480, CorridorError), "ditch¡¯s depth", "ChannelChn")
                DitchD = ChannelChn.DitchD
            End If
            ' The ditch dimensions use a strict less-than test, so zero passes, and a zero width
            ' simply makes that part of the ditch outline collapse.
            If DitchBottomW < 0.0 Then
                Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanZero, "bottom width of ditch", "ChannelChn")
                DitchBottomW = ChannelChn.DitchBottomW
            End If
            If DitchInnerLiningW < 0.0 Then
                Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanZero, "inner lining width of ditch", "ChannelChn")
                DitchInnerLiningW = ChannelChn.DitchInnerLiningW
            End If
            If DitchOuterLiningW < 0.0 Then
                Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanZero, "outer lining width of ditch", "ChannelChn")
                DitchOuterLiningW = ChannelChn.DitchOuterLiningW
            End If
            If DitchBottomThickness < 0.0 Then
                Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanZero, "bottom thickness of ditch", "ChannelChn")
                DitchBottomThickness = ChannelChn.DitchBottomThickness
            End If


            ' Checks the bench against the values after defaults have been applied. With defaults,
            ' 5 ≥ 0.4 + 0.3 + 0.3 = 1.0 passes. A smaller bench would give the reduced bench width
            ' below a negative value, so the method stops before adding any geometry.
            If BenchW < (DitchBottomW + DitchInnerLiningW + DitchOuterLiningW) Then
                Utilities.RecordError(corridorState, CType(-2147221481, CorridorError), "width of bench", "ChannelChn")
                Exit Sub
            End If


            ' Filled by GetAlignmentAndOrigin; every surface query below adds originPointInMem's
            ' offset and elevation to a local point, and every surface result subtracts them
            ' again.
            Dim stationAlignmentId As ObjectId
            Dim originPointInMem As PointInMem = New PointInMem
            ' Stays True in Layout mode, which gives the ditch layout.
            Dim existingSurfaceAboveTopEdgeOfChannel As Boolean = True
            Utilities.GetAlignmentAndOrigin(corridorState, stationAlignmentId, originPointInMem)

            ' depth of channel from the target profile
            If Not corridorState.Mode = CorridorMode.Layout Then
                ' Profile and surface work happens only outside Layout mode; in Layout mode the
                ' numeric Depth is used and no surface is consulted.
                Dim depthProfileId As ObjectId
                Dim depthProfile As Profile
                Dim depthDistance As Double
                Dim depthStation As Double
                Dim existingSurface As ObjectId
                depthProfile = Nothing
                ' Any failure here, including no profile being assigned, falls into the empty
                ' Catch and leaves the numeric Depth in force.
                Try
                    depthProfileId = paramProfileCollection.Value("Depth")
                    Dim transactionManager As Autodesk.AutoCAD.DatabaseServices.TransactionManager = HostApplicationServices.WorkingDatabase.TransactionManager
                    ' Opens the profile read-only through the working database's transaction
                    ' manager.
                    depthProfile = CType(transactionManager.GetObject(depthProfileId, OpenMode.ForRead, False), Profile)
                    If Not depthProfile = Nothing Then
                        ' The profile can sit on a different alignment than the corridor, so the
                        ' current station is mapped across before sampling.
                        Dim profileAlignment As Alignment = CType(transactionManager.GetObject(depthProfile.AlignmentId, OpenMode.ForRead, False), Alignment)
                        Dim stationAlignment As Alignment = CType(transactionManager.GetObject(stationAlignmentId, OpenMode.ForRead, False), Alignment)
                        ' Finds the station on the profile's alignment that lines up with the
                        ' current corridor station; the distance result is not used afterward.
                        stationAlignment.DistanceToAlignment(corridorState.CurrentStation, profileAlignment, CType(0, AlignmentSide), depthDistance, depthStation)
                        ' Depth becomes relative to the subassembly origin: a profile elevation of
                        ' 105 over an origin at 95 gives Depth 10.
                        Depth = depthProfile.ElevationAt(depthStation) - originPointInMem.Elevation
                        ' Unlike the earlier checks there is no fallback here; a profile at or
                        ' below the origin stops the draw before any point is added.
                        If Depth <= 0.0 Then
                            Utilities.RecordError(corridorState, CType(-2147221481, CorridorError), "Depth", "ChannelChn")
                            Exit Sub
                        End If
                    End If
                Catch
                End Try
                ' This surface registration is needed before drawing; if the surface cannot be
                ' read, nothing is drawn.
                Try
                    ' register the surface with the CorridorState instance
                    existingSurface = paramSurfaceCollection.Value("ExistingSurface")
                    ' The Boolean result is ignored; the call is made for its effect on
                    ' corridorState.
                    corridorState.IsAboveSurface(existingSurface, stationAlignmentId, originPointInMem)
                Catch ' existing surface
                    Utilities.RecordError(corridorState, CorridorError.LogicalNameNotFound, "Existing Surface", "ChannelChn")
                    Exit Sub
                End Try
            End If

            ' All geometry below goes into these three collections in offsets and elevations
            ' relative to the origin.
            Dim pointCollection As PointCollection = corridorState.Points
            Dim linkCollection As LinkCollection = corridorState.Links
            Dim shapeCollection As ShapeCollection = corridorState.Shapes

            Dim tmpPointInMem As PointInMem = New PointInMem
            ' Holds a fixed set of key points by index, so later code can refer back to them after
            ' the working arrays are re-dimensioned.
            Dim pointArray(14) As Point
            Dim leftBendPointInMem As PointInMem = New PointInMem
            Dim cush2LeftPointInMem As PointInMem = New PointInMem
            Dim cush2RightPointInMem As PointInMem = New PointInMem
            Dim rightBendPointInMem As PointInMem = New PointInMem

            ' offsetArray and elevationArray are parallel coordinate lists for one part at a time;
            ' they, pointArray1 and linkArray are re-dimensioned and reused for each part.
            Dim offsetArray(9) As Double
            Dim elevationArray(9) As Double
            Dim pointArray1(9) As Point
            Dim linkArray(8) As Link
            Dim point2dArray() As Point2d

            ' Bottom slab outline with defaults: 0 (-10.5, 0), 1 (10.5, 0), 2 (10.5, -0.65), 3
            ' (10.05, -0.65), 4 (10.05, -0.08), 5 (-10.05, -0.08), 6 (-10.05, -0.65), 7 (-10.5,
            ' -0.65).
            offsetArray(0) = -BottomW / 2.0
            elevationArray(0) = 0.0
            offsetArray(1) = BottomW / 2.0
            elevationArray(1) = 0.0
            offsetArray(2) = offsetArray(1)
            ' From the right bottom edge the outline drops the block height.
            elevationArray(2) = elevationArray(1) - RetainBlockH
            ' Steps inward by the block width at the block's underside.
            offsetArray(3) = offsetArray(2) - RetainBlockW
            elevationArray(3) = elevationArray(2)
            offsetArray(4) = offsetArray(3)
            ' Rises back up to the underside of the bottom lining, RetainBlockH - BottomLiningD
            ' above the block bottom.
            elevationArray(4) = elevationArray(3) + RetainBlockH - BottomLiningD
            ' The left block mirrors the right one; indices 5 to 7 are filled from 7 backward so
            ' the outline stays in order when walked 0 to 7.
            offsetArray(7) = offsetArray(0)
            elevationArray(7) = elevationArray(0) - RetainBlockH
            offsetArray(6) = offsetArray(7) + RetainBlockW
            elevationArray(6) = elevationArray(7)
            offsetArray(5) = offsetArray(6)
            elevationArray(5) = elevationArray(6) + RetainBlockH - BottomLiningD

            ' Flowline point at the origin, added as a point but not part of the slab outline.
            offsetArray(8) = 0.0
            elevationArray(8) = 0.0

            ' Points 0 to 8 are added, so the flowline point exists even though no link uses it.
            For i As Integer = 0 To 8
                pointArray1(i) = pointCollection.Add(offsetArray(i), elevationArray(i), "")
            Next i

            ' The flowline and the two bottom edges carry codes so they can be picked out in the
            ' corridor.
            pointArray1(8).Codes.Add(CodesSpecific.Codes.ChannelFlowline.Code)
            pointArray1(0).Codes.Add(CodesSpecific.Codes.Channel_Bottom_Left.Code)
            pointArray1(1).Codes.Add(CodesSpecific.Codes.Channel_Bottom_Right.Code)
            ' Links each point to the next and closes 7 back to 0, giving the eight-sided closed
            ' outline the shape needs.
            For i As Integer = 0 To 7
                Dim iPlusOne As Integer = i + 1
                If iPlusOne > 7 Then
                    iPlusOne = 0
                End If
                linkArray(i) = linkCollection.Add(pointArray1(i), pointArray1(iPlusOne), "")
            Next i

            ' Link 0 runs from the left to the right bottom edge and is the only slab link that
            ' carries surface codes.
            linkArray(0).Codes.Add(CodesSpecific.Codes.Channe_Bottom.Code)
            linkArray(0).Codes.Add(CodesSpecific.Codes.Channel.Code)
            linkArray(0).Codes.Add(CodesSpecific.Codes.Channel_Structure.Code)
            linkArray(0).Codes.Add(CodesSpecific.Codes.Top.Code)

            ' The shape is built from the whole link array, including its trailing unused slot.
            shapeCollection.Add(linkArray, CodesSpecific.Codes.Channe_Bottom.Code)
            ' Kept because pointArray1 is re-dimensioned next, and the side linings start from
            ' these two corners.
            Dim bottomRightPoint As Point = pointArray1(1)
            Dim bottomLeftPoint As Point = pointArray1(0)


            ' Copies the slab corners into the key point array before pointArray1 is reused.
            pointArray(11) = pointArray1(7)
            pointArray(10) = pointArray1(6)
            pointArray(9) = pointArray1(5)
            pointArray(8) = pointArray1(4)
            pointArray(7) = pointArray1(3)
            pointArray(6) = pointArray1(2)

            ' The cushion's lower face lies CutCushionD below the inner block corners: with
            ' defaults, from (-10.05, -0.28) to (10.05, -0.28).
            cush2LeftPointInMem.Offset = pointArray(9).Offset
            cush2LeftPointInMem.Elevation = pointArray(9).Elevation - CutCushionD
            cush2RightPointInMem.Offset = pointArray(8).Offset
            cush2RightPointInMem.Elevation = pointArray(8).Elevation - CutCushionD

            Dim cush2LeftPoint2D As Point2d = New Point2d(cush2LeftPointInMem.Offset, cush2LeftPointInMem.Elevation)
            Dim cush2RightPoint2D As Point2d = New Point2d(cush2RightPointInMem.Offset, cush2RightPointInMem.Elevation)
            ' This level line is later cut by both bend lines to find where the cushion turns up
            ' behind each side lining.
            Dim cush2Line2d As Line2d = New Line2d(cush2LeftPoint2D, cush2RightPoint2D)

            ' right side lining
            ReDim offsetArray(4)
            ' Right side lining: with defaults its corners are (10.5, 0), (15.5, 10), (15.5,
            ' 9.7764) and (10.5, -0.2236).
            ReDim elevationArray(4)
            ReDim pointArray1(4)
            ReDim linkArray(4)

            offsetArray(0) = bottomRightPoint.Offset
            elevationArray(0) = bottomRightPoint.Elevation
            ' Top edge sits Depth/SideSlope outside the bottom edge, 10/2 = 5 with defaults.
            offsetArray(1) = offsetArray(0) + (Depth / SideSlope)
            elevationArray(1) = elevationArray(0) + Depth
            offsetArray(2) = offsetArray(1)
            ' Vertical drop that gives a perpendicular thickness of SideSlopeD on a face rising
            ' SideSlope per unit run: sqrt(0.01 × 5) ≈ 0.2236.
            elevationArray(2) = elevationArray(1) - Math.Sqrt((SideSlopeD * SideSlopeD) * (1.0 + (SideSlope * SideSlope)))
            offsetArray(3) = offsetArray(0)
            ' The back lower corner sits straight under the bottom edge, so the lining's back face
            ' is parallel to its front face.
            elevationArray(3) = elevationArray(0) - Math.Sqrt((SideSlopeD * SideSlopeD) * (1.0 + (SideSlope * SideSlope)))

            For i As Integer = 0 To 3
                pointArray1(i) = pointCollection.Add(offsetArray(i), elevationArray(i), "")
            Next i

            ' Point 1, the top of the lining face, is the channel's right top edge and the start
            ' of the bench.
            pointArray1(1).Codes.Add(CodesSpecific.Codes.Channel_Top_Right.Code)

            ' Closed four-link outline in order 0→1→2→3→0; link 0 is the exposed lining face.
            For i As Integer = 0 To 3
                Dim iPlusOne As Integer = i + 1
                If iPlusOne > 3 Then
                    iPlusOne = 0
                End If
                linkArray(i) = linkCollection.Add(pointArray1(i), pointArray1(iPlusOne), "")
            Next i

            linkArray(0).Codes.Add(CodesSpecific.Codes.Channel_Daylight_Right.Code)
            linkArray(0).Codes.Add(CodesSpecific.Codes.Channel.Code)
            linkArray(0).Codes.Add(CodesSpecific.Codes.Channel_Structure.Code)
            linkArray(0).Codes.Add(CodesSpecific.Codes.Top.Code)

            ' Right lining shape, named with the same code as its exposed face.
            shapeCollection.Add(linkArray, CodesSpecific.Codes.Channel_Daylight_Right.Code)

            ' bendPoint

            Dim topOutRightPoint As Point = pointArray1(1)

            ' The lining's back lower corner is kept as a key point.
            pointArray(5) = pointArray1(3)

            ' The lining's back face runs from this lower corner up to the back top corner; its
            ' direction is used for the arc and the bend line below.
            Dim liningLowerBackPoint2d As Point2d = New Point2d(pointArray1(3).Offset, pointArray1(3).Elevation)
            Dim liningUpperBackPoint2d As Point2d = New Point2d(pointArray1(2).Offset, pointArray1(2).Elevation)

            Dim tmpline2d As Line2d = New Line2d(liningLowerBackPoint2d, liningUpperBackPoint2d)

            ' Arc of radius CutCushionD centred on the back lower corner, with the back face's
            ' direction as reference; its end point lies CutCushionD from that corner on the outer
            ' side of the lining, with defaults near (10.68, -0.31).
            Dim tmpArc2d As CircularArc2d = New CircularArc2d(liningLowerBackPoint2d, CutCushionD, 0.0, Math.PI / 2.0, tmpline2d.Direction, True)


            ' Only the arc's end point is used; the arc itself is never added to the corridor.
            rightBendPointInMem.Offset = tmpArc2d.EndPoint.X
            rightBendPointInMem.Elevation = tmpArc2d.EndPoint.Y


            ' rightBendLine is the lining's back face moved CutCushionD outward. It is the outer
            ' face of the cushion behind the lining.
            Dim rightBendLine As Line2d = New Line2d(New Point2d(rightBendPointInMem.Offset, rightBendPointInMem.Elevation), tmpline2d.Direction)


            ' SideSlope > 0 keeps rightBendLine from being level, so it meets the level cushion
            ' line in exactly one point. The defaults give topRightPoint at about (10.70,
            ' -0.28).
            point2dArray = cush2Line2d.IntersectWith(rightBendLine)

            ' Right end of the cushion's lower face, where it turns up behind the lining.
            pointArray(2) = pointCollection.Add(point2dArray(0).X, point2dArray(0).Y, "")
            Dim topRightPoint As Point = pointArray(2)


            ''  left

            ReDim offsetArray(4)
            ' Left side lining, the mirror of the right one: default corners (-10.5, 0), (-15.5,
            ' 10), (-15.5, 9.7764) and (-10.5, -0.2236).
            ReDim elevationArray(4)
            ReDim pointArray1(4)
            ReDim linkArray(4)

            offsetArray(0) = bottomLeftPoint.Offset
            elevationArray(0) = bottomLeftPoint.Elevation
            ' Subtracting moves the top edge outward to the left.
            offsetArray(1) = offsetArray(0) - (Depth / SideSlope)
            elevationArray(1) = elevationArray(0) + Depth
            offsetArray(2) = offsetArray(1)
            elevationArray(2) = elevationArray(1) - Math.Sqrt((SideSlopeD * SideSlopeD) * (1.0 + (SideSlope * SideSlope)))
            offsetArray(3) = offsetArray(0)
            elevationArray(3) = elevationArray(0) - Math.Sqrt((SideSlopeD * SideSlopeD) * (1.0 + (SideSlope * SideSlope)))


            For i As Integer = 0 To 3
                pointArray1(i) = pointCollection.Add(offsetArray(i), elevationArray(i), "")
            Next i

            ' Point 1 is the channel's left top edge and the start of the left bench.
            pointArray1(1).Codes.Add(CodesSpecific.Codes.Channel_Top_Left.Code)

            ' Links run 0→3→2→1→0, the reverse of the right side, so the coded face is link 3,
            ' running from the top edge down to the bottom edge.
            linkArray(0) = linkCollection.Add(pointArray1(0), pointArray1(3), "")
            linkArray(1) = linkCollection.Add(pointArray1(3), pointArray1(2), "")
            linkArray(2) = linkCollection.Add(pointArray1(2), pointArray1(1), "")
            linkArray(3) = linkCollection.Add(pointArray1(1), pointArray1(0), CodesSpecific.Codes.Channel_Daylight_Left.Code)
            linkArray(3).Codes.Add(CodesSpecific.Codes.Channel.Code)
            linkArray(3).Codes.Add(CodesSpecific.Codes.Channel_Structure.Code)
            linkArray(3).Codes.Add(CodesSpecific.Codes.Top.Code)
            shapeCollection.Add(linkArray, CodesSpecific.Codes.Channel_Daylight_Left.Code)

            ' bendPoint

            Dim topOutLeftPoint As Point = pointArray1(1)

            ' The left lining's back lower corner is kept as a key point.
            pointArray(12) = pointArray1(3)

            liningLowerBackPoint2d = New Point2d(pointArray1(3).Offset, pointArray1(3).Elevation)
            liningUpperBackPoint2d = New Point2d(pointArray1(2).Offset, pointArray1(2).Elevation)

            tmpline2d = New Line2d(liningLowerBackPoint2d, liningUpperBackPoint2d)

            ' Negative end angle places the arc end on the left, outer side of the lining,
            ' mirroring the right side.
            tmpArc2d = New CircularArc2d(liningLowerBackPoint2d, CutCushionD, 0.0, -Math.PI / 2.0, tmpline2d.Direction, True)


            leftBendPointInMem.Offset = tmpArc2d.EndPoint.X
            leftBendPointInMem.Elevation = tmpArc2d.EndPoint.Y


            ' Left counterpart of rightBendLine: the lining's back face moved CutCushionD outward.
            Dim leftBendLine As Line2d = New Line2d(New Point2d(leftBendPointInMem.Offset, leftBendPointInMem.Elevation), tmpline2d.Direction)


            ' With defaults this meets the cushion line at about (-10.70, -0.28), mirroring the
            ' right side.
            point2dArray = cush2Line2d.IntersectWith(leftBendLine)

            pointArray(1) = pointCollection.Add(point2dArray(0).X, point2dArray(0).Y, "")
            Dim topLeftPoint As Point = pointArray(1)

            ' Reset before the probe so the Layout-mode default matches the right side.
            existingSurfaceAboveTopEdgeOfChannel = True
            If Not corridorState.Mode = CorridorMode.Layout Then
                Try
                    ' register the surface with the CorridorState instance
                    Dim existingSurface As ObjectId = paramSurfaceCollection.Value("ExistingSurface")

                    ' The probe point is the bench's full-width end: offset topOutRight + BenchW
                    ' (20.5 with defaults) at the lining top elevation, converted to absolute
                    ' values with the origin.
                    tmpPointInMem.Station = originPointInMem.Station
                    tmpPointInMem.Offset = originPointInMem.Offset + (topOutRightPoint.Offset + BenchW)
                    tmpPointInMem.Elevation = originPointInMem.Elevation + topOutRightPoint.Elevation

                    ' is the existing surface above the elevation of the top edge of the channel
                    If corridorState.IsAboveSurface(existingSurface, stationAlignmentId, tmpPointInMem) Then
                        existingSurfaceAboveTopEdgeOfChannel = False
                    End If
                Catch ' existing surface
                    ' Any failure reading or testing the surface stops the draw.
                    Utilities.RecordError(corridorState, CorridorError.LogicalNameNotFound, "Existing Surface", "ChannelChn")
                    Exit Sub
                End Try
            End If

            ' right bench

            ReDim offsetArray(6)
            ' Right bench: two stacked pave shapes under a level top, from the lining's top edge
            ' outward.
            ReDim elevationArray(6)
            ReDim pointArray1(6)
            ReDim linkArray(5)

            offsetArray(0) = topOutRightPoint.Offset
            elevationArray(0) = topOutRightPoint.Elevation

            Dim tmpBenchW As Double
            ' With defaults the ditch case gives 5 - 1.0 = 4.0 and the no-ditch case 5, so the
            ' bench's outer corner is at 19.5 or 20.5.
            If existingSurfaceAboveTopEdgeOfChannel Then
                tmpBenchW = BenchW - (DitchBottomW + DitchInnerLiningW + DitchOuterLiningW)
            Else
                tmpBenchW = BenchW
            End If

            ' Outer top corner of the bench, at the lining top elevation.
            offsetArray(1) = offsetArray(0) + tmpBenchW
            elevationArray(1) = elevationArray(0)
            offsetArray(2) = offsetArray(0)
            ' Underside of the upper pave: 10 - 0.06 = 9.94 with defaults.
            elevationArray(2) = elevationArray(0) - Pave1D
            offsetArray(3) = offsetArray(1)
            elevationArray(3) = elevationArray(1) - Pave1D
            offsetArray(4) = offsetArray(2)
            ' Underside of the lower pave: 9.94 - 0.2 = 9.74 with defaults.
            elevationArray(4) = elevationArray(2) - Pave2D
            offsetArray(5) = offsetArray(3)
            elevationArray(5) = elevationArray(3) - Pave2D


            For i As Integer = 0 To 5
                pointArray1(i) = pointCollection.Add(offsetArray(i), elevationArray(i), "")
            Next i

            ' The bench's outer top corner is coded so it can be found in the corridor.
            pointArray1(1).Codes.Add(CodesSpecific.Codes.Channel_RightBench_Outer.Code)

            ' Start of the bench top link added after the ditch decision.
            Dim benchRightInnerPoint As Point = pointArray1(0)

            ' Upper pave outline 0→1→3→2→0.
            linkArray(0) = linkCollection.Add(pointArray1(0), pointArray1(1), "")
            linkArray(1) = linkCollection.Add(pointArray1(1), pointArray1(3), "")
            linkArray(2) = linkCollection.Add(pointArray1(3), pointArray1(2), "")
            linkArray(3) = linkCollection.Add(pointArray1(2), pointArray1(0), "")
            shapeCollection.Add(linkArray, CodesSpecific.Codes.Bench_Right_Pave1.Code)

            ReDim linkArray(4)

            ' Lower pave outline 2→3→5→4→2 shares edge 2–3 with the upper pave.
            linkArray(0) = linkCollection.Add(pointArray1(2), pointArray1(3), "")
            linkArray(1) = linkCollection.Add(pointArray1(3), pointArray1(5), "")
            linkArray(2) = linkCollection.Add(pointArray1(5), pointArray1(4), "")
            linkArray(3) = linkCollection.Add(pointArray1(4), pointArray1(2), "")
            shapeCollection.Add(linkArray, CodesSpecific.Codes.Bench_Right_Pave2.Code)

            ' Saved because the no-ditch branch below needs this corner after the arrays are
            ' cleared.
            Dim bench1upRightOffset As Double = offsetArray(1)
            Dim bench1upRightElevation As Double = elevationArray(1)

            ' right bend Point

            Dim rightPaveBottomInnerPoint2d As Point2d = New Point2d(pointArray1(4).Offset, pointArray1(4).Elevation)
            ' The level bottom of the lower pave is the line that limits the cushion behind the
            ' lining.
            Dim rightPaveBottomOuterPoint2d As Point2d = New Point2d(pointArray1(5).Offset, pointArray1(5).Elevation)

            Dim rightPaveBottomLine2d As Line2d = New Line2d(rightPaveBottomInnerPoint2d, rightPaveBottomOuterPoint2d)

            ' Where the line behind the lining meets the bottom of the pave: with defaults about
            ' (15.71, 9.74).
            point2dArray = rightBendLine.IntersectWith(rightPaveBottomLine2d)

            ' Outer right end of the cushion, used in its surface tests and links.
            pointArray(3) = pointCollection.Add(point2dArray(0).X, point2dArray(0).Y, "")
            Dim cushionOuterRightPoint As Point = pointArray(3)

            Dim benchToOutRightPoint As Point

            ' This repeats the probe used for the bench width, so the ditch decision and the bench
            ' width agree.
            If Not corridorState.Mode = CorridorMode.Layout Then
                Try
                    ' register the surface with the CorridorState instance
                    Dim existingSurface As ObjectId = paramSurfaceCollection.Value("ExistingSurface")

                    ' Same full-width probe point as before, rebuilt because tmpPointInMem is
                    ' shared.
                    tmpPointInMem.Station = originPointInMem.Station
                    tmpPointInMem.Offset = originPointInMem.Offset + (topOutRightPoint.Offset + BenchW)
                    tmpPointInMem.Elevation = originPointInMem.Elevation + topOutRightPoint.Elevation

                    'this code decides if the ditch should pave
                    If Not corridorState.IsAboveSurface(existingSurface, stationAlignmentId, tmpPointInMem) Then


                        ' Ditch outline is a U with eight corners: with defaults (19.5, 10),
                        ' (19.5, 9.2), (20.5, 9.2), (20.5, 10), (20.2, 10), (20.2, 9.5), (19.8,
                        ' 9.5), (19.8, 10).
                        ReDim offsetArray(8)
                        ReDim elevationArray(8)
                        ReDim pointArray1(8)
                        ReDim linkArray(8)


                        ' The ditch starts at the reduced bench's outer corner.
                        offsetArray(0) = topOutRightPoint.Offset + tmpBenchW
                        elevationArray(0) = topOutRightPoint.Elevation
                        offsetArray(1) = offsetArray(0)
                        ' The outer wall bottom is the ditch depth plus its floor thickness below
                        ' the bench top.
                        elevationArray(1) = elevationArray(0) - DitchD - DitchBottomThickness
                        ' Total ditch width lands the outer top corner at topOutRight + BenchW,
                        ' the point that was probed.
                        offsetArray(2) = offsetArray(1) + DitchInnerLiningW + DitchBottomW + DitchOuterLiningW
                        elevationArray(2) = elevationArray(1)
                        offsetArray(3) = offsetArray(2)
                        ' Steps in over the outer wall, down to the open bottom, across it, and up
                        ' again to the inner wall's top.
                        elevationArray(3) = elevationArray(2) + DitchBottomThickness + DitchD
                        offsetArray(4) = offsetArray(3) - DitchOuterLiningW
                        elevationArray(4) = elevationArray(3)
                        offsetArray(5) = offsetArray(4)
                        elevationArray(5) = elevationArray(4) - DitchD
                        offsetArray(6) = offsetArray(5) - DitchBottomW
                        elevationArray(6) = elevationArray(5)
                        offsetArray(7) = offsetArray(6)
                        elevationArray(7) = elevationArray(6) + DitchD

                        For i As Integer = 0 To 7
                            pointArray1(i) = pointCollection.Add(offsetArray(i), elevationArray(i), "")
                        Next i
                        ' The ditch's outer top corner is the channel's right outer point.
                        pointArray1(3).Codes.Add(CodesSpecific.Codes.Channel_Out_Right.Code)
                        benchToOutRightPoint = pointArray1(3)

                        ' Closed eight-link loop 0→1→…→7→0 for the ditch shape.
                        linkArray(0) = linkCollection.Add(pointArray1(0), pointArray1(1), "")
                        linkArray(1) = linkCollection.Add(pointArray1(1), pointArray1(2), "")
                        linkArray(2) = linkCollection.Add(pointArray1(2), pointArray1(3), "")
                        linkArray(3) = linkCollection.Add(pointArray1(3), pointArray1(4), "")
                        linkArray(4) = linkCollection.Add(pointArray1(4), pointArray1(5), "")
                        linkArray(5) = linkCollection.Add(pointArray1(5), pointArray1(6), "")
                        linkArray(6) = linkCollection.Add(pointArray1(6), pointArray1(7), "")
                        linkArray(7) = linkCollection.Add(pointArray1(7), pointArray1(0), "")

                        shapeCollection.Add(linkArray, CodesSpecific.Codes.Ditch_Right.Code)

                    Else
                        ' No ditch: eight points are still added at the origin, with only index 3
                        ' moved to the bench's outer top corner (20.5, 10 with defaults), so the
                        ' outer-point code and the bench link have a point to use.
                        ReDim offsetArray(8)
                        ReDim elevationArray(8)
                        ReDim pointArray1(8)

                        ' All points except index 3 stay at (0, 0), and no ditch links or shape
                        ' are added in this branch.
                        For i As Integer = 0 To 7
                            offsetArray(i) = 0.0
                            elevationArray(i) = 0.0
                            If (i = 3) Then
                                offsetArray(i) = bench1upRightOffset
                                elevationArray(i) = bench1upRightElevation
                            End If
                            pointArray1(i) = pointCollection.Add(offsetArray(i), elevationArray(i), "")
                        Next
                        pointArray1(3).Codes.Add(CodesSpecific.Codes.Channel_Out_Right.Code)
                        benchToOutRightPoint = pointArray1(3)

                    End If
                    ' The bench top runs from the lining top to the outer point, over the ditch
                    ' when there is one, and carries the structure and top codes for surface
                    ' building.
                    Dim benchRightLink1 As Link = linkCollection.Add(benchRightInnerPoint, benchToOutRightPoint, CodesSpecific.Codes.Channel_Bench_Right.Code, CType(2, CorridorLinkDisplay))
                    benchRightLink1.Codes.Add(CodesSpecific.Codes.Channel_Structure.Code)
                    benchRightLink1.Codes.Add(CodesSpecific.Codes.Top.Code)
                Catch ' existing surface
                    ' Any failure reading or testing the surface stops the draw here, after the
                    ' benches and linings are already added.
                    Utilities.RecordError(corridorState, CorridorError.LogicalNameNotFound, "Existing Surface", "ChannelChn")
                    Exit Sub
                End Try
            Else
                ' Layout mode always draws the ditch, using the reduced bench width, since the
                ' flag stayed True.
                ReDim offsetArray(8)
                ReDim elevationArray(8)
                ReDim pointArray1(8)
                ReDim linkArray(8)

                offsetArray(0) = topOutRightPoint.Offset + tmpBenchW
                elevationArray(0) = topOutRightPoint.Elevation
                offsetArray(1) = offsetArray(0)
                elevationArray(1) = elevationArray(0) - DitchD - DitchBottomThickness
                offsetArray(2) = offsetArray(1) + DitchInnerLiningW + DitchBottomW + DitchOuterLiningW
                elevationArray(2) = elevationArray(1)
                offsetArray(3) = offsetArray(2)
                elevationArray(3) = elevationArray(2) + DitchBottomThickness + DitchD
                offsetArray(4) = offsetArray(3) - DitchOuterLiningW
                elevationArray(4) = elevationArray(3)
                offsetArray(5) = offsetArray(4)
                elevationArray(5) = elevationArray(4) - DitchD
                offsetArray(6) = offsetArray(5) - DitchBottomW
                elevationArray(6) = elevationArray(5)
                offsetArray(7) = offsetArray(6)
                elevationArray(7) = elevationArray(6) + DitchD

                For i As Integer = 0 To 7
                    pointArray1(i) = pointCollection.Add(offsetArray(i), elevationArray(i), "")

                Next i

                pointArray1(3).Codes.Add(CodesSpecific.Codes.Channel_Out_Right.Code)
                benchToOutRightPoint = pointArray1(3)
                linkArray(0) = linkCollection.Add(pointArray1(0), pointArray1(1), "")
                linkArray(1) = linkCollection.Add(pointArray1(1), pointArray1(2), "")
                linkArray(2) = linkCollection.Add(pointArray1(2), pointArray1(3), "")
                linkArray(3) = linkCollection.Add(pointArray1(3), pointArray1(4), "")
                linkArray(4) = linkCollection.Add(pointArray1(4), pointArray1(5), "")
                linkArray(5) = linkCollection.Add(pointArray1(5), pointArray1(6), "")
                linkArray(6) = linkCollection.Add(pointArray1(6), pointArray1(7), "")
                linkArray(7) = linkCollection.Add(pointArray1(7), pointArray1(0), "")

                ' In this branch the bench top link is added before the ditch shape, the reverse
                ' of the order used outside Layout mode.
                Dim benchRightLink1 As Link = linkCollection.Add(benchRightInnerPoint, benchToOutRightPoint, CodesSpecific.Codes.Channel_Bench_Right.Code, CType(2, CorridorLinkDisplay))
                benchRightLink1.Codes.Add(CodesSpecific.Codes.Channel_Structure.Code)
                benchRightLink1.Codes.Add(CodesSpecific.Codes.Top.Code)
                shapeCollection.Add(linkArray, CodesSpecific.Codes.Ditch_Right.Code)


            End If


            ' benchLeft

            existingSurfaceAboveTopEdgeOfChannel = True
            ' Left bench probe, mirroring the right one, at topOutLeft - BenchW (-20.5 with
            ' defaults).
            If Not corridorState.Mode = CorridorMode.Layout Then
                Try
                    ' register the surface with the CorridorState instance
                    Dim existingSurface As ObjectId = paramSurfaceCollection.Value("ExistingSurface")

                    tmpPointInMem.Station = originPointInMem.Station
                    ' Subtracting BenchW places the probe outward to the left.
                    tmpPointInMem.Offset = originPointInMem.Offset + (topOutLeftPoint.Offset - BenchW)
                    tmpPointInMem.Elevation = originPointInMem.Elevation + topOutLeftPoint.Elevation

                    ' is the existing surface above the elevation of the top edge of the channel
                    If corridorState.IsAboveSurface(existingSurface, stationAlignmentId, tmpPointInMem) Then
                        existingSurfaceAboveTopEdgeOfChannel = False
                    End If
                Catch ' existing surface
                    Utilities.RecordError(corridorState, CorridorError.LogicalNameNotFound, "Existing Surface", "ChannelChn")
                    Exit Sub
                End Try
            End If

            ' left bench

            ReDim offsetArray(6)
            ReDim elevationArray(6)
            ReDim pointArray1(6)
            ReDim linkArray(4)

            ' Left bench mirrors the right: outer corner at -19.5 with a ditch, -20.5 without.
            offsetArray(0) = topOutLeftPoint.Offset
            elevationArray(0) = topOutLeftPoint.Elevation

            If existingSurfaceAboveTopEdgeOfChannel Then
                tmpBenchW = BenchW - (DitchBottomW + DitchInnerLiningW + DitchOuterLiningW)
            Else
                tmpBenchW = BenchW
            End If

            ' Outer top corner sits to the left of the lining top.
            offsetArray(1) = offsetArray(0) - tmpBenchW
            elevationArray(1) = elevationArray(0)
            offsetArray(2) = offsetArray(0)
            elevationArray(2) = elevationArray(0) - Pave1D
            offsetArray(3) = offsetArray(1)
            elevationArray(3) = elevationArray(1) - Pave1D
            offsetArray(4) = offsetArray(2)
            elevationArray(4) = elevationArray(2) - Pave2D
            offsetArray(5) = offsetArray(3)
            elevationArray(5) = elevationArray(3) - Pave2D


            For i As Integer = 0 To 5
                pointArray1(i) = pointCollection.Add(offsetArray(i), elevationArray(i), "")
            Next i

            pointArray1(1).Codes.Add(CodesSpecific.Codes.Channel_LeftBench_Outer.Code)

            Dim benchLeftInnerPoint As Point = pointArray1(0)

            ' Upper pave outline 0→2→3→1→0, the reverse of the right side's order.
            linkArray(0) = linkCollection.Add(pointArray1(0), pointArray1(2), "")
            linkArray(1) = linkCollection.Add(pointArray1(2), pointArray1(3), "")
            linkArray(2) = linkCollection.Add(pointArray1(3), pointArray1(1), "")
            linkArray(3) = linkCollection.Add(pointArray1(1), pointArray1(0), "")
            shapeCollection.Add(linkArray, CodesSpecific.Codes.Bench_Left_Pave1.Code)

            ReDim linkArray(4)

            ' Lower pave outline 2→4→5→3→2, sharing edge 2–3 with the upper pave.
            linkArray(0) = linkCollection.Add(pointArray1(2), pointArray1(4), "")
            linkArray(1) = linkCollection.Add(pointArray1(4), pointArray1(5), "")
            linkArray(2) = linkCollection.Add(pointArray1(5), pointArray1(3), "")
            linkArray(3) = linkCollection.Add(pointArray1(3), pointArray1(2), "")
            shapeCollection.Add(linkArray, CodesSpecific.Codes.Bench_Left_Pave2.Code)

            ' Saved for the left no-ditch branch, as on the right.
            Dim bench1upLeftOffset As Double = offsetArray(1)
            Dim bench1upLeftElevation As Double = elevationArray(1)

            ' left bend Point

            Dim leftPaveBottomInnerPoint2d As Point2d = New Point2d(pointArray1(4).Offset, pointArray1(4).Elevation)
            Dim leftPaveBottomOuterPoint2d As Point2d = New Point2d(pointArray1(5).Offset, pointArray1(5).Elevation)

            Dim leftPaveBottomLine2d As Line2d = New Line2d(leftPaveBottomInnerPoint2d, leftPaveBottomOuterPoint2d)


            ' With defaults the left cushion's outer end is about (-15.71, 9.74).
            point2dArray = leftBendLine.IntersectWith(leftPaveBottomLine2d)

            ' Outer left end of the cushion, used in the cushion tests and links below.
            pointArray(0) = pointCollection.Add(point2dArray(0).X, point2dArray(0).Y, "")
            Dim cushionOuterLeftPoint As Point = pointArray(0)

            Dim benchToOutLeftPoint As Point

            If Not corridorState.Mode = CorridorMode.Layout Then
                Try
                    ' register the surface with the CorridorState instance
                    Dim existingSurface As ObjectId = paramSurfaceCollection.Value("ExistingSurface")

                    ' Same probe as the left bench width test, so both decisions match.
                    tmpPointInMem.Station = originPointInMem.Station
                    tmpPointInMem.Offset = originPointInMem.Offset + (topOutLeftPoint.Offset - BenchW)
                    tmpPointInMem.Elevation = originPointInMem.Elevation + topOutLeftPoint.Elevation

                    'this code decides if the ditch should pave
                    If Not corridorState.IsAboveSurface(existingSurface, stationAlignmentId, tmpPointInMem) Then

                        ReDim offsetArray(8)
                        ReDim elevationArray(8)
                        ReDim pointArray1(8)
                        ReDim linkArray(8)

                        ' Left ditch mirrors the right: with defaults it spans -19.5 to -20.5 and
                        ' bottoms out at 9.2.
                        offsetArray(0) = topOutLeftPoint.Offset - tmpBenchW
                        elevationArray(0) = topOutLeftPoint.Elevation
                        offsetArray(1) = offsetArray(0)
                        elevationArray(1) = elevationArray(0) - DitchD - DitchBottomThickness
                        ' The outer top corner lands at topOutLeft - BenchW.
                        offsetArray(2) = offsetArray(1) - DitchInnerLiningW - DitchBottomW - DitchOuterLiningW
                        elevationArray(2) = elevationArray(1)
                        offsetArray(3) = offsetArray(2)
                        elevationArray(3) = elevationArray(2) + DitchBottomThickness + DitchD
                        offsetArray(4) = offsetArray(3) + DitchOuterLiningW
                        elevationArray(4) = elevationArray(3)
                        offsetArray(5) = offsetArray(4)
                        elevationArray(5) = elevationArray(4) - DitchD
                        offsetArray(6) = offsetArray(5) + DitchBottomW
                        elevationArray(6) = elevationArray(5)
                        offsetArray(7) = offsetArray(6)
                        elevationArray(7) = elevationArray(6) + DitchD

                        For i As Integer = 0 To 7
                            pointArray1(i) = pointCollection.Add(offsetArray(i), elevationArray(i), "")
                        Next i
                        pointArray1(3).Codes.Add(CodesSpecific.Codes.Channel_Out_Left.Code)
                        benchToOutLeftPoint = pointArray1(3)

                        linkArray(0) = linkCollection.Add(pointArray1(0), pointArray1(1), "")
                        linkArray(1) = linkCollection.Add(pointArray1(1), pointArray1(2), "")
                        linkArray(2) = linkCollection.Add(pointArray1(2), pointArray1(3), "")
                        linkArray(3) = linkCollection.Add(pointArray1(3), pointArray1(4), "")
                        linkArray(4) = linkCollection.Add(pointArray1(4), pointArray1(5), "")
                        linkArray(5) = linkCollection.Add(pointArray1(5), pointArray1(6), "")
                        linkArray(6) = linkCollection.Add(pointArray1(6), pointArray1(7), "")
                        linkArray(7) = linkCollection.Add(pointArray1(7), pointArray1(0), "")

                        shapeCollection.Add(linkArray, CodesSpecific.Codes.Ditch_Left.Code)

                    Else
                        ' No-ditch left branch: only index 3 is moved to the bench's outer top
                        ' corner so the outer code and the bench link have a point to use.
                        ReDim offsetArray(8)
                        ReDim elevationArray(8)
                        ReDim pointArray1(8)

                        For i As Integer = 0 To 7
                            offsetArray(i) = 0.0
                            elevationArray(i) = 0.0
                            If (i = 3) Then
                                offsetArray(i) = bench1upLeftOffset
                                elevationArray(i) = bench1upLeftElevation
                            End If
                            pointArray1(i) = pointCollection.Add(offsetArray(i), elevationArray(i), "")
                        Next
                        pointArray1(3).Codes.Add(CodesSpecific.Codes.Channel_Out_Left.Code)
                        benchToOutLeftPoint = pointArray1(3)

                    End If
                    ' The left bench link runs from the outer point to the inner point, the
                    ' reverse of the right side.
                    Dim benchLeftLink1 As Link = linkCollection.Add(benchToOutLeftPoint, benchLeftInnerPoint, CodesSpecific.Codes.Channel_Bench_Left.Code, CType(2, CorridorLinkDisplay))
                    benchLeftLink1.Codes.Add(CodesSpecific.Codes.Channel_Structure.Code)
                    benchLeftLink1.Codes.Add(CodesSpecific.Codes.Top.Code)
                Catch ' existing surface
                    Utilities.RecordError(corridorState, CorridorError.LogicalNameNotFound, "Existing Surface", "ChannelChn")
                    Exit Sub
                End Try
            Else
                ' Layout mode draws the left ditch with the reduced bench width, as on the right.
                ReDim offsetArray(8)
                ReDim elevationArray(8)
                ReDim pointArray1(8)
                ReDim linkArray(8)

                offsetArray(0) = topOutLeftPoint.Offset - tmpBenchW
                elevationArray(0) = topOutLeftPoint.Elevation
                offsetArray(1) = offsetArray(0)
                elevationArray(1) = elevationArray(0) - DitchD - DitchBottomThickness
                offsetArray(2) = offsetArray(1) - DitchInnerLiningW - DitchBottomW - DitchOuterLiningW
                elevationArray(2) = elevationArray(1)
                offsetArray(3) = offsetArray(2)
                elevationArray(3) = elevationArray(2) + DitchBottomThickness + DitchD
                offsetArray(4) = offsetArray(3) + DitchOuterLiningW
                elevationArray(4) = elevationArray(3)
                offsetArray(5) = offsetArray(4)
                elevationArray(5) = elevationArray(4) - DitchD
                offsetArray(6) = offsetArray(5) + DitchBottomW
                elevationArray(6) = elevationArray(5)
                offsetArray(7) = offsetArray(6)
                elevationArray(7) = elevationArray(6) + DitchD

                For i As Integer = 0 To 7
                    pointArray1(i) = pointCollection.Add(offsetArray(i), elevationArray(i), "")
                Next i

                pointArray1(3).Codes.Add(CodesSpecific.Codes.Channel_Out_Left.Code)
                benchToOutLeftPoint = pointArray1(3)
                linkArray(0) = linkCollection.Add(pointArray1(0), pointArray1(1), "")
                linkArray(1) = linkCollection.Add(pointArray1(1), pointArray1(2), "")
                linkArray(2) = linkCollection.Add(pointArray1(2), pointArray1(3), "")
                linkArray(3) = linkCollection.Add(pointArray1(3), pointArray1(4), "")
                linkArray(4) = linkCollection.Add(pointArray1(4), pointArray1(5), "")
                linkArray(5) = linkCollection.Add(pointArray1(5), pointArray1(6), "")
                linkArray(6) = linkCollection.Add(pointArray1(6), pointArray1(7), "")
                linkArray(7) = linkCollection.Add(pointArray1(7), pointArray1(0), "")

                Dim benchLeftLink1 As Link = linkCollection.Add(benchToOutLeftPoint, benchLeftInnerPoint, CodesSpecific.Codes.Channel_Bench_Left.Code, CType(2, CorridorLinkDisplay))
                benchLeftLink1.Codes.Add(CodesSpecific.Codes.Channel_Structure.Code)
                benchLeftLink1.Codes.Add(CodesSpecific.Codes.Top.Code)
                shapeCollection.Add(linkArray, CodesSpecific.Codes.Ditch_Left.Code)

            End If

            ' right curb
            ReDim offsetArray(4)
            ReDim elevationArray(4)
            ReDim pointArray1(4)
            ReDim linkArray(4)

            ' Right curb is a rectangle starting BufferW outside the lining top: with defaults
            ' (15.8, 10) to (16.0, 10.5), standing on the bench top.
            offsetArray(0) = topOutRightPoint.Offset + BufferW
            elevationArray(0) = topOutRightPoint.Elevation
            offsetArray(1) = offsetArray(0) + CurbW
            elevationArray(1) = elevationArray(0)
            offsetArray(2) = offsetArray(1)
            elevationArray(2) = elevationArray(1) + CurbH
            offsetArray(3) = offsetArray(0)
            elevationArray(3) = elevationArray(0) + CurbH

            For i As Integer = 0 To 3
                pointArray1(i) = pointCollection.Add(offsetArray(i), elevationArray(i), "")
            Next i

            ' Outline 0→3→2→1→0; only the shape is coded, the links carry no codes.
            linkArray(0) = linkCollection.Add(pointArray1(0), pointArray1(3), "")
            linkArray(1) = linkCollection.Add(pointArray1(3), pointArray1(2), "")
            linkArray(2) = linkCollection.Add(pointArray1(2), pointArray1(1), "")
            linkArray(3) = linkCollection.Add(pointArray1(1), pointArray1(0), "")
            shapeCollection.Add(linkArray, CodesSpecific.Codes.Curb_Right.Code)

            ' left curb
            ReDim offsetArray(4)
            ReDim elevationArray(4)
            ReDim pointArray1(4)
            ReDim linkArray(4)

            ' Left curb mirrors the right: with defaults from -15.8 to -16.0.
            offsetArray(0) = topOutLeftPoint.Offset - BufferW
            elevationArray(0) = topOutLeftPoint.Elevation
            offsetArray(1) = offsetArray(0) - CurbW
            elevationArray(1) = elevationArray(0)
            offsetArray(2) = offsetArray(1)
            elevationArray(2) = elevationArray(1) + CurbH
            offsetArray(3) = offsetArray(0)
            elevationArray(3) = elevationArray(0) + CurbH

            For i As Integer = 0 To 3
                pointArray1(i) = pointCollection.Add(offsetArray(i), elevationArray(i), "")
            Next i

            ' Outline 0→1→2→3→0, the reverse winding of the right curb.
            linkArray(0) = linkCollection.Add(pointArray1(0), pointArray1(1), "")
            linkArray(1) = linkCollection.Add(pointArray1(1), pointArray1(2), "")
            linkArray(2) = linkCollection.Add(pointArray1(2), pointArray1(3), "")
            linkArray(3) = linkCollection.Add(pointArray1(3), pointArray1(0), "")
            shapeCollection.Add(linkArray, CodesSpecific.Codes.Curb_Left.Code)

            ' cushion
            Dim cushionLink As Link
            ' All four flags stay False in Layout mode, which gives the full three-link cushion
            ' line.
            Dim cushionOuterLeftAbove As Boolean = False
            Dim topLeftAbove As Boolean = False
            Dim topRightAbove As Boolean = False
            Dim cushionOuterRightAbove As Boolean = False
            ' This sets the station to the current station, while the per-link surface queries
            ' further down use the origin's station.
            tmpPointInMem.Station = corridorState.CurrentStation

            ' Tests the four cushion points against the surface once, and the three link cases
            ' below use only these results.
            If Not corridorState.Mode = CorridorMode.Layout Then
                Try
                    ' register the surface with the CorridorState instance
                    Dim existingSurface As ObjectId = paramSurfaceCollection.Value("ExistingSurface")
                    ' outer left point of the cushion
                    tmpPointInMem.Offset = originPointInMem.Offset + cushionOuterLeftPoint.Offset
                    ' The outer left point is tested first; the other three points follow in order
                    ' from left to right.
                    tmpPointInMem.Elevation = originPointInMem.Elevation + cushionOuterLeftPoint.Elevation
                    ' A point that is not above the surface keeps its whole adjoining link; a
                    ' point above it leads to the link being cut where it meets the surface.
                    If corridorState.IsAboveSurface(existingSurface, stationAlignmentId, tmpPointInMem) Then
                        cushionOuterLeftAbove = True
                    End If
                    ' top left point of the cushion
                    tmpPointInMem.Offset = originPointInMem.Offset + topLeftPoint.Offset
                    tmpPointInMem.Elevation = originPointInMem.Elevation + topLeftPoint.Elevation
                    If corridorState.IsAboveSurface(existingSurface, stationAlignmentId, tmpPointInMem) Then
                        topLeftAbove = True
                    End If
                    ' top right point of the cushion
                    tmpPointInMem.Offset = originPointInMem.Offset + topRightPoint.Offset
                    tmpPointInMem.Elevation = originPointInMem.Elevation + topRightPoint.Elevation
                    If corridorState.IsAboveSurface(existingSurface, stationAlignmentId, tmpPointInMem) Then
                        topRightAbove = True
                    End If
                    ' outer right point of the cushion
                    tmpPointInMem.Offset = originPointInMem.Offset + cushionOuterRightPoint.Offset
                    tmpPointInMem.Elevation = originPointInMem.Elevation + cushionOuterRightPoint.Elevation
                    If corridorState.IsAboveSurface(existingSurface, stationAlignmentId, tmpPointInMem) Then
                        cushionOuterRightAbove = True
                    End If

                Catch ' existing surface
                    Utilities.RecordError(corridorState, CorridorError.LogicalNameNotFound, "Existing Surface", "ChannelChn")
                    Exit Sub
                End Try
            End If

            ' link 1
            If cushionOuterLeftAbove = False Then
                ' Outer left point not above the surface: the whole sloped segment behind the left
                ' lining is drawn as a datum link.
                Dim datumLink As Link = linkCollection.Add(cushionOuterLeftPoint, topLeftPoint, CodesSpecific.Codes.Cushion_Bottom_Left.Code, CType(2, CorridorLinkDisplay))
                datumLink.Codes.Add(CodesSpecific.Codes.Datum.Code)
            Else
                ' Outer point above but top left point not above: the segment is cut where a line
                ' from the outer point meets the surface. If both are above, no link is drawn for
                ' this segment.
                If topLeftAbove = False Then
                    Dim intPoint As IPoint = Nothing
                    Dim ToptrianglePoint As Point

                    Try
                        ' get point where offset and cut distance intersect surface
                        Dim existingSurface As ObjectId = paramSurfaceCollection.Value("ExistingSurface")

                        tmpPointInMem.Station = originPointInMem.Station
                        tmpPointInMem.Offset = originPointInMem.Offset + cushionOuterLeftPoint.Offset
                        tmpPointInMem.Elevation = originPointInMem.Elevation + cushionOuterLeftPoint.Elevation
                        ' Searches from the outer left point with slope -SideSlope and the
                        ' left-side flag True; the right side passes False.
                        intPoint = corridorState.IntersectSurface(existingSurface, stationAlignmentId, tmpPointInMem, True, -SideSlope)

                        ' The surface hit comes back in absolute values, so the origin is
                        ' subtracted to return to local offset and elevation.
                        ToptrianglePoint = pointCollection.Add(intPoint.Offset - originPointInMem.Offset, intPoint.Elevation - originPointInMem.Elevation, "")
                    Catch ' existing surface
                        Utilities.RecordError(corridorState, CorridorError.LogicalNameNotFound, "Existing Surface", "ChannelChn")
                        Exit Sub
                    End Try

                    ' Only the part from the surface hit to the top left point is drawn.
                    Dim trianglelink As Link = linkCollection.Add(ToptrianglePoint, topLeftPoint, CodesSpecific.Codes.Cushion.Code, CType(2, CorridorLinkDisplay))
                    trianglelink.Codes.Add(CodesSpecific.Codes.Datum.Code)

                End If
            End If

            ' link 2
            If topLeftAbove = False And topRightAbove = False Then
                ' Both top points not above the surface: the full level cushion bottom is drawn
                ' between them.
                cushionLink = linkCollection.Add(topLeftPoint, topRightPoint, CodesSpecific.Codes.Cushion_Bottom.Code, CType(2, CorridorLinkDisplay))
                cushionLink.Codes.Add(CodesSpecific.Codes.Datum.Code)

            Else
                ' In Visual Basic And binds before Or, so this is true when exactly one of the two
                ' top points is above the surface; when both are above, no middle link is drawn.
                If topLeftAbove = True And topRightAbove = False Or topLeftAbove = False And topRightAbove = True Then
                    Dim intPoint As IPoint = Nothing
                    Dim TopPoint As Point

                    Try
                        ' get point where offset and cut distance intersect surface
                        Dim existingSurface As ObjectId = paramSurfaceCollection.Value("ExistingSurface")

                        tmpPointInMem.Station = originPointInMem.Station
                        ' Starts from the top point that is not above the surface and searches
                        ' level, with slope 0, toward the other.
                        If topLeftAbove = True Then
                            tmpPointInMem.Offset = originPointInMem.Offset + topRightPoint.Offset
                            tmpPointInMem.Elevation = originPointInMem.Elevation + topRightPoint.Elevation
                            ' Starting from the right point, flag False, as in the other
                            ' right-side search.
                            intPoint = corridorState.IntersectSurface(existingSurface, stationAlignmentId, tmpPointInMem, False, 0.0)
                        Else
                            tmpPointInMem.Offset = originPointInMem.Offset + topLeftPoint.Offset
                            tmpPointInMem.Elevation = originPointInMem.Elevation + topLeftPoint.Elevation
                            intPoint = corridorState.IntersectSurface(existingSurface, stationAlignmentId, tmpPointInMem, True, 0.0)
                        End If

                        ' Converted from absolute back to local values, as for the left segment.
                        TopPoint = pointCollection.Add(intPoint.Offset - originPointInMem.Offset, intPoint.Elevation - originPointInMem.Elevation, "")
                    Catch ' existing surface
                        Utilities.RecordError(corridorState, CorridorError.LogicalNameNotFound, "Existing Surface", "ChannelChn")
                        Exit Sub
                    End Try

                    ' The drawn piece always ends at the top point that is not above the surface.
                    If topLeftAbove = True Then
                        cushionLink = linkCollection.Add(TopPoint, topRightPoint, CodesSpecific.Codes.Cushion.Code, CType(2, CorridorLinkDisplay))
                    Else
                        cushionLink = linkCollection.Add(topLeftPoint, TopPoint, CodesSpecific.Codes.Cushion.Code, CType(2, CorridorLinkDisplay))
                    End If
                    cushionLink.Codes.Add(CodesSpecific.Codes.Datum.Code)
                End If
            End If

            ' link 3
            If cushionOuterRightAbove = False Then
                ' Right segment, mirroring link 1: the whole segment from the top right point to
                ' the outer right point when the outer point is not above the surface.
                Dim datumLink As Link = linkCollection.Add(topRightPoint, cushionOuterRightPoint, CodesSpecific.Codes.Cushion_Bottom_Right.Code, CType(2, CorridorLinkDisplay))
                datumLink.Codes.Add(CodesSpecific.Codes.Datum.Code)
            Else
                ' Outer right above but top right not above: the segment is cut at the surface. If
                ' both are above, no right link is drawn.
                If topRightAbove = False Then
                    Dim intPoint As IPoint = Nothing
                    Dim TopPoint As Point

                    Try
                        ' get point where offset and cut distance intersect surface
                        Dim existingSurface As ObjectId = paramSurfaceCollection.Value("ExistingSurface")

                        tmpPointInMem.Station = originPointInMem.Station
                        tmpPointInMem.Offset = originPointInMem.Offset + cushionOuterRightPoint.Offset
                        tmpPointInMem.Elevation = originPointInMem.Elevation + cushionOuterRightPoint.Elevation

                        ' Same slope as the left search, with the right-side flag False.
                        intPoint = corridorState.IntersectSurface(existingSurface, stationAlignmentId, tmpPointInMem, False, -SideSlope)

                        TopPoint = pointCollection.Add(intPoint.Offset - originPointInMem.Offset, intPoint.Elevation - originPointInMem.Elevation, "")
                    Catch ' existing surface
                        Utilities.RecordError(corridorState, CorridorError.LogicalNameNotFound, "Existing Surface", "ChannelChn")
                        Exit Sub
                    End Try

                    ' Only the piece from the top right point to the surface hit is drawn, coded
                    ' as cushion and datum.
                    Dim datumLink As Link = linkCollection.Add(topRightPoint, TopPoint, CodesSpecific.Codes.Cushion.Code, CType(2, CorridorLinkDisplay))
                    datumLink.Codes.Add(CodesSpecific.Codes.Datum.Code)

                End If
            End If

            ' end state

            paramDoubleCollection.Add("Depth", Depth)
        End With

    End Sub
End Class
