' Builds the daylight slope for one side of a corridor section from a stepped table of cut and
' fill settings kept in an external text file. DrawImplement checks a Shared cache of parsed
' settings and refreshes it through ReadParamsFromFile when the path or the file's write time
' changes. In assembly mode it draws a fixed preview; otherwise it decides cut or fill by testing
' the origin against the target surface. It then walks outward step by step, storing batter, bench
' and ditch break points as offsets and elevations relative to the origin in two parallel arrays,
' with a bench flag and a ditch flag for each step. AddCodeForPointAndLink replays those arrays in
' the same order to create points, links, codes and optional lining shapes, using the helpers for
' code tables, line intersection, tolerant comparison and lining offsets.
Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil
Imports Autodesk.Civil.DatabaseServices

''' <summary>
''' Supplies the SATemplate overrides for logical names, input parameters, output parameters and
''' drawing. All settings read from the configuration file live in the Shared SAParamFromFile array
''' rather than in instance fields, so every instance sees the settings of the last file parsed.
''' </summary>
Public Class DaylightWithExternalFile
    Inherits SATemplate

    ''' <summary>
    ''' Selects which links get a lining shape. AddCodeForPointAndLink tests the stored value
    ''' against AllLinks for every link type and against one matching member per type. So AllLinks
    ''' lines daylight, bench and ditch links together, and None matches no test.
    ''' </summary>
    Public Enum PlacedMaterialType As Long
        ''' <summary>
        ''' The values are stored in the Long parameter PlaceLinedMaterial, whose default is None,
        ''' so no lining shapes are built until another value is chosen; numbers outside 0 to 4 also
        ''' pass none of the tests.
        ''' </summary>
        AllLinks = 0
        DaylightLinks = 1
        BenchLinks = 2
        DitchLinks = 3
        None = 4
    End Enum

    ''' <summary>
    ''' Holds one half of the configuration: DrawImplement reads slot 1 of SAParamFromFile for cut
    ''' and slot 2 for fill. The per-step arrays are read with indexes 1 to StepNum, so each must
    ''' hold at least StepNum + 1 elements, and element 0 is never read by this class.
    ''' </summary>
    Public Structure SAParamsFromFileStructure
        ''' <summary>
        ''' Path of the last successful parse. DrawImplement compares only slot 1's copy with the
        ''' FileName parameter, and any mismatch forces a new parse.
        ''' </summary>
        Public ConfigFileName As String
        ''' <summary>
        ''' UTC write time of the file when it was parsed. If the file on disk reports any other
        ''' time, DrawImplement parses it again, so saving the file refreshes every later draw.
        ''' </summary>
        Public ConfigFileLastWriteTimeUtc As Date
        Public IsCut As Boolean
        ''' <summary>
        ''' When True the last row repeats without end: the step-limit stop is skipped and jIndex is
        ''' held at StepNum, so with StepNum 3 the rows used run 1, 2, 3, 3, 3 until the surface is
        ''' reached.
        ''' </summary>
        Public isInfinity As Boolean
        ''' <summary>
        ''' Number of rows in this half of the file. It bounds the validation loops, stops the walk
        ''' at that step when isInfinity is False, and caps the row used to look up custom codes.
        ''' </summary>
        Public StepNum As Long
        ''' <summary>
        ''' Minimum height of a final daylight segment. The cut slot's value becomes dMinCutHeight
        ''' and the fill slot's dMinFillHeight; a last segment whose elevation change from its start
        ''' is smaller is merged into the step before it.
        ''' </summary>
        Public MinCutFillHeight As Double
        ''' <summary>
        ''' When True the final daylight segment is solved with ActualDaylightFixedSlope, both at
        ''' first and after a merge, instead of with the slope of the row in use.
        ''' </summary>
        Public IsActualDaylightUseFixedSlope As Boolean
        ''' <summary>
        ''' Passed as is for cut and negated for fill when the daylight intersection with the
        ''' surface is sought.
        ''' </summary>
        Public ActualDaylightFixedSlope As Double
        ''' <summary>
        ''' Vertical size of each batter step: added to the elevation in cut and subtracted in fill.
        ''' A value at or below zero records an input error.
        ''' </summary>
        Public MaxCutOrFillHeight() As Double
        ''' <summary>
        ''' Batter slope as rise over run; the run is height divided by slope, so height 6 and slope
        ''' 2 move the point 3 outward. The value 9999 means vertical and adds no run; zero or less
        ''' records an error.
        ''' </summary>
        Public CutOrFillSlope() As Double
        ''' <summary>
        ''' Bench width measured horizontally outward. A width within 1e-6 of zero means the step
        ''' has no bench, and a negative width records an error.
        ''' </summary>
        Public BenchWidth() As Double
        ''' <summary>
        ''' Bench grade: the bench end's elevation changes by width times this value, so width 2 at
        ''' -0.02 lowers it by 0.04. It is also the slope used when a bench meets the surface.
        ''' </summary>
        Public BenchSlope() As Double
        ''' <summary>
        ''' Ditch switch for the row. It is consulted only when the step has a bench, and in cut
        ''' only when the bench end is still below the surface.
        ''' </summary>
        Public DitchExistence() As Boolean
        ''' <summary>
        ''' Depth of the ditch's inner wall below its reference point: the bench end in cut, the
        ''' batter end in fill.
        ''' </summary>
        Public DitchInnerHeight() As Double
        ''' <summary>
        ''' Slope of the inner wall; its run is depth divided by this value, and 9999 makes the wall
        ''' vertical.
        ''' </summary>
        Public DitchInnerSlope() As Double
        ''' <summary>
        ''' Horizontal width of the ditch bottom, laid toward the road in cut and away from it in
        ''' fill.
        ''' </summary>
        Public DitchBottomWidth() As Double
        ''' <summary>
        ''' Grade of the ditch bottom; its far corner changes elevation by bottom width times this
        ''' value.
        ''' </summary>
        Public DitchBottomSlope() As Double
        ''' <summary>
        ''' Slope of the outer wall, which LineIntersect extends from the bottom's far corner until
        ''' it meets the bench line.
        ''' </summary>
        Public DitchOuterSlope() As Double
        '----
        ' Custom Codes
        Public CustomCodePointDaylightStart() As String
        ''' <summary>
        ''' Like the start list above it, each per-step entry is a comma-separated list of extra
        ''' codes; empty items are skipped and steps past StepNum use the last row. Start codes go
        ''' on the first point and, for later steps, on the bench end that begins them; end codes go
        ''' on each step's batter end.
        ''' </summary>
        Public CustomCodePointDaylightEnd() As String
        ''' <summary>
        ''' Extra codes for the last point of a step's bench, which is the bench end whether or not
        ''' a ditch was cut into it.
        ''' </summary>
        Public CustomCodePointBenchEnd() As String
        ''' <summary>
        ''' Extra codes for each step's batter link, the link from the step's start to its batter
        ''' end or its daylight.
        ''' </summary>
        Public CustomCodeLinkDaylight() As String
        ''' <summary>
        ''' Extra codes for each step's bench link.
        ''' </summary>
        Public CustomCodeLinkBench() As String
    End Structure

    ''' <summary>
    ''' Sentinel slope meaning vertical. Slopes read from the file are compared with it exactly,
    ''' except in LineIntersect, where it is matched within 1e-6.
    ''' </summary>
    Private Const VerticalSlope As Integer = 9999
    Private Const HorizonSlope As Integer = 0
    ''' <summary>
    ''' Side 1 flips the geometry to the left by making dSide -1; any other value, this default
    ''' included, draws to the right.
    ''' </summary>
    Private Const SideDefault As Integer = 0
    '---------------------
    Private ConfigFileDefault
    ''' <summary>
    ''' Fallbacks for the minimum daylight heights, used when reading them from the cached settings
    ''' fails.
    ''' </summary>
    Private Const MinCutHeightDefault As Double = 0.5
    Private Const MinFillHeightDefault As Double = 0.5
    ''' <summary>
    ''' PlacedMaterialType.None, so by default no lining shapes are built.
    ''' </summary>
    Private Const PlaceLinedMaterialDefault As Long = PlacedMaterialType.None
    '=================================================================================================================
    ' Change the metric values of the following document to the proper defaults for your locale. The syntax is
    ' #,###,###.### where the symbol '.' is replaced by the standard thousands and decimal separator
    ' for your locale.
    '=================================================================================================================
    Private Const MaterialThicknessDefault As Double = 0.15
    '----
    Private Const MaterialNameDefault As String = "Rip Rap"
    '*---------------------------------------
    '*
    '*---------------------------------------
    Private Shared SAParamFromFile(2) As SAParamsFromFileStructure
    ''' <summary>
    ''' Each instance computes the default path here; GetInputParametersImplement then offers it as
    ''' the FileName parameter's default.
    ''' </summary>
    Public Sub New()
        ' The environment value and the file name are joined with no separator, so the value must
        ' already end in one for the path to fall inside that folder.
        ConfigFileDefault = Environ("AECCCONTENT_DIR") & "External Configuration File.txt"
    End Sub
    '*---------------------------------------
    '* GetLogicalNames
    '*---------------------------------------
    Protected Overrides Sub GetLogicalNamesImplement(ByVal corridorState As Runtime.CorridorState)
        '* Call base class
        MyBase.GetLogicalNamesImplement(corridorState)
        '* Add values
        corridorState.ParamsLong.Add("TargetDTM", 1).DisplayName = "190"
    End Sub
    '*---------------------------------------
    '* GetInputParameters
    '*---------------------------------------
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As Runtime.CorridorState)
        '* Call base class
        MyBase.GetInputParametersImplement(corridorState)

        '* Define local variables
        Dim iParamsDouble As Runtime.ParamDoubleCollection = corridorState.ParamsDouble
        Dim iParamsLong As Runtime.ParamLongCollection = corridorState.ParamsLong
        Dim iParamsString As Runtime.ParamStringCollection = corridorState.ParamsString

        '* Parameters
        iParamsLong.Add("Side", SideDefault)
        ' DrawImplement reads this path on every call to choose between the cached settings and a
        ' fresh parse.
        iParamsString.Add("FileName", ConfigFileDefault)

        ' Held as a Long and matched against the PlacedMaterialType values in
        ' AddCodeForPointAndLink.
        iParamsLong.Add("PlaceLinedMaterial", PlaceLinedMaterialDefault)
        ' Thickness of the lining shapes; AddCodeForPointAndLink offsets each lined link by this
        ' distance, perpendicular to the link.
        iParamsDouble.Add("MaterialThickness", MaterialThicknessDefault)
        ' Name passed to every lining shape that is created.
        iParamsString.Add("MaterialName", MaterialNameDefault)
    End Sub
    '*---------------------------------------
    '* GetOutputParameters
    '*---------------------------------------
    Protected Overrides Sub GetOutputParametersImplement(ByVal corridorState As Runtime.CorridorState)
        '* Call base class
        MyBase.GetOutputParametersImplement(corridorState)

        '* Define local variables
        Dim iParamsDouble As Runtime.ParamDoubleCollection = corridorState.ParamsDouble
        Dim iParam As Runtime.IParam
        '* Parameters
        iParam = iParamsDouble.Add("Daylight Offset", 0.0)
        ' Access is set only when Add hands back a parameter; both values are then marked as
        ' outputs with a starting value of zero.
        If Not iParam Is Nothing Then
            iParam.Access = Runtime.ParamAccessType.Output
        End If
        iParam = iParamsDouble.Add("Daylight Elevation", 0.0)
        If Not iParam Is Nothing Then
            iParam.Access = Runtime.ParamAccessType.Output
        End If
    End Sub
    '*---------------------------------------
    '* Draw
    '*---------------------------------------
    Protected Overrides Sub DrawImplement(ByVal corridorState As Runtime.CorridorState)
        '* Define local variables
        Dim iParamsLong As Runtime.ParamLongCollection = corridorState.ParamsLong
        Dim iParamsDouble As Runtime.ParamDoubleCollection = corridorState.ParamsDouble
        Dim iParamsString As Runtime.ParamStringCollection = corridorState.ParamsString
        ' Surface parameters are read only for the TargetDTM logical name, and only outside
        ' assembly mode.
        Dim iParamsSurface As Runtime.ParamSurfaceCollection = corridorState.ParamsSurface
        '----
        Dim alignmentObjectID As ObjectId
        '-----------------------------------------
        Dim sFilePath As String = iParamsString.Value("FileName")

        '*---------------------------------------------
        '* Get parameters from the specified file
        '*---------------------------------------------
        If Not (sFilePath <> SAParamFromFile(1).ConfigFileName OrElse Not IO.File.Exists(sFilePath) _
            OrElse Not IO.File.GetLastWriteTimeUtc(sFilePath).Equals(SAParamFromFile(1).ConfigFileLastWriteTimeUtc)) _
            OrElse ReadParamsFromFile(sFilePath, corridorState) Then
            ' This block runs only when the file settings can be used. The same path with the same
            ' last-write time reuses the cached values; any other path or a different write time
            ' calls ReadParamsFromFile, and so does a path that names no existing file, whose write
            ' time is not read. If the read fails nothing at all is drawn and no
            ' parameters are written back. The cache is Shared, so instances naming different
            ' files reparse every time the path alternates.
            Const lastPointCodeRow As Integer = 11
            ' The code tables are sized to the highest row used, with two columns for rows that
            ' carry a second code; row 0 stays empty and FillCodesFromTable fills the rest.
            Const lastLinkCodeRow As Integer = 8

            Dim sPointCode(lastPointCodeRow, 1) As String
            Dim sLinkCode(lastLinkCodeRow, 1) As String
            ' Arrays are reference types, so FillCodesFromTable fills these local tables even
            ' though it receives them ByVal.
            FillCodesFromTable(sPointCode, sLinkCode)


            '* Get the parameters
            Dim iSide As Long
            Try
                ' A Side parameter that cannot be read falls back to the right side.
                iSide = iParamsLong.Value("Side")
            Catch e As Exception
                iSide = SideDefault
            End Try

            ' dSide multiplies every horizontal move, so the same geometry mirrors to the left: a
            ' run of 3 becomes -3.
            Dim dSide As Double = 1.0 'sety default to right.  Must flip this for left.
            ' Only the exact value 1 selects the left side.
            If iSide = 1 Then
                dSide = -1.0
            End If

            Dim lPlaceLinedMaterial As Long
            Try
                lPlaceLinedMaterial = iParamsLong.Value("PlaceLinedMaterial")
            Catch e As Exception
                lPlaceLinedMaterial = PlaceLinedMaterialDefault
            End Try
            Dim dMaterialThickness As Double
            Try
                ' The thickness read here is checked below, and only values above zero are kept.
                dMaterialThickness = iParamsDouble.Value("MaterialThickness")
            Catch e As Exception
                dMaterialThickness = MaterialThicknessDefault
            End Try
            Dim sMaterialName As String
            Try
                sMaterialName = iParamsString.Value("MaterialName")
            Catch e As Exception
                sMaterialName = MaterialNameDefault
            End Try
            Dim dMinCutHeight As Double
            Try
                ' Cut and fill keep separate minimum heights, taken from slots 1 and 2 of the
                ' cached settings.
                dMinCutHeight = SAParamFromFile(1).MinCutFillHeight
            Catch e As Exception

                dMinCutHeight = MinCutHeightDefault
            End Try
            Dim dMinFillHeight As Double
            Try
                dMinFillHeight = SAParamFromFile(2).MinCutFillHeight
            Catch e As Exception
                dMinFillHeight = MinFillHeightDefault
            End Try

            '*-----------------------------------------------
            '* Check values of parameters read from the file.
            '*-----------------------------------------------
            Dim iIndex As Integer
            'Check values of paramtere in cutsection part of config file
            For iIndex = 1 To SAParamFromFile(1).StepNum
                ' Each row from 1 to StepNum is checked on its own, and each bad row records its
                ' own error; drawing still goes on after the record.
                If SAParamFromFile(1).MaxCutOrFillHeight(iIndex) <= 0.0 Then
                    Utilities.RecordError(corridorState, Runtime.CorridorError.InvalidInputSubassembly, "MaxCut/FillHeight", "DaylightWithExternalFile")
                End If
            Next

            For iIndex = 1 To SAParamFromFile(1).StepNum
                ' A slope at or below zero is rejected, since the batter run later divides by this
                ' value.
                If SAParamFromFile(1).CutOrFillSlope(iIndex) <= 0.0 Then
                    Utilities.RecordError(corridorState, Runtime.CorridorError.InvalidInputSubassembly, "Cut/FillSlope", "DaylightWithExternalFile")
                End If
            Next

            For iIndex = 1 To SAParamFromFile(1).StepNum
                ' Zero is allowed and means no bench; only negative widths are reported.
                If SAParamFromFile(1).BenchWidth(iIndex) < 0.0 Then
                    Utilities.RecordError(corridorState, Runtime.CorridorError.InvalidInputSubassembly, "BenchWidth", "DaylightWithExternalFile")
                End If
            Next
            'Check values of paramtere in fillsetcion part of config file
            For iIndex = 1 To SAParamFromFile(2).StepNum
                ' The fill half is checked with the same rules as the cut half.
                If SAParamFromFile(2).MaxCutOrFillHeight(iIndex) <= 0.0 Then
                    Utilities.RecordError(corridorState, Runtime.CorridorError.InvalidInputSubassembly, "MaxCut/FillHeight", "DaylightWithExternalFile")
                End If
            Next

            For iIndex = 1 To SAParamFromFile(2).StepNum
                If SAParamFromFile(2).CutOrFillSlope(iIndex) <= 0.0 Then
                    Utilities.RecordError(corridorState, Runtime.CorridorError.InvalidInputSubassembly, "Cut/FillSlope", "DaylightWithExternalFile")
                End If
            Next

            For iIndex = 1 To SAParamFromFile(2).StepNum
                If 0.0 > SAParamFromFile(2).BenchWidth(iIndex) Then
                    Utilities.RecordError(corridorState, Runtime.CorridorError.InvalidInputSubassembly, "BenchWidth", "DaylightWithExternalFile")
                End If
            Next

            ' Thickness must be positive; after the error the default replaces it so lining shapes
            ' can still be built.
            If dMaterialThickness <= 0.0 Then
                Utilities.RecordError(corridorState, Runtime.CorridorError.InvalidInputSubassembly, "MaterialThickness", "DaylightWithExternalFile")
                dMaterialThickness = MaterialThicknessDefault
            End If

            '*---------------------------------------
            '* Point variables
            '*---------------------------------------
            Dim oOriginPoint As New PointInMem
            ' oPoint walks outward from the origin and always holds the tip of the step being
            ' built.
            Dim oPoint As New PointInMem
            ' Receives each surface intersection; Nothing marks a failed solve.
            Dim oDaylightPoint As IPoint = Nothing
            ' Holds the start of the current step, the point from which daylight is sought along a
            ' slope and from which a merge restarts.
            Dim dTempPoint3D As New PointInMem

            'dHorzArray and dVertArray need to be dynamic to create copies for different corridor station elevations
            Dim dHorzArray() As Double
            Dim dVertArray() As Double

            '*---------------------------------------
            '* Link variables
            '*---------------------------------------
            Dim oLinkPointArray(1) As Point
            '* Points, Codes and Links
            Dim oPoints As PointCollection = corridorState.Points
            ' Geometry reaches these collections only in the preview below or, after the walk, in
            ' AddCodeForPointAndLink.
            Dim oLinks As LinkCollection = corridorState.Links
            Dim oShapes As ShapeCollection = corridorState.Shapes
            '* Get the origin point in 3D World. This is set to 0,0 by default on an
            '* assembly that has not been connected to an alignment.
            Utilities.GetAlignmentAndOrigin(corridorState, alignmentObjectID, oOriginPoint)

            '* To begin, set the current point and the working point to match the origin point.
            oPoint.Station = oOriginPoint.Station
            oPoint.Offset = oOriginPoint.Offset
            oPoint.Elevation = oOriginPoint.Elevation

            dTempPoint3D.Station = oOriginPoint.Station
            dTempPoint3D.Offset = oOriginPoint.Offset
            dTempPoint3D.Elevation = oOriginPoint.Elevation

            '#################################################################################
            '# When the SA is run in assembly mode create a cross section view containing a
            '# bunch of points with codes that represent what the SA is meant to be doing.
            '# This will be used when displaying the SA in the assembly preview grid window.
            '# The code values are irrelevant at this stage. They can be anything as long as
            '# there is the basic original point and a couple of CutSlope and FillSlope link
            '# codes for each side.
            '###################################################################################
            If corridorState.Mode = Runtime.CorridorMode.Assembly Then
                ' The preview has a fixed shape: six links over nine array slots, with slot 0
                ' unused and slots 1 to 8 added as points.
                Const iNumOfShapeLink As Integer = 6
                Const iNumOfPoint As Integer = iNumOfShapeLink + 3
                ReDim dHorzArray(iNumOfPoint - 1)
                ReDim dVertArray(iNumOfPoint - 1)

                Dim oShapePointAry(iNumOfPoint - 1) As Point
                Dim oShapeLinkAry(iNumOfShapeLink - 1) As Link

                '-----------
                dHorzArray(0) = 0.0
                dVertArray(0) = 0.0

                Dim dV1 As Double
                Dim dV2 As Double
                ' Preview sizes follow the project units: 10 and 3 in feet, 3 and 1 otherwise.
                If (Utilities.IsProjectUnitsFeet()) Then
                    dV1 = 10.0
                    dV2 = 3.0
                Else
                    dV1 = 3.0
                    dV2 = 1.0
                End If


                '-----------
                'construct a cross section that represents the detail of the pavement strucutre as a whole.
                'will look like a simple road crown
                Dim iDivisor = 2
                ' Point 1 is the origin; points 2 to 4 form an upward cut profile and points 5 to
                ' 7 its downward fill mirror.
                dHorzArray(1) = 0.0
                dVertArray(1) = 0.0

                ' With metric units on the right side, dV1 = 3 and dV2 = 1, so point 2 is (1.5,
                ' 3), point 3 is (2.5, 3) and point 4 is (3.25, 4.5).
                dHorzArray(2) = dSide * dV1 / iDivisor
                dVertArray(2) = dV1

                ' Point 3 continues level from point 2 for dV2, forming the preview bench.
                dHorzArray(3) = dSide * ((dV1 / iDivisor) + (dV2))
                dVertArray(3) = dV1

                ' The last upward point lies a further quarter of dV1 outward and half of dV1
                ' higher than point 3.
                dHorzArray(4) = dSide * ((dV1 / iDivisor) + dV2 + (dV1 / iDivisor) / 2)
                dVertArray(4) = dVertArray(3) + dV1 / 2

                ' The fill points use the same offsets as the cut points with negated elevations:
                ' (1.5, -3), (2.5, -3) and (3.25, -4.5) in the metric example.
                dHorzArray(5) = dSide * dV1 / iDivisor
                dVertArray(5) = -dV1

                dHorzArray(6) = dSide * ((dV1 / iDivisor) + (dV2))
                dVertArray(6) = -dV1

                dHorzArray(7) = dSide * ((dV1 / iDivisor) + dV2 + (dV1 / iDivisor) / 2)
                dVertArray(7) = dVertArray(6) - dV1 / 2

                ' Point 8 sits at the outermost offset on the origin's level and receives no code
                ' and no link.
                dHorzArray(8) = dHorzArray(7)
                dVertArray(8) = 0.0
                '* Add points
                For iIndex = 1 To iNumOfShapeLink + 2
                    ' Points 1 to 8 are added; slot 0 of the coordinate arrays stays unused.
                    oShapePointAry(iIndex) = oPoints.Add(dHorzArray(iIndex), dVertArray(iIndex), "")
                Next
                '* Add codes to the points
                oShapePointAry(2).Codes.Add(sPointCode(2, 0))
                ' Code rows: 1 holds HingeCut and Hinge, 2 and 5 BenchIn, 3 and 6 BenchOut, 4
                ' HingeFill and Hinge, 7 Daylight and DaylightCut, 8 Daylight and DaylightFill.
                ' Point 3 thus ends the cut bench and carries the hinge codes, and point 6 does
                ' the same for fill.
                oShapePointAry(3).Codes.Add(sPointCode(3, 0))
                oShapePointAry(3).Codes.Add(sPointCode(1, 0))
                oShapePointAry(3).Codes.Add(sPointCode(1, 1))
                oShapePointAry(4).Codes.Add(sPointCode(7, 0))
                oShapePointAry(4).Codes.Add(sPointCode(7, 1))
                oShapePointAry(5).Codes.Add(sPointCode(5, 0))
                oShapePointAry(6).Codes.Add(sPointCode(6, 0))
                oShapePointAry(6).Codes.Add(sPointCode(4, 0))
                oShapePointAry(6).Codes.Add(sPointCode(4, 1))
                oShapePointAry(7).Codes.Add(sPointCode(8, 0))
                oShapePointAry(7).Codes.Add(sPointCode(8, 1))
                '* Add links to each pair of points
                For iIndex = 1 To 3
                    '* Set up 2 points to add the link
                    oLinkPointArray(0) = oShapePointAry(iIndex)
                    ' The cut profile links point 1 to 2, 2 to 3 and 3 to 4, stored in slots 0 to
                    ' 2 of oShapeLinkAry.
                    oLinkPointArray(1) = oShapePointAry(iIndex + 1)
                    ' Only the last cut link is added as DisplayOnly.
                    If iIndex = 3 Then
                        '* Add a link between this point and the next point
                        oShapeLinkAry(iIndex - 1) = oLinks.Add(oLinkPointArray, "", CorridorLinkDisplay.DisplayOnly)
                    Else
                        '* Add a link between this point and the next point.
                        oShapeLinkAry(iIndex - 1) = oLinks.Add(oLinkPointArray, "")
                    End If

                    ' Every preview link carries the Top and Datum codes.
                    oShapeLinkAry(iIndex - 1).Codes.Add(sLinkCode(1, 0))
                    oShapeLinkAry(iIndex - 1).Codes.Add(sLinkCode(5, 0))
                Next
                ' The final cut link is coded as the cut daylight, the first as a plain daylight
                ' link and the middle one as a bench.
                oShapeLinkAry(2).Codes.Add(sLinkCode(2, 0))
                oShapeLinkAry(2).Codes.Add(sLinkCode(2, 1))
                oShapeLinkAry(0).Codes.Add(sLinkCode(4, 0))
                oShapeLinkAry(1).Codes.Add(sLinkCode(7, 0))

                '* Create the ditch links
                oLinkPointArray(0) = oShapePointAry(1)
                ' The fill profile starts again at point 1 and runs to point 5, stored in slot 3.
                oLinkPointArray(1) = oShapePointAry(5)
                '* Add a link between the original point and the next point
                oShapeLinkAry(3) = oLinks.Add(oLinkPointArray, "")
                ' The first fill link gets Top and Datum like the cut links.
                oShapeLinkAry(3).Codes.Add(sLinkCode(1, 0))
                oShapeLinkAry(3).Codes.Add(sLinkCode(5, 0))

                ' Slots 4 and 5 link points 5 to 6 and 6 to 7; the last is DisplayOnly like its
                ' cut counterpart.
                For iIndex = 5 To 6
                    oLinkPointArray(0) = oShapePointAry(iIndex)
                    oLinkPointArray(1) = oShapePointAry(iIndex + 1)
                    If iIndex = 6 Then
                        '* Add a link between this point and the next point
                        oShapeLinkAry(iIndex - 1) = oLinks.Add(oLinkPointArray, "", CorridorLinkDisplay.DisplayOnly)
                    Else
                        '* Add a link between this point and the next point.
                        oShapeLinkAry(iIndex - 1) = oLinks.Add(oLinkPointArray, "")
                    End If

                    oShapeLinkAry(iIndex - 1).Codes.Add(sLinkCode(1, 0))
                    oShapeLinkAry(iIndex - 1).Codes.Add(sLinkCode(5, 0))
                Next

                ' Fill link codes mirror the cut ones: daylight, then bench, then fill daylight.
                oShapeLinkAry(3).Codes.Add(sLinkCode(4, 0))
                oShapeLinkAry(4).Codes.Add(sLinkCode(7, 0))
                oShapeLinkAry(5).Codes.Add(sLinkCode(3, 0))
                oShapeLinkAry(5).Codes.Add(sLinkCode(3, 1))

                ' The preview never reads the target surface, so none of the stepping below runs
                ' in assembly mode.
                Exit Sub
            End If

            '##########################################################
            'In template mode, get actual input parameter from parent
            '##########################################################
            Dim targetSurfaceID As ObjectId
            ' TargetDTM must resolve to a surface; a missing logical name throws, and the catch
            ' turns it into a warning.
            Try
                targetSurfaceID = iParamsSurface.Value("TargetDTM")
            Catch
                corridorState.RecordError(Runtime.CorridorError.LogicalNameNotFound, Runtime.CorridorErrorLevel.Warning, _
                                          "Logical Name: 'TargetDTM'", _
                                          "DaylightWithExternalFile", True)
                ' Leaving here draws nothing for this section.
                Exit Sub
            End Try

            '-----------

            '* Determine if we are filling or cutting
            Dim eFilOrCut As Utilities.FillOrCut = Utilities.FillOrCut.UndefinedSituation
            ' An origin above the surface means fill; otherwise the section is treated as cut.
            If (corridorState.IsAboveSurface(targetSurfaceID, alignmentObjectID, oOriginPoint)) Then
                eFilOrCut = Utilities.FillOrCut.FillSituation
            Else
                eFilOrCut = Utilities.FillOrCut.CutSituation
            End If

            ' Both flag arrays are indexed by iStepCounter and grow by one slot per completed
            ' step. bFlagDaylightHasDitch is set True only where a ditch's points were added for
            ' that step. bFlagBenchHasBeenCreated is set True only where the step's bench width
            ' was non-zero.
            Dim bFlagDaylightHasDitch(1) As Boolean
            ' Both flag arrays start with indexes 0 and 1, so step 1 writes to index 1; index 0 is
            ' never set True.
            bFlagDaylightHasDitch(0) = False
            Dim bFlagBenchHasBeenCreated(1) As Boolean

            ' Counts steps from 1 and runs one ahead of the finished steps; it is reduced by one
            ' after the walk to give the number of steps drawn.
            Dim iStepCounter As Integer = 1

            ' Index 1 is the origin at (0, 0) relative; the walk appends every break point after
            ' it.
            ReDim dHorzArray(1)
            dHorzArray(1) = 0.0
            ReDim dVertArray(1)
            dVertArray(1) = 0.0

            '************************************************
            'Cut situation
            '************************************************
            If eFilOrCut = Utilities.FillOrCut.CutSituation Then
                'get the point, slopes and bench information by
                'progressively searching for an intersection with the target surface.
                Dim jIndex As Integer = 1
                'Loop the range of file line until reach the end of cut section.
                Do Until (corridorState.IsAboveSurface(targetSurfaceID, alignmentObjectID, oPoint) Or _
                          (corridorState.IntersectSurface(targetSurfaceID, alignmentObjectID, oPoint, (Not (iSide = 1)), 1.0E+13) Is Nothing))
                    '*------------------------------------------------------------------------
                    '* Get min height of cut batter
                    '*------------------------------------------------------------------------
                    dTempPoint3D.Elevation = oPoint.Elevation
                    ' The loop runs while the walking point is below the surface and an
                    ' intersection still exists along an almost vertical upward slope of 1e13 on
                    ' the drawing side. Each pass is one step: its start is saved here before
                    ' oPoint rises to the step's top.
                    dTempPoint3D.Offset = oPoint.Offset

                    ' Cut steps rise: with height 6 and slope 2 on the right side, a step starting
                    ' at (0, 0) ends at (3, 6).
                    oPoint.Elevation = oPoint.Elevation + SAParamFromFile(1).MaxCutOrFillHeight(jIndex)
                    '*------------------------------------------------------------------------
                    '* Get cut batter slope like (1: 0.5), (1:1) and (1:1.5)
                    '*------------------------------------------------------------------------
                    '* Increment offset by desired vertical measurement
                    If SAParamFromFile(1).CutOrFillSlope(jIndex) = VerticalSlope Then
                        ' A vertical row keeps the offset, so the step top lies straight above its
                        ' start.
                        oPoint.Offset = oPoint.Offset
                    Else
                        oPoint.Offset = oPoint.Offset _
                                        + dSide * SAParamFromFile(1).MaxCutOrFillHeight(jIndex) / SAParamFromFile(1).CutOrFillSlope(jIndex)
                    End If

                    '*------------------------------------------------------------------------
                    'Increase by one element per each loop, array index must < stepNum.
                    '*------------------------------------------------------------------------
                    ReDim Preserve dHorzArray(UBound(dHorzArray) + 1)
                    ' One slot is added for the step's end, later filled with either the batter
                    ' top or the daylight point.
                    ReDim Preserve dVertArray(UBound(dVertArray) + 1)

                    'If point is above surface again, check next cutting layer
                    'if reach the last cutting layer and isInfinity is true, then using current last layer and search until check intercect point with target surface.
                    'isIntercect can not found when point is above target surface and no intersect with adjacent links
                    If corridorState.IsAboveSurface(targetSurfaceID, alignmentObjectID, oPoint) Or iStepCounter = SAParamFromFile(1).StepNum And SAParamFromFile(1).isInfinity = False Then

                        '*------------------------------------------------------------------------
                        'If IsActualDaylightUseFixedSlope is false, intersting with latest point instead of actual daylight point basing on fixed slope
                        'Current cutting layer's slope
                        '*------------------------------------------------------------------------
                        If SAParamFromFile(1).IsActualDaylightUseFixedSlope = False Then
                            '*------------------------------------------------------------------------
                            'Try to intersect target surface when the cutting slope line is used until actural daylight
                            '*------------------------------------------------------------------------
                            Try
                                ' Reached when the step top is above the surface, or on the last
                                ' row with isInfinity False, since VB And binds tighter than Or.
                                ' The daylight is sought from the step start along the row's
                                ' slope, so the final segment stops on the surface instead of at
                                ' the full step height.
                                oDaylightPoint = corridorState.IntersectSurface(targetSurfaceID, alignmentObjectID, dTempPoint3D, (Not (iSide = 1)), SAParamFromFile(1).CutOrFillSlope(jIndex))
                            Catch ex As Exception
                                ' Any exception from the solve is treated as no intersection.
                                oDaylightPoint = Nothing
                            End Try
                            ' if intersect with target surface, use the intersect point as actual daylight
                            If oDaylightPoint IsNot Nothing Then
                                ' The daylight point replaces the step top in the slot just added.
                                dHorzArray(UBound(dHorzArray)) = oDaylightPoint.Offset - oOriginPoint.Offset
                                dVertArray(UBound(dVertArray)) = oDaylightPoint.Elevation - oOriginPoint.Elevation
                            Else
                                ' Without a daylight point nothing is drawn, because points are
                                ' created only after the walk.
                                Utilities.RecordError(corridorState, Runtime.CorridorError.SurfaceSolveFailure, "", "DaylightWithExternalFile")
                                Exit Sub
                            End If
                            'Compare actual daylight point and the last latest really intersect point which is above target surface
                            'If the elevation difference between actual daylight point and cutting layer is lower than min cut height,
                            'check whether we encounter ditch with bench or not.
                            'If yes, remove all ditch point and daylight point, then using the latest really interset point as actual daylight and do the calculation again.
                            If iStepCounter <> 1 AndAlso Math.Abs(oDaylightPoint.Elevation - dTempPoint3D.Elevation) < dMinCutHeight Then
                                'check whether we encounter ditch with bench or not.
                                '*Yes
                                If bFlagDaylightHasDitch(iStepCounter - 1) = False And bFlagBenchHasBeenCreated(iStepCounter - 1) = True Then
                                    'remove all ditch point and daylight point
                                    ReDim Preserve dHorzArray(UBound(dHorzArray) - 2)
                                    ' Reached from step 2 on when the final segment changes
                                    ' elevation by less than the minimum cut height. The trim
                                    ' drops the daylight slot and everything the previous step
                                    ' stored after its batter top; here that is a bench end, so
                                    ' two slots go. With a minimum of 0.5 and a final step
                                    ' starting at elevation 6 whose daylight is at 6.3, the gap of
                                    ' 0.3 triggers the merge, and the previous batter is extended
                                    ' to the surface instead.
                                    ReDim Preserve dVertArray(UBound(dVertArray) - 2)
                                ElseIf bFlagDaylightHasDitch(iStepCounter - 1) = True And bFlagBenchHasBeenCreated(iStepCounter - 1) = True Then
                                    'remove all bench point and daylight point
                                    ReDim Preserve dHorzArray(UBound(dHorzArray) - 5)
                                    ' Bench with ditch: the daylight, the bench end and three
                                    ' ditch points go, five slots in all.
                                    ReDim Preserve dVertArray(UBound(dVertArray) - 5)
                                Else
                                    'only remove daylight point
                                    ReDim Preserve dHorzArray(UBound(dHorzArray) - 1)
                                    ' No bench: only the daylight slot goes, leaving the previous
                                    ' batter top last.
                                    ReDim Preserve dVertArray(UBound(dVertArray) - 1)
                                End If

                                'Adjust tempPoint3D between dTempPoint3D and oPoint again
                                dTempPoint3D.Elevation = dVertArray((UBound(dVertArray)) - 1) + oOriginPoint.Elevation
                                ' The solve restarts from the slot before the previous batter top,
                                ' which is the previous step's start, or the origin when that step
                                ' was step 1.
                                dTempPoint3D.Offset = dHorzArray((UBound(dHorzArray)) - 1) + oOriginPoint.Offset
                                Try
                                    '* check whichever is belong to current layer or previous layer respectively.
                                    If iStepCounter > jIndex Then
                                        ' The previous step used row jIndex - 1, unless isInfinity
                                        ' has been repeating the last row: then iStepCounter has
                                        ' passed jIndex and the previous step used row jIndex.
                                        oDaylightPoint = corridorState.IntersectSurface(targetSurfaceID, alignmentObjectID, dTempPoint3D, (Not (iSide = 1)), SAParamFromFile(1).CutOrFillSlope(jIndex))
                                    Else
                                        ' Otherwise iStepCounter equals jIndex here, and row
                                        ' jIndex - 1 is at least 1 because a merge needs
                                        ' iStepCounter above 1.
                                        oDaylightPoint = corridorState.IntersectSurface(targetSurfaceID, alignmentObjectID, dTempPoint3D, (Not (iSide = 1)), SAParamFromFile(1).CutOrFillSlope(jIndex - 1))
                                    End If
                                Catch ex As Exception
                                    oDaylightPoint = Nothing
                                End Try
                                'Intersect with the target surface again
                                'Find the first one which intersect with target succesfully
                                If oDaylightPoint IsNot Nothing Then
                                    ' The new daylight overwrites the previous batter top, so the
                                    ' two steps become one.
                                    dHorzArray(UBound(dHorzArray)) = oDaylightPoint.Offset - oOriginPoint.Offset
                                    dVertArray(UBound(dVertArray)) = oDaylightPoint.Elevation - oOriginPoint.Elevation
                                    ' One step fewer; the flag writes below then clear the merged
                                    ' step's bench and ditch.
                                    iStepCounter = iStepCounter - 1
                                Else
                                    Utilities.RecordError(corridorState, Runtime.CorridorError.SurfaceSolveFailure, "", "DaylightWithExternalFile")
                                    Exit Sub
                                End If
                            End If

                            ' The final step never has a bench or ditch of its own; after a merge
                            ' this also clears the flags of the step it merged into, which
                            ' AddCodeForPointAndLink reads.
                            bFlagDaylightHasDitch(iStepCounter) = False
                            bFlagBenchHasBeenCreated(iStepCounter) = False
                            ' Pushes the counter one past the final step, matching the decrement
                            ' after the walk.
                            iStepCounter = iStepCounter + 1
                        Else
                            '*-----------------------------------------------------------------------------------
                            'Try to intersect target surface when the cutting slope line is used  constant slope
                            'If intersect with target surface, use the intersect point as actual daylight
                            '*-----------------------------------------------------------------------------------
                            Try
                                ' Same flow as the row-slope branch, but the daylight follows the
                                ' fixed slope from the step start.
                                oDaylightPoint = corridorState.IntersectSurface(targetSurfaceID, alignmentObjectID, dTempPoint3D, (Not (iSide = 1)), SAParamFromFile(1).ActualDaylightFixedSlope)
                            Catch ex As Exception
                                oDaylightPoint = Nothing
                            End Try

                            If oDaylightPoint IsNot Nothing Then
                                dHorzArray(UBound(dHorzArray)) = oDaylightPoint.Offset - oOriginPoint.Offset
                                dVertArray(UBound(dVertArray)) = oDaylightPoint.Elevation - oOriginPoint.Elevation
                            Else
                                Utilities.RecordError(corridorState, Runtime.CorridorError.SurfaceSolveFailure, "", "DaylightWithExternalFile")
                                Exit Sub
                            End If

                            ' The merge test and the trim sizes match the row-slope branch; only
                            ' the slope of the new solve differs.
                            If iStepCounter <> 1 AndAlso Math.Abs(oDaylightPoint.Elevation - dTempPoint3D.Elevation) < dMinCutHeight Then

                                If bFlagDaylightHasDitch(iStepCounter - 1) = False And bFlagBenchHasBeenCreated(iStepCounter - 1) = True Then
                                    '* remove all ditch point and daylight point
                                    ReDim Preserve dHorzArray(UBound(dHorzArray) - 2)
                                    ReDim Preserve dVertArray(UBound(dVertArray) - 2)
                                ElseIf bFlagDaylightHasDitch(iStepCounter - 1) = True And bFlagBenchHasBeenCreated(iStepCounter - 1) = True Then
                                    '* remove all bench point and daylight point
                                    ReDim Preserve dHorzArray(UBound(dHorzArray) - 5)
                                    ReDim Preserve dVertArray(UBound(dVertArray) - 5)
                                Else
                                    '* only remove daylight point
                                    ReDim Preserve dHorzArray(UBound(dHorzArray) - 1)
                                    ReDim Preserve dVertArray(UBound(dVertArray) - 1)
                                End If

                                'Adjust tempPoint3D between dTempPoint3D and oPoint again
                                dTempPoint3D.Elevation = dVertArray((UBound(dVertArray)) - 1) + oOriginPoint.Elevation
                                dTempPoint3D.Offset = dHorzArray((UBound(dHorzArray)) - 1) + oOriginPoint.Offset
                                Try
                                    ' After a merge the fixed slope is used again, whichever row
                                    ' the previous step took.
                                    oDaylightPoint = corridorState.IntersectSurface(targetSurfaceID, alignmentObjectID, dTempPoint3D, (Not (iSide = 1)), SAParamFromFile(1).ActualDaylightFixedSlope)
                                Catch ex As Exception
                                    oDaylightPoint = Nothing
                                End Try

                                If oDaylightPoint IsNot Nothing Then
                                    dHorzArray(UBound(dHorzArray)) = oDaylightPoint.Offset - oOriginPoint.Offset
                                    dVertArray(UBound(dVertArray)) = oDaylightPoint.Elevation - oOriginPoint.Elevation
                                    ' The merged step counts once.
                                    iStepCounter = iStepCounter - 1
                                Else
                                    Utilities.RecordError(corridorState, Runtime.CorridorError.SurfaceSolveFailure, "", "DaylightWithExternalFile")
                                    Exit Sub
                                End If
                            End If

                            ' Clears the final step's flags, or after a merge those of the step it
                            ' merged into.
                            bFlagDaylightHasDitch(iStepCounter) = False
                            bFlagBenchHasBeenCreated(iStepCounter) = False
                            iStepCounter = iStepCounter + 1

                        End If
                        ' Every path through this branch ends the walk with a daylight point
                        ' stored.
                        Exit Do

                    Else
                        '*------------------------------------------------------------------------
                        '* Otherwise, if point is below surface, check hinge point and points defining daylight
                        '*------------------------------------------------------------------------

                        '* Set intersection point
                        dTempPoint3D.Elevation = oPoint.Elevation
                        ' The step top is below ground: it becomes the next step's start and is
                        ' stored in the slot added above.
                        dTempPoint3D.Offset = oPoint.Offset

                        '* Add intersection point index to array
                        dHorzArray(UBound(dHorzArray)) = oPoint.Offset - oOriginPoint.Offset
                        dVertArray(UBound(dVertArray)) = oPoint.Elevation - oOriginPoint.Elevation
                        ' Set for each step so AddCodeForPointAndLink knows whether bench points
                        ' follow this top.
                        bFlagBenchHasBeenCreated(iStepCounter) = False

                        ' Widths within 1e-6 of zero skip the bench, so the next step starts at
                        ' this top.
                        If Not (FuzzyEqual(SAParamFromFile(1).BenchWidth(jIndex), 0.0)) Then
                            bFlagBenchHasBeenCreated(iStepCounter) = True
                            ' Bench end: width 3 at grade 0.02 on the right side moves a top at
                            ' (3, 6) to (6, 6.06).
                            oPoint.Elevation = oPoint.Elevation + SAParamFromFile(1).BenchWidth(jIndex) * SAParamFromFile(1).BenchSlope(jIndex)
                            oPoint.Offset = oPoint.Offset + dSide * SAParamFromFile(1).BenchWidth(jIndex)
                            ReDim Preserve dHorzArray(UBound(dHorzArray) + 1)
                            ReDim Preserve dVertArray(UBound(dVertArray) + 1)
                            ' A bench end above the surface means the bench itself reaches
                            ' daylight.
                            If corridorState.IsAboveSurface(targetSurfaceID, alignmentObjectID, oPoint) Then
                                '* If the new, second point is above surface,
                                '* calculate intersection with daylight
                                Try
                                    ' The search starts from the batter top saved in dTempPoint3D,
                                    ' so the bench ends on the surface.
                                    oDaylightPoint = corridorState.IntersectSurface(targetSurfaceID, alignmentObjectID, dTempPoint3D, (Not (iSide = 1)), SAParamFromFile(1).BenchSlope(jIndex))
                                Catch ex As Exception
                                    oDaylightPoint = Nothing
                                End Try

                                If oDaylightPoint IsNot Nothing Then
                                    dHorzArray(UBound(dHorzArray)) = oDaylightPoint.Offset - oOriginPoint.Offset
                                    dVertArray(UBound(dVertArray)) = oDaylightPoint.Elevation - oOriginPoint.Elevation
                                Else
                                    ' A bench that cannot meet the surface stops the draw with a
                                    ' solve error.
                                    Utilities.RecordError(corridorState, Runtime.CorridorError.SurfaceSolveFailure, "", "DaylightWithExternalFile")
                                    Exit Sub
                                End If
                                '*------------------------------------------------------------------------
                                'Increase next step number,in otherwords, increase the counter.
                                '*------------------------------------------------------------------------
                                iStepCounter = iStepCounter + 1
                                Exit Do
                            Else
                                '* if the second point is below surface
                                dHorzArray(UBound(dHorzArray)) = oPoint.Offset - oOriginPoint.Offset
                                ' The bench end is below ground, so it is kept as computed and a
                                ' ditch may be cut into the bench.
                                dVertArray(UBound(dVertArray)) = oPoint.Elevation - oOriginPoint.Elevation
                                ' Cleared before the optional ditch so a skipped ditch leaves the
                                ' step as a plain bench.
                                bFlagDaylightHasDitch(iStepCounter) = False
                                'Create ditch code
                                If SAParamFromFile(1).DitchExistence(jIndex) Then
                                    '-------------------------------------------------
                                    Dim originalDitchIn As New PointInMem()
                                    Dim originalDitchOut As New PointInMem()

                                    ' The ditch is laid on the bench line from the batter top, the
                                    ' slot before last, to the bench end, the last slot.
                                    originalDitchIn.Offset = dHorzArray((UBound(dHorzArray)) - 1) + oOriginPoint.Offset
                                    originalDitchIn.Elevation = dVertArray((UBound(dVertArray)) - 1) + oOriginPoint.Elevation

                                    originalDitchOut.Offset = dHorzArray(UBound(dHorzArray)) + oOriginPoint.Offset
                                    originalDitchOut.Elevation = dVertArray(UBound(dVertArray)) + oOriginPoint.Elevation


                                    Dim newDitchIn As New PointInMem()
                                    Dim newDitchBottomIn As New PointInMem()
                                    Dim newDitchBottomOut As New PointInMem()

                                    'calculate in slope point
                                    newDitchIn.Elevation = originalDitchOut.Elevation - SAParamFromFile(1).DitchInnerHeight(jIndex)
                                    ' In cut the ditch hangs below the bench end and reaches back
                                    ' toward the road: with the bench end at (10, 6), depth 1 and
                                    ' slope 2, the inner corner is at (9.5, 5).
                                    If SAParamFromFile(1).DitchInnerSlope(jIndex) = VerticalSlope Then
                                        ' A vertical inner wall puts that corner straight below
                                        ' the bench end.
                                        newDitchIn.Offset = originalDitchOut.Offset
                                    Else
                                        newDitchIn.Offset = originalDitchOut.Offset _
                                        - dSide * SAParamFromFile(1).DitchInnerHeight(jIndex) / SAParamFromFile(1).DitchInnerSlope(jIndex)
                                    End If

                                    '----------------------------------------------------
                                    '* Calculate ditch bottom in
                                    '----------------------------------------------------
                                    newDitchBottomIn.Elevation = newDitchIn.Elevation + SAParamFromFile(1).DitchBottomWidth(jIndex) * SAParamFromFile(1).DitchBottomSlope(jIndex)
                                    ' The bottom runs further toward the road: width 1 at grade 0
                                    ' gives (8.5, 5).
                                    newDitchBottomIn.Offset = newDitchIn.Offset - dSide * SAParamFromFile(1).DitchBottomWidth(jIndex)
                                    '----------------------------------------------------
                                    '* Calculate ditch bottom out by line intersection
                                    '----------------------------------------------------
                                    If LineIntersect(originalDitchIn, originalDitchOut, newDitchBottomIn, (-1.0 * dSide * SAParamFromFile(1).DitchOuterSlope(jIndex)), newDitchBottomOut) Then
                                        '----------------------------------------------------
                                        '* Reasonableness test for ditch
                                        '----------------------------------------------------
                                        If (((FuzzyEqualGreaterThan(newDitchBottomOut.Offset * dSide, originalDitchIn.Offset * dSide)) And _
                                             (FuzzyEqualLessThan(newDitchBottomOut.Offset * dSide, originalDitchOut.Offset * dSide))) And _
                                             ((FuzzyEqualGreaterThan(newDitchBottomOut.Elevation, originalDitchOut.Elevation) And _
                                              FuzzyEqualLessThan(newDitchBottomOut.Elevation, originalDitchIn.Elevation)) Or _
                                             (FuzzyEqualGreaterThan(newDitchBottomOut.Elevation, originalDitchIn.Elevation) And _
                                              FuzzyEqualLessThan(newDitchBottomOut.Elevation, originalDitchOut.Elevation))) _
                                             ) Then
                                            '  OK: bottom of ditch is within X an d Y bounds of line segment
                                        Else

                                            ' The outer wall from the bottom's far corner must
                                            ' meet the bench inside the segment's offset range and
                                            ' inside its elevation range, in either order. With
                                            ' the bench from (7, 6) to (10, 6), the bottom corner
                                            ' at (8.5, 5) and outer slope 1, k is -1 and the
                                            ' meeting point is (7.5, 6), inside the bench, so the
                                            ' ditch is kept.
                                            Utilities.RecordWarning(corridorState, Runtime.CorridorError.NoWarning, String.Format(My.Resources.Resources.CUT_DITCH_WIDTH_WARNING, iStepCounter), "DaylightWithExternalFile")
                                            ' A failed test leaves the step as a plain bench: no
                                            ' ditch points are added and its ditch flag stays
                                            ' False.
                                            GoTo NoDitch
                                        End If
                                        'If fails Then take off whole ditch.

                                    Else
                                        '* Line intersection returns parameters in parallel. Take off whole
                                        '* Ditch.
                                        Utilities.RecordWarning(corridorState, Runtime.CorridorError.NoWarning, String.Format(My.Resources.Resources.CUT_DITCH_WIDTH_WARNING, iStepCounter), "DaylightWithExternalFile")
                                        ' LineIntersect also fails for parallel lines or a bench
                                        ' with no horizontal extent, dropping the ditch the same
                                        ' way.
                                        GoTo NoDitch
                                    End If
                                    '----------------------------------------------------
                                    '* Now add last two points to arrays
                                    '----------------------------------------------------
                                    '* Add intersection point index to array
                                    ReDim Preserve dHorzArray(UBound(dHorzArray) + 3)
                                    ' Three more slots are added and the bench end's old slot is
                                    ' reused, so the step now reads batter top, outer-wall top,
                                    ' bottom corner, inner corner, bench end in outward order;
                                    ' with the example values (7, 6), (7.5, 6), (8.5, 5), (9.5,
                                    ' 5), (10, 6).
                                    ReDim Preserve dVertArray(UBound(dVertArray) + 3)
                                    dHorzArray(UBound(dHorzArray) - 1) = newDitchIn.Offset - oOriginPoint.Offset
                                    dVertArray(UBound(dVertArray) - 1) = newDitchIn.Elevation - oOriginPoint.Elevation
                                    dHorzArray(UBound(dHorzArray) - 2) = newDitchBottomIn.Offset - oOriginPoint.Offset
                                    dVertArray(UBound(dVertArray) - 2) = newDitchBottomIn.Elevation - oOriginPoint.Elevation
                                    dHorzArray(UBound(dHorzArray) - 3) = newDitchBottomOut.Offset - oOriginPoint.Offset
                                    dVertArray(UBound(dVertArray) - 3) = newDitchBottomOut.Elevation - oOriginPoint.Elevation
                                    dHorzArray(UBound(dHorzArray)) = originalDitchOut.Offset - oOriginPoint.Offset
                                    dVertArray(UBound(dVertArray)) = originalDitchOut.Elevation - oOriginPoint.Elevation
                                    ' The step now holds four points after its batter top, which
                                    ' is why a merge removes five slots together with the
                                    ' daylight.
                                    bFlagDaylightHasDitch(iStepCounter) = True
                                End If
                            End If

                        End If
' Reached after every step that did not reach daylight, with or without a ditch.
NoDitch:
                        ' With isInfinity the last row is reused: jIndex is stepped back so the
                        ' increment leaves it at StepNum.
                        If jIndex = SAParamFromFile(1).StepNum And SAParamFromFile(1).isInfinity = True Then
                            jIndex = jIndex - 1
                        End If
                        ' jIndex moves to the next row, or stays on StepNum when held back above.
                        jIndex += 1
                        ' iStepCounter advances on every step even while jIndex is held, so it can
                        ' run past StepNum.
                        iStepCounter = iStepCounter + 1
                        ' The flag arrays grow by one slot per step, and the new slot starts False
                        ' for the next step.
                        ReDim Preserve bFlagDaylightHasDitch(UBound(bFlagDaylightHasDitch) + 1)
                        ReDim Preserve bFlagBenchHasBeenCreated(UBound(bFlagBenchHasBeenCreated) + 1)
                        bFlagDaylightHasDitch(UBound(bFlagDaylightHasDitch)) = False
                        bFlagBenchHasBeenCreated(UBound(bFlagBenchHasBeenCreated)) = False
                    End If


                Loop
                '*----------------------------------------------------
                '* Fill situation
                '*----------------------------------------------------
            ElseIf eFilOrCut = Utilities.FillOrCut.FillSituation Then
                Dim jIndex As Integer = 1
                '* Cyle until daylight with surface

                Do Until (Not corridorState.IsAboveSurface(targetSurfaceID, alignmentObjectID, oPoint) Or _
                          (corridorState.IntersectSurface(targetSurfaceID, alignmentObjectID, oPoint, (Not (iSide = 1)), -1.0E+13) Is Nothing))


                    '***************************
                    '* Get min height of fill slope
                    '***************************
                    dTempPoint3D.Elevation = oPoint.Elevation
                    ' The fill loop runs while the walking point is above the surface and an
                    ' intersection still exists along an almost vertical downward slope of -1e13.
                    ' Each pass first saves the step's start, then drops by the row height.
                    dTempPoint3D.Offset = oPoint.Offset

                    ' Fill steps fall: height 4 and slope 2 on the right side take a start at (0,
                    ' 0) to (2, -4).
                    oPoint.Elevation = oPoint.Elevation - _
                                      SAParamFromFile(2).MaxCutOrFillHeight(jIndex)
                    '*---------------------------------------------------
                    '* Get fill slope like (1:1), (1:2), (1:4:1) and so on
                    '*---------------------------------------------------
                    If SAParamFromFile(2).CutOrFillSlope(jIndex) = VerticalSlope Then
                        oPoint.Offset = oPoint.Offset
                    Else
                        ' The run is height over slope pushed outward by dSide; the 9999 sentinel
                        ' keeps the offset.
                        oPoint.Offset = oPoint.Offset + dSide * SAParamFromFile(2).MaxCutOrFillHeight(jIndex) / SAParamFromFile(2).CutOrFillSlope(jIndex)
                    End If

                    ReDim Preserve dHorzArray(UBound(dHorzArray) + 1)
                    ' One slot for the step's end, filled with either the batter bottom or the
                    ' daylight.
                    ReDim Preserve dVertArray(UBound(dVertArray) + 1)
                    '*----------------------------------------------------
                    'Below surface or last layer reached. Find the daylight.
                    '*----------------------------------------------------
                    If Not corridorState.IsAboveSurface(targetSurfaceID, alignmentObjectID, oPoint) Or iStepCounter = SAParamFromFile(2).StepNum And SAParamFromFile(2).isInfinity = False Then
                        '*-----------------------------------------------------------------------
                        'IsActualDaylightUseFixedSlope is true, referring config file for fill setion
                        '*-----------------------------------------------------------------------
                        If SAParamFromFile(2).IsActualDaylightUseFixedSlope = False Then


                            Try
                                ' Reached when the batter bottom is not above the surface, or on
                                ' the last row with isInfinity False. The row slope is negated so
                                ' the search falls from the step start toward the ground.
                                oDaylightPoint = corridorState.IntersectSurface(targetSurfaceID, alignmentObjectID, dTempPoint3D, (Not (iSide = 1)), -SAParamFromFile(2).CutOrFillSlope(jIndex))
                            Catch ex As Exception
                                oDaylightPoint = Nothing

                            End Try

                            If oDaylightPoint IsNot Nothing Then
                                dHorzArray(UBound(dHorzArray)) = oDaylightPoint.Offset - oOriginPoint.Offset
                                dVertArray(UBound(dVertArray)) = oDaylightPoint.Elevation - oOriginPoint.Elevation
                            Else
                                Utilities.RecordError(corridorState, Runtime.CorridorError.SurfaceSolveFailure, "", "DaylightWithExternalFile")
                                Exit Sub
                            End If

                            ' Merges a short final segment as in cut, using dMinFillHeight: with a
                            ' minimum of 0.5, a final step starting at -4 and daylight at -4.2,
                            ' the previous batter is extended to the surface and the step count
                            ' falls by one. The trim removes 2, 5 or 1 slots according to the
                            ' previous step's bench and ditch flags.
                            If iStepCounter <> 1 AndAlso Math.Abs(oDaylightPoint.Elevation - dTempPoint3D.Elevation) < dMinFillHeight Then
                                If bFlagDaylightHasDitch(iStepCounter - 1) = False And bFlagBenchHasBeenCreated(iStepCounter - 1) = True Then
                                    ReDim Preserve dHorzArray(UBound(dHorzArray) - 2)
                                    ReDim Preserve dVertArray(UBound(dVertArray) - 2)
                                ElseIf bFlagDaylightHasDitch(iStepCounter - 1) = True And bFlagBenchHasBeenCreated(iStepCounter - 1) = True Then
                                    ReDim Preserve dHorzArray(UBound(dHorzArray) - 5)
                                    ReDim Preserve dVertArray(UBound(dVertArray) - 5)
                                Else
                                    ReDim Preserve dHorzArray(UBound(dHorzArray) - 1)
                                    ReDim Preserve dVertArray(UBound(dVertArray) - 1)
                                End If
                                'Adjust tempPoint3D between dTempPoint3D and oPoint again
                                dTempPoint3D.Elevation = dVertArray((UBound(dVertArray)) - 1) + oOriginPoint.Elevation
                                ' The restart point is the previous step's start, read from the
                                ' slot before the previous batter bottom.
                                dTempPoint3D.Offset = dHorzArray((UBound(dHorzArray)) - 1) + oOriginPoint.Offset
                                Try
                                    ' Same row choice as in cut: row jIndex once isInfinity has
                                    ' been repeating the last row, otherwise row jIndex - 1.
                                    If iStepCounter > jIndex Then
                                        oDaylightPoint = corridorState.IntersectSurface(targetSurfaceID, alignmentObjectID, dTempPoint3D, (Not (iSide = 1)), -SAParamFromFile(2).CutOrFillSlope(jIndex))
                                    Else
                                        oDaylightPoint = corridorState.IntersectSurface(targetSurfaceID, alignmentObjectID, dTempPoint3D, (Not (iSide = 1)), -SAParamFromFile(2).CutOrFillSlope(jIndex - 1))
                                    End If

                                Catch ex As Exception
                                    oDaylightPoint = Nothing

                                End Try
                                If oDaylightPoint IsNot Nothing Then
                                    dHorzArray(UBound(dHorzArray)) = oDaylightPoint.Offset - oOriginPoint.Offset
                                    dVertArray(UBound(dVertArray)) = oDaylightPoint.Elevation - oOriginPoint.Elevation
                                    ' The merged step now ends at the new daylight and counts
                                    ' once.
                                    iStepCounter = iStepCounter - 1
                                Else
                                    Utilities.RecordError(corridorState, Runtime.CorridorError.SurfaceSolveFailure, "", "DaylightWithExternalFile")
                                    Exit Sub
                                End If
                            End If

                            ' Clears the final step's flags, or after a merge those of the step it
                            ' merged into.
                            bFlagDaylightHasDitch(iStepCounter) = False
                            bFlagBenchHasBeenCreated(iStepCounter) = False
                            iStepCounter = iStepCounter + 1
                        Else


                            Try
                                ' The fixed slope is negated as well, so fill daylight always
                                ' searches downward.
                                oDaylightPoint = corridorState.IntersectSurface(targetSurfaceID, alignmentObjectID, dTempPoint3D, (Not (iSide = 1)), -SAParamFromFile(2).ActualDaylightFixedSlope)
                            Catch ex As Exception
                                oDaylightPoint = Nothing
                            End Try

                            If oDaylightPoint IsNot Nothing Then
                                dHorzArray(UBound(dHorzArray)) = oDaylightPoint.Offset - oOriginPoint.Offset
                                dVertArray(UBound(dVertArray)) = oDaylightPoint.Elevation - oOriginPoint.Elevation
                            Else
                                Utilities.RecordError(corridorState, Runtime.CorridorError.SurfaceSolveFailure, "", "DaylightWithExternalFile")
                                Exit Sub
                            End If

                            If iStepCounter <> 1 AndAlso Math.Abs(oDaylightPoint.Elevation - dTempPoint3D.Elevation) < dMinFillHeight Then

                                ' Trim sizes match the row-slope branch.
                                If bFlagDaylightHasDitch(iStepCounter - 1) = False And bFlagBenchHasBeenCreated(iStepCounter - 1) = True Then
                                    ReDim Preserve dHorzArray(UBound(dHorzArray) - 2)
                                    ReDim Preserve dVertArray(UBound(dVertArray) - 2)
                                ElseIf bFlagDaylightHasDitch(iStepCounter - 1) = True And bFlagBenchHasBeenCreated(iStepCounter - 1) = True Then
                                    ReDim Preserve dHorzArray(UBound(dHorzArray) - 5)
                                    ReDim Preserve dVertArray(UBound(dVertArray) - 5)
                                Else
                                    ReDim Preserve dHorzArray(UBound(dHorzArray) - 1)
                                    ReDim Preserve dVertArray(UBound(dVertArray) - 1)
                                End If
                                'Adjust tempPoint3D between dTempPoint3D and oPoint again
                                dTempPoint3D.Elevation = dVertArray((UBound(dVertArray)) - 1) + oOriginPoint.Elevation
                                dTempPoint3D.Offset = dHorzArray((UBound(dHorzArray)) - 1) + oOriginPoint.Offset

                                Try
                                    ' The previous step's start is solved again with the fixed
                                    ' slope.
                                    oDaylightPoint = corridorState.IntersectSurface(targetSurfaceID, alignmentObjectID, dTempPoint3D, (Not (iSide = 1)), -SAParamFromFile(2).ActualDaylightFixedSlope)
                                Catch ex As Exception
                                    oDaylightPoint = Nothing
                                End Try

                                If oDaylightPoint IsNot Nothing Then
                                    dHorzArray(UBound(dHorzArray)) = oDaylightPoint.Offset - oOriginPoint.Offset
                                    dVertArray(UBound(dVertArray)) = oDaylightPoint.Elevation - oOriginPoint.Elevation
                                    iStepCounter = iStepCounter - 1
                                Else
                                    Utilities.RecordError(corridorState, Runtime.CorridorError.SurfaceSolveFailure, "", "DaylightWithExternalFile")
                                    Exit Sub
                                End If
                            End If
                            bFlagDaylightHasDitch(iStepCounter) = False
                            bFlagBenchHasBeenCreated(iStepCounter) = False
                            iStepCounter = iStepCounter + 1

                        End If
                        ' The daylight ends the fill walk.
                        Exit Do

                    Else
                        '*---------------------------------------------
                        'if point is above surface, check points and slope lines defining benches
                        '*---------------------------------------------

                        '* Set intersection point
                        dTempPoint3D.Elevation = oPoint.Elevation
                        ' The batter bottom is still above ground: it becomes the next step's
                        ' start and fills the slot added above.
                        dTempPoint3D.Offset = oPoint.Offset

                        '* Add intersection point index to array
                        dHorzArray(UBound(dHorzArray)) = oPoint.Offset - oOriginPoint.Offset
                        dVertArray(UBound(dVertArray)) = oPoint.Elevation - oOriginPoint.Elevation

                        ' Set for each step; a zero width leaves it False.
                        bFlagBenchHasBeenCreated(iStepCounter) = False
                        ' A zero width skips the bench and the walk goes straight on to the next
                        ' step.
                        If Not (FuzzyEqual(SAParamFromFile(2).BenchWidth(jIndex), 0.0)) Then
                            '*---------------------------------------------
                            '*Create bench point
                            '*---------------------------------------------
                            bFlagBenchHasBeenCreated(iStepCounter) = True
                            ' The bench end follows the bench grade: width 3 at -0.02 on the right
                            ' turns (2, -4) into (5, -4.06).
                            oPoint.Elevation = oPoint.Elevation + SAParamFromFile(2).BenchWidth(jIndex) * SAParamFromFile(2).BenchSlope(jIndex)
                            oPoint.Offset = oPoint.Offset + dSide * SAParamFromFile(2).BenchWidth(jIndex)
                            ReDim Preserve dHorzArray(UBound(dHorzArray) + 1)
                            ReDim Preserve dVertArray(UBound(dVertArray) + 1)
                            '*---------------------------------------------
                            '*Create bench point and check above surface or not.
                            '*---------------------------------------------
                            If Not corridorState.IsAboveSurface(targetSurfaceID, alignmentObjectID, oPoint) Then
                                '*---------------------------------------------
                                'bench point is below surface
                                '*---------------------------------------------

                                Try
                                    ' The bench end dropped below ground, so the bench itself
                                    ' reaches daylight, found from the batter bottom along the
                                    ' bench slope.
                                    oDaylightPoint = corridorState.IntersectSurface(targetSurfaceID, alignmentObjectID, dTempPoint3D, (Not (iSide = 1)), SAParamFromFile(2).BenchSlope(jIndex))
                                Catch ex As Exception
                                    oDaylightPoint = Nothing
                                End Try


                                If oDaylightPoint IsNot Nothing Then
                                    dHorzArray(UBound(dHorzArray)) = oDaylightPoint.Offset - oOriginPoint.Offset
                                    dVertArray(UBound(dVertArray)) = oDaylightPoint.Elevation - oOriginPoint.Elevation
                                Else
                                    ' A bench that cannot meet the surface stops the draw with a
                                    ' solve error.
                                    Utilities.RecordError(corridorState, Runtime.CorridorError.SurfaceSolveFailure, "", "DaylightWithExternalFile")
                                    Exit Sub
                                End If
                                bFlagDaylightHasDitch(iStepCounter) = False
                                ' A ditch here lies between the batter bottom, the slot before
                                ' last, and the daylight found on the bench.
                                If SAParamFromFile(2).DitchExistence(jIndex) Then
                                    '-------------------------------------------------
                                    Dim originalDitchIn As New PointInMem()
                                    Dim originalDitchOut As New PointInMem()

                                    originalDitchIn.Offset = dHorzArray((UBound(dHorzArray)) - 1) + oOriginPoint.Offset
                                    originalDitchIn.Elevation = dVertArray((UBound(dVertArray)) - 1) + oOriginPoint.Elevation

                                    originalDitchOut.Offset = dHorzArray(UBound(dHorzArray)) + oOriginPoint.Offset
                                    originalDitchOut.Elevation = dVertArray(UBound(dVertArray)) + oOriginPoint.Elevation


                                    Dim newDitchIn As New PointInMem()
                                    Dim newDitchBottomIn As New PointInMem()
                                    Dim newDitchBottomOut As New PointInMem()

                                    '* Calculate in slope point
                                    newDitchIn.Elevation = originalDitchIn.Elevation - SAParamFromFile(2).DitchInnerHeight(jIndex)
                                    ' In fill the ditch hangs below the batter bottom and runs
                                    ' outward: with the bottom at (10, -6), depth 1 and slope 2,
                                    ' the inner corner is (10.5, -7); 9999 keeps the wall
                                    ' vertical.
                                    If SAParamFromFile(2).DitchInnerSlope(jIndex) = VerticalSlope Then
                                        newDitchIn.Offset = originalDitchIn.Offset
                                    Else
                                        newDitchIn.Offset = originalDitchIn.Offset _
                                                        + dSide * SAParamFromFile(2).DitchInnerHeight(jIndex) / SAParamFromFile(2).DitchInnerSlope(jIndex)
                                    End If

                                    '* Calculate ditch bottom in
                                    newDitchBottomIn.Elevation = newDitchIn.Elevation + SAParamFromFile(2).DitchBottomWidth(jIndex) * SAParamFromFile(2).DitchBottomSlope(jIndex)
                                    ' The bottom continues outward: width 1 at grade 0 gives
                                    ' (11.5, -7).
                                    newDitchBottomIn.Offset = newDitchIn.Offset + dSide * SAParamFromFile(2).DitchBottomWidth(jIndex)
                                    '* Calculate ditch bottom out by line intersection
                                    If LineIntersect(originalDitchIn, originalDitchOut, newDitchBottomIn, (dSide * SAParamFromFile(2).DitchOuterSlope(jIndex)), newDitchBottomOut) Then
                                        '----------------------------------------------------
                                        '* Reasonableness test for ditch
                                        '----------------------------------------------------
                                        If (((FuzzyEqualGreaterThan(newDitchBottomOut.Offset * dSide, originalDitchIn.Offset * dSide)) And _
                                             (FuzzyEqualLessThan(newDitchBottomOut.Offset * dSide, originalDitchOut.Offset * dSide))) And _
                                             ((FuzzyEqualGreaterThan(newDitchBottomOut.Elevation, originalDitchOut.Elevation) And _
                                              FuzzyEqualLessThan(newDitchBottomOut.Elevation, originalDitchIn.Elevation)) Or _
                                             (FuzzyEqualGreaterThan(newDitchBottomOut.Elevation, originalDitchIn.Elevation) And _
                                              FuzzyEqualLessThan(newDitchBottomOut.Elevation, originalDitchOut.Elevation))) _
                                             ) Then
                                            '  OK: bottom of ditch is within X and Y bounds of line segment
                                        Else
                                            ' The outer wall rises outward at dSide times
                                            ' DitchOuterSlope; with slope 1 it meets a bench level
                                            ' at -6 at (12.5, -6), inside a bench from (10, -6) to
                                            ' (13, -6), so the ditch stays. A meeting point
                                            ' outside the bench drops the ditch with a warning
                                            ' carrying the step number.
                                            Utilities.RecordWarning(corridorState, Runtime.CorridorError.NoWarning, String.Format(My.Resources.Resources.FILL_DITCH_WIDTH_WARNING, iStepCounter), "DaylightWithExternalFile")
                                            GoTo NoDitchFill
                                        End If
                                        'If fails Then take off whole ditch.

                                    Else
                                        '* Line intersection returns parameters in parallel. Take off whole
                                        '* Ditch.
                                        Utilities.RecordWarning(corridorState, Runtime.CorridorError.NoWarning, String.Format(My.Resources.Resources.FILL_DITCH_WIDTH_WARNING, iStepCounter), "DaylightWithExternalFile")
                                        ' Parallel lines or a bench with no horizontal extent also
                                        ' drop the ditch.
                                        GoTo NoDitchFill
                                    End If

                                    '* Now add last two points to arrays
                                    '* Add intersection point index to array
                                    ReDim Preserve dHorzArray(UBound(dHorzArray) + 3)
                                    ' Three more slots: in fill the order written is inner corner,
                                    ' bottom corner, outer-wall top, then the outer end, giving
                                    ' batter bottom, (10.5, -7), (11.5, -7), (12.5, -6), (13, -6)
                                    ' for the example.
                                    ReDim Preserve dVertArray(UBound(dVertArray) + 3)
                                    dHorzArray(UBound(dHorzArray) - 3) = newDitchIn.Offset - oOriginPoint.Offset
                                    dVertArray(UBound(dVertArray) - 3) = newDitchIn.Elevation - oOriginPoint.Elevation
                                    dHorzArray(UBound(dHorzArray) - 2) = newDitchBottomIn.Offset - oOriginPoint.Offset
                                    dVertArray(UBound(dVertArray) - 2) = newDitchBottomIn.Elevation - oOriginPoint.Elevation
                                    dHorzArray(UBound(dHorzArray) - 1) = newDitchBottomOut.Offset - oOriginPoint.Offset
                                    dVertArray(UBound(dVertArray) - 1) = newDitchBottomOut.Elevation - oOriginPoint.Elevation
                                    dHorzArray(UBound(dHorzArray)) = originalDitchOut.Offset - oOriginPoint.Offset
                                    dVertArray(UBound(dVertArray)) = originalDitchOut.Elevation - oOriginPoint.Elevation
                                    ' Marks a bench with ditch, so both a merge trim and the point
                                    ' replay expect four points after the batter bottom.
                                    bFlagDaylightHasDitch(iStepCounter) = True
                                End If
' Both the kept and the dropped ditch arrive here.
NoDitchFill:    '* Now, if bench point is below surface or equal to bench slope

                                ' The step with the daylighting bench is counted before the walk
                                ' ends.
                                iStepCounter = iStepCounter + 1
                                Exit Do

                            Else
                                ' The bench end is still above ground: it is stored and the walk
                                ' continues after an optional ditch.
                                dHorzArray(UBound(dHorzArray)) = oPoint.Offset - oOriginPoint.Offset
                                dVertArray(UBound(dVertArray)) = oPoint.Elevation - oOriginPoint.Elevation
                                ' Cleared first so a dropped ditch leaves a plain bench.
                                bFlagDaylightHasDitch(iStepCounter) = False
                                ' Same ditch construction as the daylighting bench, with the
                                ' stored bench end as the outer end.
                                If SAParamFromFile(2).DitchExistence(jIndex) Then
                                    '-------------------------------------------------
                                    Dim originalDitchIn As New PointInMem()
                                    Dim originalDitchOut As New PointInMem()

                                    originalDitchIn.Offset = dHorzArray((UBound(dHorzArray)) - 1) + oOriginPoint.Offset
                                    originalDitchIn.Elevation = dVertArray((UBound(dVertArray)) - 1) + oOriginPoint.Elevation

                                    originalDitchOut.Offset = dHorzArray(UBound(dHorzArray)) + oOriginPoint.Offset
                                    originalDitchOut.Elevation = dVertArray(UBound(dVertArray)) + oOriginPoint.Elevation


                                    Dim newDitchIn As New PointInMem()
                                    Dim newDitchBottomIn As New PointInMem()
                                    Dim newDitchBottomOut As New PointInMem()

                                    '* Calculate in slope point
                                    newDitchIn.Elevation = originalDitchIn.Elevation - SAParamFromFile(2).DitchInnerHeight(jIndex)
                                    If SAParamFromFile(2).DitchInnerSlope(jIndex) = VerticalSlope Then
                                        newDitchIn.Offset = originalDitchIn.Offset

                                    Else
                                        ' The inner wall moves outward by depth over slope.
                                        newDitchIn.Offset = originalDitchIn.Offset _
                                                        + dSide * SAParamFromFile(2).DitchInnerHeight(jIndex) / SAParamFromFile(2).DitchInnerSlope(jIndex)
                                    End If

                                    '* Calculate ditch bottom in
                                    newDitchBottomIn.Elevation = newDitchIn.Elevation + SAParamFromFile(2).DitchBottomWidth(jIndex) * SAParamFromFile(2).DitchBottomSlope(jIndex)
                                    ' The bottom continues outward by its width, changing
                                    ' elevation by width times grade.
                                    newDitchBottomIn.Offset = newDitchIn.Offset + dSide * SAParamFromFile(2).DitchBottomWidth(jIndex)
                                    '* Calculate ditch bottom out by line intersection

                                    If LineIntersect(originalDitchIn, originalDitchOut, newDitchBottomIn, (dSide * SAParamFromFile(2).DitchOuterSlope(jIndex)), newDitchBottomOut) Then
                                        '----------------------------------------------------
                                        '* Reasonableness test for ditch
                                        '----------------------------------------------------
                                        If (((FuzzyEqualGreaterThan(newDitchBottomOut.Offset * dSide, originalDitchIn.Offset * dSide)) And _
                                             (FuzzyEqualLessThan(newDitchBottomOut.Offset * dSide, originalDitchOut.Offset * dSide))) And _
                                             ((FuzzyEqualGreaterThan(newDitchBottomOut.Elevation, originalDitchOut.Elevation)) And _
                                              FuzzyEqualLessThan(newDitchBottomOut.Elevation, originalDitchIn.Elevation) Or _
                                             (FuzzyEqualGreaterThan(newDitchBottomOut.Elevation, originalDitchIn.Elevation) And _
                                              FuzzyEqualLessThan(newDitchBottomOut.Elevation, originalDitchOut.Elevation))) _
                                             ) Then
                                            '  OK: bottom of ditch is within X and Y bounds of line segment
                                        Else

                                            ' A warning with the step number drops the ditch,
                                            ' leaving a plain bench.
                                            Utilities.RecordWarning(corridorState, Runtime.CorridorError.NoWarning, String.Format(My.Resources.Resources.FILL_DITCH_WIDTH_WARNING, iStepCounter), "DaylightWithExternalFile")
                                            GoTo NoDitchFill2

                                        End If
                                        'If fails Then take off whole ditch.

                                    Else
                                        '* Line intersection returns parameters in parallel. Take off whole
                                        '* Ditch.
                                        Utilities.RecordWarning(corridorState, Runtime.CorridorError.NoWarning, String.Format(My.Resources.Resources.FILL_DITCH_WIDTH_WARNING, iStepCounter), "DaylightWithExternalFile")
                                        GoTo NoDitchFill2
                                    End If
                                    '----------------------------------------------------
                                    '* Now add last two points to arrays
                                    '----------------------------------------------------
                                    ReDim Preserve dHorzArray(UBound(dHorzArray) + 3)
                                    ' The five points follow the same outward order as the other
                                    ' fill ditch.
                                    ReDim Preserve dVertArray(UBound(dVertArray) + 3)


                                    dHorzArray(UBound(dHorzArray) - 3) = newDitchIn.Offset - oOriginPoint.Offset
                                    dVertArray(UBound(dVertArray) - 3) = newDitchIn.Elevation - oOriginPoint.Elevation
                                    dHorzArray(UBound(dHorzArray) - 2) = newDitchBottomIn.Offset - oOriginPoint.Offset
                                    dVertArray(UBound(dVertArray) - 2) = newDitchBottomIn.Elevation - oOriginPoint.Elevation

                                    dHorzArray(UBound(dHorzArray) - 1) = newDitchBottomOut.Offset - oOriginPoint.Offset
                                    dVertArray(UBound(dVertArray) - 1) = newDitchBottomOut.Elevation - oOriginPoint.Elevation

                                    ' The last slot keeps the bench end as the ditch's outer end.
                                    dHorzArray(UBound(dHorzArray)) = originalDitchOut.Offset - oOriginPoint.Offset
                                    dVertArray(UBound(dVertArray)) = originalDitchOut.Elevation - oOriginPoint.Elevation


                                    '----------------------------------------------------
                                    bFlagDaylightHasDitch(iStepCounter) = True
                                End If
' Both ditch outcomes continue here to the row and counter updates.
NoDitchFill2:
                            End If


                        End If
                        ' As in cut, isInfinity holds jIndex at StepNum while iStepCounter keeps
                        ' rising.
                        If jIndex = SAParamFromFile(2).StepNum And SAParamFromFile(2).isInfinity = True Then
                            jIndex = jIndex - 1
                        End If
                        jIndex += 1

                        iStepCounter = iStepCounter + 1

                        ' A new False slot is made ready for the next step's flags.
                        ReDim Preserve bFlagDaylightHasDitch(UBound(bFlagDaylightHasDitch) + 1)
                        ReDim Preserve bFlagBenchHasBeenCreated(UBound(bFlagBenchHasBeenCreated) + 1)
                        bFlagDaylightHasDitch(UBound(bFlagDaylightHasDitch)) = False
                        bFlagBenchHasBeenCreated(UBound(bFlagBenchHasBeenCreated)) = False


                    End If
                Loop


            End If
            ' Removes the extra count left by the final step, so the value is the number of steps
            ' drawn; it is 0 when the walk never ran, for example when no intersection existed
            ' from the origin.
            iStepCounter = iStepCounter - 1
            '*Record parameters of ConfigFile into corridorstate.
            iParamsLong.Add("Side", iSide)
            ' The values used are handed back through Add under their input names; FileName keeps
            ' the path that was read.
            iParamsString.Add("FileName", sFilePath)

            iParamsLong.Add("PlaceLinedMaterial", lPlaceLinedMaterial)
            iParamsDouble.Add("MaterialThickness", dMaterialThickness)
            iParamsString.Add("MaterialName", sMaterialName)

            ' bFlagBenchHasBeenCreated is passed as the bench flags and bFlagDaylightHasDitch as
            ' the ditch flags.
            AddCodeForPointAndLink(corridorState, iStepCounter, dHorzArray, dVertArray, bFlagBenchHasBeenCreated, bFlagDaylightHasDitch, eFilOrCut)
        End If
    End Sub

    ''' <summary>
    ''' Turns the walk's arrays into corridor points and links. It reads the arrays in the order
    ''' DrawImplement wrote them, one step at a time: a batter link from the current point to the
    ''' step's end, then, when the step's bench flag is set, the bench and ditch points. The flags
    ''' are indexed by step from 1 to iStepCounter, and the point index must advance exactly as many
    ''' slots as the walk added for each step. Lining shapes are built per link according to
    ''' PlaceLinedMaterial.
    ''' </summary>
    Private Sub AddCodeForPointAndLink(ByVal corridorState As Runtime.CorridorState, _
                                   ByRef iStepCounter As Integer, _
                                   ByRef dHorzArray() As Double, _
                                   ByRef dVertArray() As Double, _
                                   ByRef bDaylightHasBenchArray() As Boolean, _
                                   ByRef bDaylightHasDitchArray() As Boolean, _
                                   ByRef eFilOrCut As Utilities.FillOrCut)


        ' Same table sizes as in DrawImplement; the tables are built afresh here.
        Const lastPointCodeRow As Integer = 11
        Const lastLinkCodeRow As Integer = 8
        Dim sPointCode(lastPointCodeRow, 1) As String
        Dim sLinkCode(lastLinkCodeRow, 1) As String


        '********************
        'Draw
        '********************
        FillCodesFromTable(sPointCode, sLinkCode)

        '* Define variables
        Dim oLinkPointArray(1) As Point
        '* Points, Codes and Links
        Dim oPoints As PointCollection = corridorState.Points
        Dim oLinks As LinkCollection = corridorState.Links
        Dim oShapes As ShapeCollection = corridorState.Shapes

        ' Corners of the current lining shape on the material's far side.
        Dim oPointMaterialLeft As Point
        Dim oPointMaterialRight As Point
        ' Holds the four links of one lining shape; it is refilled for every shape.
        Dim oShapeLinkAry(3) As Link

        ' The link just created; a lining shape uses it as its first side.
        Dim oNewLink As Link
        Dim i As Integer
        '-----
        Dim iPointCounter As Integer = 1 'there is always the origin point.
        ' Row of the per-step custom code arrays; steps beyond StepNum, possible with isInfinity,
        ' use the last row.
        Dim lCodeStep As Long = 1

        ''################################
        '* Get parameters from the command
        '################################

        Dim iParamsLong As Runtime.ParamLongCollection = corridorState.ParamsLong
        Dim iParamsDouble As Runtime.ParamDoubleCollection = corridorState.ParamsDouble
        Dim iParamsString As Runtime.ParamStringCollection = corridorState.ParamsString
        Dim iParamsSurface As Runtime.ParamSurfaceCollection = corridorState.ParamsSurface
        '-----------------------------------------
        '* Get the parameters
        Dim iSide As Long
        Try
            ' Parameters are read again from the collections, with the same fallbacks as in
            ' DrawImplement, rather than passed in.
            iSide = iParamsLong.Value("Side")
        Catch e As Exception
            iSide = SideDefault
        End Try

        Dim dSide As Double = 1.0 'sety default to right.  Must flip this for left.
        If iSide = 1 Then
            dSide = -1.0
        End If

        Dim lPlaceLinedMaterial As Long
        Try
            lPlaceLinedMaterial = iParamsLong.Value("PlaceLinedMaterial")
        Catch e As Exception
            lPlaceLinedMaterial = PlaceLinedMaterialDefault
        End Try
        Dim dMaterialThickness As Double
        Try
            dMaterialThickness = iParamsDouble.Value("MaterialThickness")
        Catch e As Exception
            dMaterialThickness = MaterialThicknessDefault
        End Try
        Dim sMaterialName As String
        Try
            sMaterialName = iParamsString.Value("MaterialName")
        Catch e As Exception
            sMaterialName = MaterialNameDefault
        End Try
        ' Picks the hinge code row for the first point: row 1 (HingeCut and Hinge) for cut, row 4
        ' (HingeFill and Hinge) for fill.
        Dim iarrayindex As Integer
        If eFilOrCut = Utilities.FillOrCut.CutSituation Then
            iarrayindex = 1
        Else
            iarrayindex = 4
        End If
        ' With no steps nothing is added, not even the origin point.
        If iStepCounter >= 1 Then

            ' Slot 1 is the origin at (0, 0) relative, so the first point added is the hinge.
            oLinkPointArray(0) = oPoints.Add(dHorzArray(iPointCounter), dVertArray(iPointCounter), "")
            iPointCounter = iPointCounter + 1
            ' The hinge takes both columns of the chosen row.
            oLinkPointArray(0).Codes.Add(sPointCode(iarrayindex, 0))
            oLinkPointArray(0).Codes.Add(sPointCode(iarrayindex, 1))
            Dim cs As Integer
            Dim CustomCode() As String
            If eFilOrCut = Utilities.FillOrCut.CutSituation Then
                ' The first step's start codes go on the hinge. A value of "A,,B" adds A and B;
                ' the empty middle item is skipped.
                If SAParamFromFile(1).CustomCodePointDaylightStart(1) IsNot Nothing AndAlso SAParamFromFile(1).CustomCodePointDaylightStart(1) <> "" Then
                    CustomCode = SAParamFromFile(1).CustomCodePointDaylightStart(1).Split(",")
                    For cs = 0 To UBound(CustomCode)
                        If CustomCode(cs) IsNot Nothing AndAlso CustomCode(cs) <> "" Then
                            oLinkPointArray(0).Codes.Add(CustomCode(cs))
                        End If
                    Next
                End If
            Else
                ' Fill reads the same start codes from the fill slot.
                If SAParamFromFile(2).CustomCodePointDaylightStart(1) IsNot Nothing AndAlso SAParamFromFile(2).CustomCodePointDaylightStart(1) <> "" Then
                    CustomCode = SAParamFromFile(2).CustomCodePointDaylightStart(1).Split(",")
                    For cs = 0 To UBound(CustomCode)
                        If CustomCode(cs) IsNot Nothing AndAlso CustomCode(cs) <> "" Then
                            oLinkPointArray(0).Codes.Add(CustomCode(cs))
                        End If
                    Next
                End If
            End If

            ' Each pass handles one step and leaves oLinkPointArray(0) at that step's last point,
            ' the start of the next step.
            For i = 1 To iStepCounter

                ' The step's batter end, or its daylight on the last step.
                oLinkPointArray(1) = oPoints.Add(dHorzArray(iPointCounter), dVertArray(iPointCounter), "")
                iPointCounter = iPointCounter + 1

                If eFilOrCut = Utilities.FillOrCut.CutSituation Then
                    ' Only the last step's end point gets the cut daylight codes.
                    If i = iStepCounter Then
                        oLinkPointArray(1).Codes.Add(sPointCode(7, 0))
                        oLinkPointArray(1).Codes.Add(sPointCode(7, 1))
                    End If

                    ReDim CustomCode(0)
                    ' With StepNum 3 and isInfinity, step 5 reads row 3.
                    If i > SAParamFromFile(1).StepNum Then
                        lCodeStep = SAParamFromFile(1).StepNum
                    Else
                        lCodeStep = i
                    End If
                    ' Only a non-empty entry is split; Nothing or an empty string adds no codes.
                    If SAParamFromFile(1).CustomCodePointDaylightEnd(lCodeStep) IsNot Nothing AndAlso SAParamFromFile(1).CustomCodePointDaylightEnd(lCodeStep) <> "" Then
                        CustomCode = SAParamFromFile(1).CustomCodePointDaylightEnd(lCodeStep).Split(",")
                        For cs = 0 To UBound(CustomCode)
                            If CustomCode(cs) IsNot Nothing AndAlso CustomCode(cs) <> "" Then
                                oLinkPointArray(1).Codes.Add(CustomCode(cs))
                            End If
                        Next
                    End If
                Else
                    ' On the last step fill end points get Daylight and DaylightFill.
                    If i = iStepCounter Then
                        oLinkPointArray(1).Codes.Add(sPointCode(8, 0))
                        oLinkPointArray(1).Codes.Add(sPointCode(8, 1))
                    End If

                    ReDim CustomCode(0)
                    If i > SAParamFromFile(2).StepNum Then
                        lCodeStep = SAParamFromFile(2).StepNum
                    Else
                        lCodeStep = i
                    End If
                    If SAParamFromFile(2).CustomCodePointDaylightEnd(lCodeStep) IsNot Nothing AndAlso SAParamFromFile(2).CustomCodePointDaylightEnd(lCodeStep) <> "" Then
                        CustomCode = SAParamFromFile(2).CustomCodePointDaylightEnd(lCodeStep).Split(",")
                        For cs = 0 To UBound(CustomCode)
                            If CustomCode(cs) IsNot Nothing AndAlso CustomCode(cs) <> "" Then
                                oLinkPointArray(1).Codes.Add(CustomCode(cs))
                            End If
                        Next
                    End If
                End If
                ' Every batter link gets Daylight, Top and Datum; the last one also gets
                ' DaylightCut or DaylightFill.
                oNewLink = oLinks.Add(oLinkPointArray, "")
                oNewLink.Codes.Add(sLinkCode(2, 0))
                oNewLink.Codes.Add(sLinkCode(1, 0))
                oNewLink.Codes.Add(sLinkCode(5, 0))
                If i = iStepCounter Then
                    If eFilOrCut = Utilities.FillOrCut.CutSituation Then
                        oNewLink.Codes.Add(sLinkCode(2, 1))
                    Else
                        oNewLink.Codes.Add(sLinkCode(3, 1))
                    End If

                End If
                ReDim CustomCode(0)
                If eFilOrCut = Utilities.FillOrCut.CutSituation Then
                    If i > SAParamFromFile(1).StepNum Then
                        lCodeStep = SAParamFromFile(1).StepNum
                    Else
                        lCodeStep = i
                    End If
                    ' Custom link codes follow the standard ones.
                    If SAParamFromFile(1).CustomCodeLinkDaylight(lCodeStep) IsNot Nothing AndAlso SAParamFromFile(1).CustomCodeLinkDaylight(lCodeStep) <> "" Then
                        CustomCode = SAParamFromFile(1).CustomCodeLinkDaylight(lCodeStep).Split(",")
                        For cs = 0 To UBound(CustomCode)
                            If CustomCode(cs) IsNot Nothing AndAlso CustomCode(cs) <> "" Then
                                oNewLink.Codes.Add(CustomCode(cs))
                            End If
                        Next
                    End If
                Else
                    If i > SAParamFromFile(2).StepNum Then
                        lCodeStep = SAParamFromFile(2).StepNum
                    Else
                        lCodeStep = i
                    End If
                    If SAParamFromFile(2).CustomCodeLinkDaylight(lCodeStep) IsNot Nothing AndAlso SAParamFromFile(2).CustomCodeLinkDaylight(lCodeStep) <> "" Then
                        CustomCode = SAParamFromFile(2).CustomCodeLinkDaylight(lCodeStep).Split(",")
                        For cs = 0 To UBound(CustomCode)
                            If CustomCode(cs) IsNot Nothing AndAlso CustomCode(cs) <> "" Then
                                oNewLink.Codes.Add(CustomCode(cs))
                            End If
                        Next
                    End If
                End If


                '=================
                'Material link or shape creation.
                'Offset should be double here.
                If (lPlaceLinedMaterial = PlacedMaterialType.AllLinks Or lPlaceLinedMaterial = PlacedMaterialType.DaylightLinks) Then
                    ' Batter links are lined for AllLinks or DaylightLinks.
                    Dim xOffset As Double = 0.0
                    Dim yOffset As Double = 0.0

                    ' Offsets come back as magnitudes; the signs below put the lining on the lower
                    ' side of the link. A cut link from (0, 0) to (3, 6) with thickness 0.15 gives
                    ' x = 0.134 and y = 0.067, so on the right side the corners are (0.134,
                    ' -0.067) and (3.134, 5.933).
                    CalcMaterialXYOffset(oLinkPointArray, dMaterialThickness, xOffset, yOffset)
                    If eFilOrCut = Utilities.FillOrCut.CutSituation Then
                        oPointMaterialLeft = oPoints.Add(oLinkPointArray(0).Offset + dSide * xOffset, oLinkPointArray(0).Elevation - yOffset)
                        oPointMaterialRight = oPoints.Add(oLinkPointArray(1).Offset + dSide * xOffset, oLinkPointArray(1).Elevation - yOffset)
                    Else
                        ' Fill batters fall outward, so their lining shifts back toward the road
                        ' and down.
                        oPointMaterialLeft = oPoints.Add(oLinkPointArray(0).Offset - dSide * xOffset, oLinkPointArray(0).Elevation - yOffset)
                        oPointMaterialRight = oPoints.Add(oLinkPointArray(1).Offset - dSide * xOffset, oLinkPointArray(1).Elevation - yOffset)
                    End If


                    ' The shape is closed by four links: the batter link, its end down to the far
                    ' right corner, across the far side, and back up to the link's start.
                    oShapeLinkAry(0) = oNewLink
                    oLinkPointArray(0) = oNewLink.Points(1)

                    oLinkPointArray(1) = oPointMaterialRight
                    oShapeLinkAry(1) = oLinks.Add(oLinkPointArray)

                    oLinkPointArray(0) = oPointMaterialRight
                    oLinkPointArray(1) = oPointMaterialLeft
                    ' The far side is the only added link coded Datum.
                    oShapeLinkAry(2) = oLinks.Add(oLinkPointArray, sLinkCode(5, 0))

                    oLinkPointArray(0) = oPointMaterialLeft
                    oLinkPointArray(1) = oNewLink.Points(0)
                    oShapeLinkAry(3) = oLinks.Add(oLinkPointArray)

                    ' One shape per lined link, named from MaterialName.
                    oShapes.Add(oShapeLinkAry, sMaterialName)
                    ' The buffer is put back to the batter link's own end points, so the walk
                    ' continues from its end.
                    oLinkPointArray(0) = oNewLink.Points(0)
                    oLinkPointArray(1) = oNewLink.Points(1)

                End If



                ' The next link starts where the batter ended.
                oLinkPointArray(0) = oLinkPointArray(1)

                ' Bench flags are indexed by step, matching how DrawImplement set them.
                If bDaylightHasBenchArray(i) Then

                    ' Cut and fill store bench and ditch points in different orders, so each has
                    ' its own branch.
                    If eFilOrCut = Utilities.FillOrCut.CutSituation Then
                        ' In cut the batter top starts the bench.
                        oLinkPointArray(1).Codes.Add(sPointCode(2, 0))

                        ' The next slot is the bench end or, with a ditch, the outer-wall top,
                        ' which lies on the bench line.
                        oLinkPointArray(1) = oPoints.Add(dHorzArray(iPointCounter), dVertArray(iPointCounter), "")
                        iPointCounter = iPointCounter + 1
                        oLinkPointArray(1).Codes.Add(sPointCode(3, 0))

                        ' The bench link carries Bench, Top and Datum plus any custom bench codes.
                        oNewLink = oLinks.Add(oLinkPointArray, "")
                        oNewLink.Codes.Add(sLinkCode(7, 0))
                        oNewLink.Codes.Add(sLinkCode(1, 0))
                        oNewLink.Codes.Add(sLinkCode(5, 0))
                        ReDim CustomCode(0)

                        If i > SAParamFromFile(1).StepNum Then
                            lCodeStep = SAParamFromFile(1).StepNum
                        Else
                            lCodeStep = i
                        End If
                        If SAParamFromFile(1).CustomCodeLinkBench(lCodeStep) IsNot Nothing AndAlso SAParamFromFile(1).CustomCodeLinkBench(lCodeStep) <> "" Then
                            CustomCode = SAParamFromFile(1).CustomCodeLinkBench(lCodeStep).Split(",")
                            For cs = 0 To UBound(CustomCode)
                                If CustomCode(cs) IsNot Nothing AndAlso CustomCode(cs) <> "" Then
                                    oNewLink.Codes.Add(CustomCode(cs))
                                End If
                            Next
                        End If

                        'Offset should be double here.
                        If (lPlaceLinedMaterial = PlacedMaterialType.AllLinks Or lPlaceLinedMaterial = PlacedMaterialType.BenchLinks) Then
                            ' Bench links are lined for AllLinks or BenchLinks.
                            Dim xOffset As Double = 0.0
                            Dim yOffset As Double = 0.0
                            CalcMaterialXYOffset(oLinkPointArray, dMaterialThickness, xOffset, yOffset)
                            Dim BenchSlope As Double = 0.0
                            ' The sign of offset difference times elevation difference picks the
                            ' lower side whatever dSide is. A right-side bench from (3, 6) to (5,
                            ' 6.04) gives (-2)(-0.04) = 0.08, so the shift is +x; the mirrored
                            ' left bench gives -0.08 and -x.
                            BenchSlope = (oLinkPointArray(0).Offset - oLinkPointArray(1).Offset) * (oLinkPointArray(0).Elevation - oLinkPointArray(1).Elevation)

                            ' A level bench, or one with no horizontal extent, gives a product
                            ' near zero; its lining then hangs straight down by the full
                            ' thickness.
                            If FuzzyEqual(BenchSlope, 0.0) Then
                                oPointMaterialLeft = oPoints.Add((oLinkPointArray(0).Offset), (oLinkPointArray(0).Elevation - dMaterialThickness))
                                oPointMaterialRight = oPoints.Add((oLinkPointArray(1).Offset), (oLinkPointArray(1).Elevation - dMaterialThickness))
                            Else
                                If BenchSlope > 0 Then
                                    'Fill situation
                                    oPointMaterialLeft = oPoints.Add(oLinkPointArray(0).Offset + xOffset, oLinkPointArray(0).Elevation - yOffset)
                                    oPointMaterialRight = oPoints.Add(oLinkPointArray(1).Offset + xOffset, oLinkPointArray(1).Elevation - yOffset)
                                Else
                                    'Cut situation
                                    oPointMaterialLeft = oPoints.Add(oLinkPointArray(0).Offset - xOffset, oLinkPointArray(0).Elevation - yOffset)
                                    oPointMaterialRight = oPoints.Add(oLinkPointArray(1).Offset - xOffset, oLinkPointArray(1).Elevation - yOffset)
                                End If
                            End If

                            ' The bench shape is closed the same way as the batter shape.
                            oShapeLinkAry(0) = oNewLink
                            oLinkPointArray(0) = oNewLink.Points(1)

                            oLinkPointArray(1) = oPointMaterialRight
                            oShapeLinkAry(1) = oLinks.Add(oLinkPointArray)

                            oLinkPointArray(0) = oPointMaterialRight
                            oLinkPointArray(1) = oPointMaterialLeft
                            oShapeLinkAry(2) = oLinks.Add(oLinkPointArray, sLinkCode(5, 0))

                            oLinkPointArray(0) = oPointMaterialLeft
                            oLinkPointArray(1) = oNewLink.Points(0)
                            oShapeLinkAry(3) = oLinks.Add(oLinkPointArray)

                            oShapes.Add(oShapeLinkAry, sMaterialName)

                            oLinkPointArray(0) = oNewLink.Points(0)
                            oLinkPointArray(1) = oNewLink.Points(1)
                        End If

                        '* Set first point of next link to second point of last link
                        oLinkPointArray(0) = oLinkPointArray(1)

                        ' With a ditch, the point just reached is the ditch's road-side top, and
                        ' the next three slots are the two bottom corners and the bench end.
                        If bDaylightHasDitchArray(i) Then
                            oLinkPointArray(1).Codes.Add("Ditchtop_In_Cut")
                            oLinkPointArray(1) = oPoints.Add(dHorzArray(iPointCounter), dVertArray(iPointCounter), "")
                            iPointCounter = iPointCounter + 1
                            oLinkPointArray(1).Codes.Add("Ditch_In_Cut")

                            'New codes for the ditch.
                            oNewLink = oLinks.Add(oLinkPointArray, "")
                            ' Ditch wall links carry Top and Datum only.
                            oNewLink.Codes.Add(sLinkCode(1, 0))
                            oNewLink.Codes.Add(sLinkCode(5, 0))

                            'Offset should be double here.
                            If (lPlaceLinedMaterial = PlacedMaterialType.AllLinks Or lPlaceLinedMaterial = PlacedMaterialType.DitchLinks) Then
                                ' Ditch links are lined for AllLinks or DitchLinks.
                                Dim xOffset As Double = 0.0
                                Dim yOffset As Double = 0.0


                                CalcMaterialXYOffset(oLinkPointArray, dMaterialThickness, xOffset, yOffset)


                                ' The inner wall descends outward, so its lining moves back toward
                                ' the road and down.
                                oPointMaterialLeft = oPoints.Add(oLinkPointArray(0).Offset - dSide * xOffset, oLinkPointArray(0).Elevation - yOffset)
                                oPointMaterialRight = oPoints.Add(oLinkPointArray(1).Offset - dSide * xOffset, oLinkPointArray(1).Elevation - yOffset)


                                oShapeLinkAry(0) = oNewLink
                                oLinkPointArray(0) = oNewLink.Points(1)

                                oLinkPointArray(1) = oPointMaterialRight
                                oShapeLinkAry(1) = oLinks.Add(oLinkPointArray)

                                oLinkPointArray(0) = oPointMaterialRight
                                oLinkPointArray(1) = oPointMaterialLeft
                                oShapeLinkAry(2) = oLinks.Add(oLinkPointArray, sLinkCode(5, 0))

                                oLinkPointArray(0) = oPointMaterialLeft
                                oLinkPointArray(1) = oNewLink.Points(0)
                                oShapeLinkAry(3) = oLinks.Add(oLinkPointArray)

                                oShapes.Add(oShapeLinkAry, sMaterialName)

                                oLinkPointArray(0) = oNewLink.Points(0)
                                oLinkPointArray(1) = oNewLink.Points(1)
                            End If

                            oLinkPointArray(0) = oLinkPointArray(1)

                            ' The next slot is the other bottom corner, so this link is the ditch
                            ' bottom.
                            oLinkPointArray(1) = oPoints.Add(dHorzArray(iPointCounter), dVertArray(iPointCounter), "")
                            iPointCounter = iPointCounter + 1
                            oLinkPointArray(1).Codes.Add("Ditch_Out_Cut")

                            'New codes for the ditch.
                            oNewLink = oLinks.Add(oLinkPointArray, "")
                            ' The bottom link carries the Ditch code ahead of Top and Datum.
                            oNewLink.Codes.Add(sLinkCode(8, 0))
                            oNewLink.Codes.Add(sLinkCode(1, 0))
                            oNewLink.Codes.Add(sLinkCode(5, 0))

                            'Offset should be double here.
                            If (lPlaceLinedMaterial = PlacedMaterialType.AllLinks Or lPlaceLinedMaterial = PlacedMaterialType.DitchLinks) Then
                                Dim xOffset As Double = 0.0
                                Dim yOffset As Double = 0.0


                                CalcMaterialXYOffset(oLinkPointArray, dMaterialThickness, xOffset, yOffset)

                                Dim DitchOutSlope As Double = 0.0
                                DitchOutSlope = (oLinkPointArray(0).Offset - oLinkPointArray(1).Offset) * (oLinkPointArray(0).Elevation - oLinkPointArray(1).Elevation)

                                ' Same lower-side rule as the bench; a level bottom gets a lining
                                ' straight below.
                                If FuzzyEqual(DitchOutSlope, 0.0) Then
                                    oPointMaterialLeft = oPoints.Add((oLinkPointArray(0).Offset), (oLinkPointArray(0).Elevation - dMaterialThickness))
                                    oPointMaterialRight = oPoints.Add((oLinkPointArray(1).Offset), (oLinkPointArray(1).Elevation - dMaterialThickness))
                                Else
                                    If DitchOutSlope > 0 Then
                                        'Fill situation
                                        oPointMaterialLeft = oPoints.Add(oLinkPointArray(0).Offset + xOffset, oLinkPointArray(0).Elevation - yOffset)
                                        oPointMaterialRight = oPoints.Add(oLinkPointArray(1).Offset + xOffset, oLinkPointArray(1).Elevation - yOffset)
                                    Else
                                        'Cut situation
                                        oPointMaterialLeft = oPoints.Add(oLinkPointArray(0).Offset - xOffset, oLinkPointArray(0).Elevation - yOffset)
                                        oPointMaterialRight = oPoints.Add(oLinkPointArray(1).Offset - xOffset, oLinkPointArray(1).Elevation - yOffset)
                                    End If

                                End If

                                oShapeLinkAry(0) = oNewLink
                                oLinkPointArray(0) = oNewLink.Points(1)

                                oLinkPointArray(1) = oPointMaterialRight
                                oShapeLinkAry(1) = oLinks.Add(oLinkPointArray)

                                oLinkPointArray(0) = oPointMaterialRight
                                oLinkPointArray(1) = oPointMaterialLeft
                                oShapeLinkAry(2) = oLinks.Add(oLinkPointArray, sLinkCode(5, 0))

                                oLinkPointArray(0) = oPointMaterialLeft
                                oLinkPointArray(1) = oNewLink.Points(0)
                                oShapeLinkAry(3) = oLinks.Add(oLinkPointArray)

                                oShapes.Add(oShapeLinkAry, sMaterialName)

                                oLinkPointArray(0) = oNewLink.Points(0)
                                oLinkPointArray(1) = oNewLink.Points(1)
                            End If

                            oLinkPointArray(0) = oLinkPointArray(1)

                            '--
                            oLinkPointArray(1) = oPoints.Add(dHorzArray(iPointCounter), dVertArray(iPointCounter), "")
                            iPointCounter = iPointCounter + 1
                            ' The bench end closes the ditch and takes the bench-end custom codes.
                            oLinkPointArray(1).Codes.Add("Ditchtop_Out_Cut")
                            ReDim CustomCode(0)

                            ' Bench-end codes come from the step's row, capped at StepNum.
                            If i > SAParamFromFile(1).StepNum Then
                                lCodeStep = SAParamFromFile(1).StepNum
                            Else
                                lCodeStep = i
                            End If
                            If SAParamFromFile(1).CustomCodePointBenchEnd(lCodeStep) IsNot Nothing AndAlso SAParamFromFile(1).CustomCodePointBenchEnd(lCodeStep) <> "" Then
                                CustomCode = SAParamFromFile(1).CustomCodePointBenchEnd(lCodeStep).Split(",")
                                For cs = 0 To UBound(CustomCode)
                                    If CustomCode(cs) IsNot Nothing AndAlso CustomCode(cs) <> "" Then
                                        oLinkPointArray(1).Codes.Add(CustomCode(cs))
                                    End If
                                Next
                            End If


                            ' If another step follows, the bench end also begins that step and
                            ' takes its start codes.
                            If i < iStepCounter Then
                                ReDim CustomCode(0)

                                ' The next step's row is i + 1, also capped at StepNum.
                                If i + 1 > SAParamFromFile(1).StepNum Then
                                    lCodeStep = SAParamFromFile(1).StepNum
                                Else
                                    lCodeStep = i + 1
                                End If
                                If SAParamFromFile(1).CustomCodePointDaylightStart(lCodeStep) IsNot Nothing AndAlso SAParamFromFile(1).CustomCodePointDaylightStart(lCodeStep) <> "" Then
                                    CustomCode = SAParamFromFile(1).CustomCodePointDaylightStart(lCodeStep).Split(",")
                                    For cs = 0 To UBound(CustomCode)
                                        If CustomCode(cs) IsNot Nothing AndAlso CustomCode(cs) <> "" Then
                                            oLinkPointArray(1).Codes.Add(CustomCode(cs))
                                        End If
                                    Next

                                End If
                            End If

                            'New codes for the ditch.
                            oNewLink = oLinks.Add(oLinkPointArray, "")
                            ' The wall rising to the bench end gets its lining shifted outward and
                            ' down.
                            oNewLink.Codes.Add(sLinkCode(1, 0))
                            oNewLink.Codes.Add(sLinkCode(5, 0))
                            '--

                            'Offset should be double here.
                            If (lPlaceLinedMaterial = PlacedMaterialType.AllLinks Or lPlaceLinedMaterial = PlacedMaterialType.DitchLinks) Then
                                Dim xOffset As Double = 0.0
                                Dim yOffset As Double = 0.0


                                CalcMaterialXYOffset(oLinkPointArray, dMaterialThickness, xOffset, yOffset)


                                oPointMaterialLeft = oPoints.Add(oLinkPointArray(0).Offset + dSide * xOffset, oLinkPointArray(0).Elevation - yOffset)
                                oPointMaterialRight = oPoints.Add(oLinkPointArray(1).Offset + dSide * xOffset, oLinkPointArray(1).Elevation - yOffset)


                                oShapeLinkAry(0) = oNewLink
                                oLinkPointArray(0) = oNewLink.Points(1)

                                oLinkPointArray(1) = oPointMaterialRight
                                oShapeLinkAry(1) = oLinks.Add(oLinkPointArray)

                                oLinkPointArray(0) = oPointMaterialRight
                                oLinkPointArray(1) = oPointMaterialLeft
                                oShapeLinkAry(2) = oLinks.Add(oLinkPointArray, sLinkCode(5, 0))

                                oLinkPointArray(0) = oPointMaterialLeft
                                oLinkPointArray(1) = oNewLink.Points(0)
                                oShapeLinkAry(3) = oLinks.Add(oLinkPointArray)

                                oShapes.Add(oShapeLinkAry, sMaterialName)

                                oLinkPointArray(0) = oNewLink.Points(0)
                                oLinkPointArray(1) = oNewLink.Points(1)
                            End If

                            ' The bench end becomes the start of the next step.
                            oLinkPointArray(0) = oLinkPointArray(1)
                        Else
                            ' Without a ditch the bench end itself takes the bench-end and
                            ' next-step codes.
                            ReDim CustomCode(0)

                            If i > SAParamFromFile(1).StepNum Then
                                lCodeStep = SAParamFromFile(1).StepNum
                            Else
                                lCodeStep = i
                            End If
                            If SAParamFromFile(1).CustomCodePointBenchEnd(lCodeStep) IsNot Nothing AndAlso SAParamFromFile(1).CustomCodePointBenchEnd(lCodeStep) <> "" Then
                                CustomCode = SAParamFromFile(1).CustomCodePointBenchEnd(lCodeStep).Split(",")
                                For cs = 0 To UBound(CustomCode)
                                    If CustomCode(cs) IsNot Nothing AndAlso CustomCode(cs) <> "" Then
                                        oLinkPointArray(1).Codes.Add(CustomCode(cs))
                                    End If
                                Next
                            End If

                            If i < iStepCounter Then
                                ReDim CustomCode(0)

                                If i + 1 > SAParamFromFile(1).StepNum Then
                                    lCodeStep = SAParamFromFile(1).StepNum
                                Else
                                    lCodeStep = i + 1
                                End If
                                If SAParamFromFile(1).CustomCodePointDaylightStart(lCodeStep) IsNot Nothing AndAlso SAParamFromFile(1).CustomCodePointDaylightStart(lCodeStep) <> "" Then
                                    CustomCode = SAParamFromFile(1).CustomCodePointDaylightStart(lCodeStep).Split(",")
                                    For cs = 0 To UBound(CustomCode)
                                        If CustomCode(cs) IsNot Nothing AndAlso CustomCode(cs) <> "" Then
                                            oLinkPointArray(1).Codes.Add(CustomCode(cs))
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Else
                        ' In fill the ditch sits at the start of the bench: the batter bottom is
                        ' its road-side top, followed by the two bottom corners, the outer-wall
                        ' top on the bench line, and finally the bench end.
                        If bDaylightHasDitchArray(i) Then
                            oLinkPointArray(1).Codes.Add("Ditchtop_In_Fill")

                            oLinkPointArray(1) = oPoints.Add(dHorzArray(iPointCounter), dVertArray(iPointCounter), "")
                            iPointCounter = iPointCounter + 1
                            oLinkPointArray(1).Codes.Add("Ditch_In_Fill")

                            ' Ditch wall link with Top and Datum only.
                            oNewLink = oLinks.Add(oLinkPointArray, "")
                            oNewLink.Codes.Add(sLinkCode(1, 0))
                            oNewLink.Codes.Add(sLinkCode(5, 0))

                            If (lPlaceLinedMaterial = PlacedMaterialType.AllLinks Or lPlaceLinedMaterial = PlacedMaterialType.DitchLinks) Then
                                Dim xOffset As Double = 0.0
                                Dim yOffset As Double = 0.0


                                CalcMaterialXYOffset(oLinkPointArray, dMaterialThickness, xOffset, yOffset)


                                ' The inner wall falls outward, so its lining moves back toward
                                ' the road and down.
                                oPointMaterialLeft = oPoints.Add(oLinkPointArray(0).Offset - dSide * xOffset, oLinkPointArray(0).Elevation - yOffset)
                                oPointMaterialRight = oPoints.Add(oLinkPointArray(1).Offset - dSide * xOffset, oLinkPointArray(1).Elevation - yOffset)


                                oShapeLinkAry(0) = oNewLink
                                oLinkPointArray(0) = oNewLink.Points(1)

                                oLinkPointArray(1) = oPointMaterialRight
                                oShapeLinkAry(1) = oLinks.Add(oLinkPointArray)

                                oLinkPointArray(0) = oPointMaterialRight
                                oLinkPointArray(1) = oPointMaterialLeft
                                oShapeLinkAry(2) = oLinks.Add(oLinkPointArray, sLinkCode(5, 0))

                                oLinkPointArray(0) = oPointMaterialLeft
                                oLinkPointArray(1) = oNewLink.Points(0)
                                oShapeLinkAry(3) = oLinks.Add(oLinkPointArray)

                                oShapes.Add(oShapeLinkAry, sMaterialName)

                                oLinkPointArray(0) = oNewLink.Points(0)
                                oLinkPointArray(1) = oNewLink.Points(1)
                            End If

                            oLinkPointArray(0) = oLinkPointArray(1)

                            ' The next slot is the bottom's far corner; this link is the ditch
                            ' bottom.
                            oLinkPointArray(1) = oPoints.Add(dHorzArray(iPointCounter), dVertArray(iPointCounter), "")
                            iPointCounter = iPointCounter + 1
                            oLinkPointArray(1).Codes.Add("Ditch_Out_Fill")

                            oNewLink = oLinks.Add(oLinkPointArray, "")
                            ' The ditch bottom link carries the Ditch code.
                            oNewLink.Codes.Add(sLinkCode(8, 0))
                            oNewLink.Codes.Add(sLinkCode(1, 0))
                            oNewLink.Codes.Add(sLinkCode(5, 0))
                            If (lPlaceLinedMaterial = PlacedMaterialType.AllLinks Or lPlaceLinedMaterial = PlacedMaterialType.DitchLinks) Then
                                Dim xOffset As Double = 0.0
                                Dim yOffset As Double = 0.0


                                CalcMaterialXYOffset(oLinkPointArray, dMaterialThickness, xOffset, yOffset)
                                Dim DitchOutSlope As Double = 0.0
                                ' The sign test picks the lower side of the bottom, as for
                                ' benches.
                                DitchOutSlope = (oLinkPointArray(0).Offset - oLinkPointArray(1).Offset) * (oLinkPointArray(0).Elevation - oLinkPointArray(1).Elevation)

                                If FuzzyEqual(DitchOutSlope, 0.0) Then
                                    oPointMaterialLeft = oPoints.Add((oLinkPointArray(0).Offset), (oLinkPointArray(0).Elevation - dMaterialThickness))
                                    oPointMaterialRight = oPoints.Add((oLinkPointArray(1).Offset), (oLinkPointArray(1).Elevation - dMaterialThickness))
                                Else
                                    If DitchOutSlope > 0 Then
                                        'Fill situation
                                        oPointMaterialLeft = oPoints.Add(oLinkPointArray(0).Offset + xOffset, oLinkPointArray(0).Elevation - yOffset)
                                        oPointMaterialRight = oPoints.Add(oLinkPointArray(1).Offset + xOffset, oLinkPointArray(1).Elevation - yOffset)
                                    Else
                                        'Cut situation
                                        oPointMaterialLeft = oPoints.Add(oLinkPointArray(0).Offset - xOffset, oLinkPointArray(0).Elevation - yOffset)
                                        oPointMaterialRight = oPoints.Add(oLinkPointArray(1).Offset - xOffset, oLinkPointArray(1).Elevation - yOffset)
                                    End If

                                End If

                                oShapeLinkAry(0) = oNewLink
                                oLinkPointArray(0) = oNewLink.Points(1)

                                oLinkPointArray(1) = oPointMaterialRight
                                oShapeLinkAry(1) = oLinks.Add(oLinkPointArray)

                                oLinkPointArray(0) = oPointMaterialRight
                                oLinkPointArray(1) = oPointMaterialLeft
                                oShapeLinkAry(2) = oLinks.Add(oLinkPointArray, sLinkCode(5, 0))

                                oLinkPointArray(0) = oPointMaterialLeft
                                oLinkPointArray(1) = oNewLink.Points(0)
                                oShapeLinkAry(3) = oLinks.Add(oLinkPointArray)

                                oShapes.Add(oShapeLinkAry, sMaterialName)

                                oLinkPointArray(0) = oNewLink.Points(0)
                                oLinkPointArray(1) = oNewLink.Points(1)
                            End If

                            oLinkPointArray(0) = oLinkPointArray(1)
                            ' The outer-wall top, which lies on the bench line; it gets no code of
                            ' its own here.
                            oLinkPointArray(1) = oPoints.Add(dHorzArray(iPointCounter), dVertArray(iPointCounter), "")
                            iPointCounter = iPointCounter + 1

                            oNewLink = oLinks.Add(oLinkPointArray, "")
                            oNewLink.Codes.Add(sLinkCode(1, 0))
                            oNewLink.Codes.Add(sLinkCode(5, 0))


                            If (lPlaceLinedMaterial = PlacedMaterialType.AllLinks Or lPlaceLinedMaterial = PlacedMaterialType.DitchLinks) Then
                                Dim xOffset As Double = 0.0
                                Dim yOffset As Double = 0.0


                                CalcMaterialXYOffset(oLinkPointArray, dMaterialThickness, xOffset, yOffset)


                                ' The outer wall rises outward, so its lining moves outward and
                                ' down.
                                oPointMaterialLeft = oPoints.Add(oLinkPointArray(0).Offset + dSide * xOffset, oLinkPointArray(0).Elevation - yOffset)
                                oPointMaterialRight = oPoints.Add(oLinkPointArray(1).Offset + dSide * xOffset, oLinkPointArray(1).Elevation - yOffset)


                                oShapeLinkAry(0) = oNewLink
                                oLinkPointArray(0) = oNewLink.Points(1)

                                oLinkPointArray(1) = oPointMaterialRight
                                oShapeLinkAry(1) = oLinks.Add(oLinkPointArray)

                                oLinkPointArray(0) = oPointMaterialRight
                                oLinkPointArray(1) = oPointMaterialLeft
                                oShapeLinkAry(2) = oLinks.Add(oLinkPointArray, sLinkCode(5, 0))

                                oLinkPointArray(0) = oPointMaterialLeft
                                oLinkPointArray(1) = oNewLink.Points(0)
                                oShapeLinkAry(3) = oLinks.Add(oLinkPointArray)

                                oShapes.Add(oShapeLinkAry, sMaterialName)

                                oLinkPointArray(0) = oNewLink.Points(0)
                                oLinkPointArray(1) = oNewLink.Points(1)
                            End If

                            oLinkPointArray(0) = oLinkPointArray(1)

                        End If

                        ' The bench start gets BenchIn and Ditchtop_Out_Fill on both paths: it is
                        ' the batter bottom without a ditch and the outer-wall top with one.
                        oLinkPointArray(1).Codes.Add(sPointCode(5, 0))
                        oLinkPointArray(1).Codes.Add("Ditchtop_Out_Fill")

                        ' The bench end, coded BenchOut, which is also the daylight when the bench
                        ' met the surface.
                        oLinkPointArray(1) = oPoints.Add(dHorzArray(iPointCounter), dVertArray(iPointCounter), "")
                        iPointCounter = iPointCounter + 1
                        oLinkPointArray(1).Codes.Add(sPointCode(6, 0))

                        ReDim CustomCode(0)

                        If i > SAParamFromFile(2).StepNum Then
                            lCodeStep = SAParamFromFile(2).StepNum
                        Else
                            lCodeStep = i
                        End If
                        ' Bench-end codes come from the step's row, capped at StepNum.
                        If SAParamFromFile(2).CustomCodePointBenchEnd(lCodeStep) IsNot Nothing AndAlso SAParamFromFile(2).CustomCodePointBenchEnd(lCodeStep) <> "" Then
                            CustomCode = SAParamFromFile(2).CustomCodePointBenchEnd(lCodeStep).Split(",")
                            For cs = 0 To UBound(CustomCode)
                                If CustomCode(cs) IsNot Nothing AndAlso CustomCode(cs) <> "" Then
                                    oLinkPointArray(1).Codes.Add(CustomCode(cs))
                                End If
                            Next
                        End If
                        ' When a later step exists, the bench end begins it and takes its start
                        ' codes.
                        If i < iStepCounter Then
                            ReDim CustomCode(0)

                            If i + 1 > SAParamFromFile(2).StepNum Then
                                lCodeStep = SAParamFromFile(2).StepNum
                            Else
                                lCodeStep = i + 1
                            End If
                            If SAParamFromFile(2).CustomCodePointDaylightStart(lCodeStep) IsNot Nothing AndAlso SAParamFromFile(2).CustomCodePointDaylightStart(lCodeStep) <> "" Then
                                CustomCode = SAParamFromFile(2).CustomCodePointDaylightStart(lCodeStep).Split(",")
                                For cs = 0 To UBound(CustomCode)
                                    If CustomCode(cs) IsNot Nothing AndAlso CustomCode(cs) <> "" Then
                                        oLinkPointArray(1).Codes.Add(CustomCode(cs))
                                    End If
                                Next
                            End If
                        End If

                        ' The bench link runs from the bench start to the bench end.
                        oNewLink = oLinks.Add(oLinkPointArray, "")
                        oNewLink.Codes.Add(sLinkCode(7, 0))
                        oNewLink.Codes.Add(sLinkCode(1, 0))
                        oNewLink.Codes.Add(sLinkCode(5, 0))
                        ReDim CustomCode(0)

                        If i > SAParamFromFile(2).StepNum Then
                            lCodeStep = SAParamFromFile(2).StepNum
                        Else
                            lCodeStep = i
                        End If
                        ' Custom bench link codes follow the standard ones.
                        If SAParamFromFile(2).CustomCodeLinkBench(lCodeStep) IsNot Nothing AndAlso SAParamFromFile(2).CustomCodeLinkBench(lCodeStep) <> "" Then
                            CustomCode = SAParamFromFile(2).CustomCodeLinkBench(lCodeStep).Split(",")
                            For cs = 0 To UBound(CustomCode)
                                If CustomCode(cs) IsNot Nothing AndAlso CustomCode(cs) <> "" Then
                                    oNewLink.Codes.Add(CustomCode(cs))
                                End If
                            Next
                        End If
                        'Offset should be double here.
                        If (lPlaceLinedMaterial = PlacedMaterialType.AllLinks Or lPlaceLinedMaterial = PlacedMaterialType.BenchLinks) Then
                            Dim xOffset As Double = 0.0
                            Dim yOffset As Double = 0.0
                            CalcMaterialXYOffset(oLinkPointArray, dMaterialThickness, xOffset, yOffset)
                            Dim BenchSlope As Double = 0.0
                            ' Same lower-side choice as the cut bench lining.
                            BenchSlope = (oLinkPointArray(0).Offset - oLinkPointArray(1).Offset) * (oLinkPointArray(0).Elevation - oLinkPointArray(1).Elevation)

                            If FuzzyEqual(BenchSlope, 0.0) Then
                                oPointMaterialLeft = oPoints.Add((oLinkPointArray(0).Offset), (oLinkPointArray(0).Elevation - dMaterialThickness))
                                oPointMaterialRight = oPoints.Add((oLinkPointArray(1).Offset), (oLinkPointArray(1).Elevation - dMaterialThickness))
                            Else
                                If BenchSlope > 0 Then
                                    'Fill situation
                                    oPointMaterialLeft = oPoints.Add(oLinkPointArray(0).Offset + xOffset, oLinkPointArray(0).Elevation - yOffset)
                                    oPointMaterialRight = oPoints.Add(oLinkPointArray(1).Offset + xOffset, oLinkPointArray(1).Elevation - yOffset)
                                Else
                                    'Cut situation
                                    oPointMaterialLeft = oPoints.Add(oLinkPointArray(0).Offset - xOffset, oLinkPointArray(0).Elevation - yOffset)
                                    oPointMaterialRight = oPoints.Add(oLinkPointArray(1).Offset - xOffset, oLinkPointArray(1).Elevation - yOffset)
                                End If
                            End If

                            oShapeLinkAry(0) = oNewLink
                            oLinkPointArray(0) = oNewLink.Points(1)

                            oLinkPointArray(1) = oPointMaterialRight
                            oShapeLinkAry(1) = oLinks.Add(oLinkPointArray)

                            oLinkPointArray(0) = oPointMaterialRight
                            oLinkPointArray(1) = oPointMaterialLeft
                            oShapeLinkAry(2) = oLinks.Add(oLinkPointArray, sLinkCode(5, 0))

                            oLinkPointArray(0) = oPointMaterialLeft
                            oLinkPointArray(1) = oNewLink.Points(0)
                            oShapeLinkAry(3) = oLinks.Add(oLinkPointArray)

                            oShapes.Add(oShapeLinkAry, sMaterialName)

                            oLinkPointArray(0) = oNewLink.Points(0)
                            oLinkPointArray(1) = oNewLink.Points(1)

                        End If

                        oLinkPointArray(0) = oLinkPointArray(1)
                    End If

                End If

                ' Every step ends with the buffer's start set to the last point added.
                oLinkPointArray(0) = oLinkPointArray(1)
            Next
            '*---------------
        End If
    End Sub

    ''' <summary>
    ''' Fills the point and link code tables by row: column 0 holds the main code and column 1 a
    ''' second code where the row has one, and unset cells stay Nothing. The preview and the drawn
    ''' section read the same rows, so changing a row here changes both.
    ''' </summary>
    Private Sub FillCodesFromTable(ByVal sPointCodeArray(,) As String, ByVal sLinkCodeArray(,) As String)
        sPointCodeArray(1, 0) = CodesSpecific.Codes.HingeCut.Code
        sPointCodeArray(1, 1) = CodesSpecific.Codes.Hinge.Code
        sPointCodeArray(2, 0) = CodesSpecific.Codes.BenchIn.Code
        sPointCodeArray(3, 0) = CodesSpecific.Codes.BenchOut.Code
        sPointCodeArray(4, 0) = CodesSpecific.Codes.HingeFill.Code
        sPointCodeArray(4, 1) = CodesSpecific.Codes.Hinge.Code
        sPointCodeArray(5, 0) = CodesSpecific.Codes.BenchIn.Code
        sPointCodeArray(6, 0) = CodesSpecific.Codes.BenchOut.Code
        sPointCodeArray(7, 0) = CodesSpecific.Codes.Daylight.Code
        sPointCodeArray(7, 1) = CodesSpecific.Codes.DaylightCut.Code
        sPointCodeArray(8, 0) = CodesSpecific.Codes.Daylight.Code
        sPointCodeArray(8, 1) = CodesSpecific.Codes.DaylightFill.Code
        sPointCodeArray(9, 0) = "Before_Rounding"
        sPointCodeArray(10, 0) = CodesSpecific.Codes.DitchIn.Code
        sPointCodeArray(11, 0) = CodesSpecific.Codes.DitchOut.Code

        ' Link rows: 1 Top, 2 Daylight with DaylightCut, 3 Daylight with DaylightFill, 4 Daylight,
        ' 5 Datum, 7 Bench, 8 Ditch.
        sLinkCodeArray(1, 0) = CodesSpecific.Codes.Top.Code
        sLinkCodeArray(2, 0) = CodesSpecific.Codes.Daylight.Code
        sLinkCodeArray(2, 1) = CodesSpecific.Codes.DaylightCut.Code
        sLinkCodeArray(3, 0) = CodesSpecific.Codes.Daylight.Code
        sLinkCodeArray(3, 1) = CodesSpecific.Codes.DaylightFill.Code
        sLinkCodeArray(4, 0) = CodesSpecific.Codes.Daylight.Code
        sLinkCodeArray(5, 0) = CodesSpecific.Codes.Datum.Code
        sLinkCodeArray(6, 0) = CodesSpecific.Codes.Slope_Link.Code
        sLinkCodeArray(7, 0) = CodesSpecific.Codes.Bench.Code
        sLinkCodeArray(8, 0) = CodesSpecific.Codes.Ditch.Code

    End Sub
    ''' <summary>
    ''' Parses the file into the Shared SAParamFromFile array and returns True only on success; on
    ''' success both slots are stamped with the path and write time so later draws can reuse them.
    ''' </summary>
    Private Function ReadParamsFromFile(ByVal filePath As String, ByVal corridorState As Runtime.CorridorState) As Boolean
        ' Stays False unless the parse succeeds.
        Dim isPassCheck As Boolean = False
        Dim lineNumber As Integer = 1
        Dim totalLineNum As Integer = 1

        ' Only an existing file with a .txt extension, in any case, is parsed. Plain And evaluates
        ' both tests. A wrong extension is reported before a missing file, so a missing path with
        ' another extension gets the file-type error.
        If IO.File.Exists(filePath) And (LCase(Path.GetExtension(filePath)) = ".txt") Then
            '-------------------
            Dim configFileParser As SATxtConfigFileParser = New C3DChnStockSubassemblies.SATxtConfigFileParser(filePath, System.Text.Encoding.Default)
            ' Fields on each line are split at spaces.
            configFileParser.SetDelimiters(" ")
            ' The parser receives the whole Shared array; lineNumber and totalLineNum are then
            ' used to report where parsing stopped.
            If configFileParser.Parse(SAParamFromFile, corridorState, totalLineNum, lineNumber) Then
                isPassCheck = True
                ' Stamping happens only after a successful parse, so a failing file is parsed
                ' again on the next draw.
                SAParamFromFile(1).ConfigFileName = filePath
                SAParamFromFile(1).ConfigFileLastWriteTimeUtc = IO.File.GetLastWriteTimeUtc(filePath)
                ' The fill slot gets the same stamp, though only slot 1's is compared later.
                SAParamFromFile(2).ConfigFileName = filePath
                SAParamFromFile(2).ConfigFileLastWriteTimeUtc = IO.File.GetLastWriteTimeUtc(filePath)
            Else
                ' A parse failure records an error with the line position and the function returns
                ' False, so DrawImplement draws nothing.
                Utilities.RecordError(corridorState, Runtime.CorridorError.NoError, String.Format(My.Resources.Resources.CUT_FILL_PARAM_ERROR, lineNumber, totalLineNum), "DaylightWithExternalFile")
            End If
            '-------------------
        ElseIf (LCase(Path.GetExtension(filePath)) <> ".txt") Then
            ' Reported whenever the extension check fails, whether or not the file exists.
            Utilities.RecordError(corridorState, Runtime.CorridorError.NoError, My.Resources.Resources.CONFIG_FILE_TYPE_ERROR, "DaylightWithExternalFile")
        ElseIf Not IO.File.Exists(filePath) Then
            Utilities.RecordError(corridorState, Runtime.CorridorError.NoError, My.Resources.Resources.CONFIG_FILE_NOT_FOUND, "DaylightWithExternalFile")
        End If
        Return isPassCheck

    End Function

    ''' <summary>
    ''' Intersects the line through point1 and point2 with the line through point3 at slope k,
    ''' writing the result into intersectionPoint and returning True when one is found. The return
    ''' type is undeclared, and both callers use the result as a condition.
    ''' </summary>
    Private Function LineIntersect(ByVal point1 As PointInMem, ByVal point2 As PointInMem, ByVal point3 As PointInMem, _
                                  ByVal k As Double, ByRef intersectionPoint As PointInMem) 'as point to intersect with offset line.
        Dim returnvalue = False
        'Two points on line 1. Point 3 and slope k define line 2. Both of these lines are infinite.
        'In this case, point 3 will always be the origional point. This guarantees that the intersecting point will be
        'on the same side of the pavement as the origional point.
        '
        'k is equal to the slope of this subassembly's Ditch_Out  -1*dSide * SAParamFromFile(1).DitchOuterSlope(jIndex)
        '
        'Return value tells whether an intersection point was found.
        'Other line can have a slope of zero.....
        Dim slp As Double
        Dim b As Double
        ' A first line with no horizontal extent has no slope-intercept form; the function then
        ' returns False and leaves intersectionPoint untouched.
        If (Not (FuzzyEqual(point1.Offset, point2.Offset))) Then
            ' slp is rise over run of the first line and b its elevation at offset 0: for (7, 6)
            ' and (10, 6), slp = 0 and b = (42 - 60) / (7 - 10) = 6.
            slp = (point1.Elevation - point2.Elevation) / (point1.Offset - point2.Offset) 'Slope of line defined between first two points
            b = ((point1.Offset * point2.Elevation) - (point1.Elevation * point2.Offset)) / (point1.Offset - point2.Offset)

            ' A second line at the vertical sentinel meets the first at point3's offset.
            If FuzzyEqual(k, VerticalSlope) Then
                intersectionPoint.Offset = point3.Offset
                intersectionPoint.Elevation = (slp * intersectionPoint.Offset) + b
                returnvalue = True
            Else
                ' Elevation at offset 0 of the second line: point (8.5, 5) with k = -1 gives 13.5.
                Dim b2 As Double = (point3.Elevation - k * point3.Offset)

                ' Only exactly equal slopes count as parallel; nearly equal ones still yield a
                ' distant intersection.
                If slp = k Then
                    'Parallel lines, Do not intersect
                    returnvalue = False
                Else
                    ' Offset where both lines agree: (13.5 - 6) / (0 - (-1)) = 7.5, at elevation
                    ' 6.
                    intersectionPoint.Offset = ((b2 - b) / (slp - k)) 'offset of intersection
                    intersectionPoint.Elevation = (slp * intersectionPoint.Offset) + b
                    returnvalue = True
                End If
            End If

        End If
        ' False also when the first line has no horizontal extent or the lines are parallel.
        Return returnvalue
    End Function

    ''' <summary>
    ''' Equal within an absolute tolerance of 1e-6, whatever the size of the values.
    ''' </summary>
    Private Function FuzzyEqual(ByVal dblVal1 As Double, ByVal dblVal2 As Double)
        Dim returnValue = False
        Dim cEpsilon As Double = 0.000001
        If Math.Abs(dblVal1 - dblVal2) < cEpsilon Then
            returnValue = True
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' True when the first value is greater than, or approximately equal to, the second.
    ''' </summary>
    Private Function FuzzyEqualGreaterThan(ByVal dblVal1 As Double, ByVal dblVal2 As Double)

        'True if d1 is greater than d2 (approximately)
        Dim returnValue = False
        Dim cEpsilon As Double = 0.000001
        If ((dblVal1 - dblVal2 > cEpsilon) Or (FuzzyEqual(dblVal1, dblVal2))) Then
            returnValue = True
        End If
        Return returnValue
    End Function
    ''' <summary>
    ''' True when the first value is less than, or approximately equal to, the second.
    ''' </summary>
    Private Function FuzzyEqualLessThan(ByVal dblVal1 As Double, ByVal dblVal2 As Double)
        'True if d2 is greater than d1 (approximately)
        Dim returnValue = False
        Dim cEpsilon As Double = 0.000001
        If ((dblVal2 - dblVal1 > cEpsilon) Or FuzzyEqual(dblVal1, dblVal2)) Then
            returnValue = True
        End If
        Return returnValue
    End Function


    ''' <summary>
    ''' Computes the lining's horizontal and vertical shift as positive magnitudes, so that a copy
    ''' moved by them lies one thickness away from the link, measured perpendicular to it; callers
    ''' choose the signs.
    ''' </summary>
    Private Sub CalcMaterialXYOffset(ByVal oLinkPointArray() As Point, ByVal materialThickness As Double, ByRef xOffset As Double, ByRef yOffset As Double)
        'Returns halfpipe radius x and y Offsets.
        '
        'Materialthickness, or halfpipe radius, is the hypotenuse of a triangle similar to the one
        'formed by the two points of the link.
        '
        'Consider point 1 and point 2 that make up a link. A vertical line goes up from point 2.
        '
        'When the link is vertical, the offset is the material thickness and there is no elevation change.
        'The actual result will be subtracted from or added to the current x (offset) and y (elevation) values by the caller.
        xOffset = 0.0
        yOffset = 0.0


        ' A link with no horizontal extent is shifted only sideways, by the full thickness.
        If FuzzyEqual(oLinkPointArray(0).Offset, oLinkPointArray(1).Offset) Then
            xOffset = materialThickness
            yOffset = 0.0
            Exit Sub
        End If


        'SideA is the horizontal distance between the two points, SideB the vertical one. Both are computed with ABS()
        Dim SideA As Double = Math.Abs(oLinkPointArray(1).Offset - oLinkPointArray(0).Offset)
        Dim SideB As Double = Math.Abs(oLinkPointArray(1).Elevation - oLinkPointArray(0).Elevation)



        ' SideC is the link's length; it is never zero here, because the offsets already differ by
        ' at least 1e-6.
        Dim SideC As Double = Math.Sqrt(SideA * SideA + SideB * SideB)

        'Using side C as the hypotenuse, create a similar triangle to match radius dMaterialThickness
        xOffset = materialThickness * (SideB / SideC)
        yOffset = materialThickness * (SideA / SideC)

    End Sub


End Class
