Imports System.IO
Imports System.Text
Imports C3DChnStockSubassemblies
Imports Xunit

Public Class SATxtConfigFileParserTests

    Private Const GoodFile As String =
        "Fill True 1 0.4 True 0.25" & vbLf &
        "6 0.5 3 -0.02 True 0.5 1 0.5 0 1 A,B """" C D E" & vbLf &
        vbLf &
        "Cut False 2 0.5 False 1" & vbLf &
        "6 1 2 -0.02 False 0 0 0 0 0 """" """" """" """" """"" & vbLf &
        "4 9999 0 0 False 0 0 0 0 0 """" """" """" """" """"" & vbLf

    ''' <summary>
    ''' Writes the text to a temp file and parses it with a space as the only delimiter. The
    ''' sections array gets three slots: cut is filled at index 1 and fill at index 2, whatever
    ''' their order in the file.
    ''' </summary>
    Private Shared Function Parse(text As String, ByRef sections As DaylightWithExternalFile.SAParamsFromFileStructure(),
                                  ByRef totalLineNum As Integer, ByRef lineNumber As Integer) As Boolean
        Dim path As String = IO.Path.GetTempFileName()
        File.WriteAllText(path, text)
        Dim parser As New SATxtConfigFileParser(path, Encoding.Default)
        parser.SetDelimiters(" ")
        ReDim sections(2)
        Return parser.Parse(sections, Nothing, totalLineNum, lineNumber)
    End Function

    <Fact>
    Public Sub ReadsBothSectionsInEitherOrder()
        Dim sections As DaylightWithExternalFile.SAParamsFromFileStructure() = Nothing
        ' The literals stand in as the line counters, which this test does not read.
        Assert.True(Parse(GoodFile, sections, 0, 0))

        Dim cut = sections(1)
        Assert.True(cut.IsCut)
        Assert.Equal(2, cut.StepNum)
        ' Per-step arrays start at index 1, and slot 0 stays 0.
        Assert.Equal({0, 6, 4}, cut.MaxCutOrFillHeight)
        Assert.Equal(9999, cut.CutOrFillSlope(2))
        ' Two quote marks read as an empty field.
        Assert.Equal("", cut.CustomCodeLinkBench(1))
        Dim fill = sections(2)
        Assert.False(fill.IsCut)
        Assert.True(fill.isInfinity)
        Assert.Equal(0.4, fill.MinCutFillHeight)
        Assert.True(fill.IsActualDaylightUseFixedSlope)
        Assert.Equal(0.25, fill.ActualDaylightFixedSlope)
        ' The bench slope is the row's fourth value and the ditch's outer slope its seventh.
        Assert.Equal({-0.02, 1}, {fill.BenchSlope(1), fill.DitchOuterSlope(1)})
        Assert.True(fill.DitchExistence(1))
        ' Because only a space splits fields, A,B stays one field.
        Assert.Equal({"A,B", "", "C", "D", "E"}, {fill.CustomCodePointDaylightStart(1), fill.CustomCodePointDaylightEnd(1),
                     fill.CustomCodePointBenchEnd(1), fill.CustomCodeLinkDaylight(1), fill.CustomCodeLinkBench(1)})
    End Sub

    <Theory>
    <InlineData("Cut", "Cutt", 4)>
    <InlineData("0 0 0 0 0 """" """" """" """" """"", "0 0 0 0 """" """" """" """" """"", 5)>
    <InlineData("4 9999", "4,5 9999", 6)>
    <InlineData("-0.02 True", "-0.02 Yes", 2)>
    <InlineData("Cut False 2", "Cut False 0", 4)>
    <InlineData("Fill True 1", "Cut True 1", 4)>
    <InlineData("Fill True 1 0.4 True 0.25" & vbLf & "6 0.5 3 -0.02 True 0.5 1 0.5 0 1 A,B """" C D E" & vbLf, "", 4)>
    <InlineData("4 9999 0 0 False 0 0 0 0 0 """" """" """" """" """"" & vbLf, "", 5)>
    <InlineData("Cut False 2 0.5 False 1", "Cut False 2 0.5 False ""1", 4)>
    Public Sub ReportsTheLineAtFault(good As String, bad As String, expectedLine As Integer)
        Dim sections As DaylightWithExternalFile.SAParamsFromFileStructure() = Nothing
        Dim totalLineNum As Integer
        Dim lineNumber As Integer
        Dim text As String = GoodFile.Replace(good, bad)
        ' Fails if the replacement matched nothing.
        Assert.NotEqual(GoodFile, text)

        Assert.False(Parse(text, sections, totalLineNum, lineNumber))
        Assert.Equal(expectedLine, lineNumber)
        ' The text ends with a line feed, so the empty piece after it is not counted.
        Assert.Equal(text.Split(vbLf).Length - 1, totalLineNum)
        ' On failure neither section keeps any steps, not even the one that read well.
        Assert.Equal(0, sections(1).StepNum)
        Assert.Equal(0, sections(2).StepNum)
    End Sub

End Class
