Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic.FileIO

''' <summary>
''' Reads the configuration file of DaylightWithExternalFile. Fields are separated by the
''' delimiters set on the parser, "" is an empty field, and blank lines are skipped. The file holds
''' a Cut and a Fill section, once each, in either order. A section is a header line
''' (Cut or Fill, isInfinity, StepNum, MinCutFillHeight, IsActualDaylightUseFixedSlope,
''' ActualDaylightFixedSlope) and then StepNum step lines of 15 fields.
''' </summary>
Public Class SATxtConfigFileParser
    Inherits TextFieldParser

    Private Const HeaderFieldCount As Integer = 6
    Private Const StepFieldCount As Integer = 15

    Private ReadOnly filePath As String
    Private ReadOnly fileEncoding As Encoding

    Public Sub New(ByVal path As String, ByVal defaultEncoding As Encoding)
        MyBase.New(path, defaultEncoding)
        filePath = path
        fileEncoding = defaultEncoding
    End Sub

    ''' <summary>
    ''' Reads the file and closes it. The Cut section goes to entry 1 and the Fill section to entry
    ''' 2, only when the whole file reads. Otherwise it returns False, with lineNumber the line at
    ''' fault (the last line when the file ends too soon) and totalLineNum the lines of the file.
    ''' </summary>
    Public Function Parse(ByVal saParamFromFile() As DaylightWithExternalFile.SAParamsFromFileStructure, ByVal corridorState As CorridorState,
                          ByRef totalLineNum As Integer, ByRef lineNumber As Integer) As Boolean
        Dim sections(2) As DaylightWithExternalFile.SAParamsFromFileStructure
        Dim found(2) As Boolean
        totalLineNum = File.ReadAllLines(filePath, fileEncoding).Length
        lineNumber = totalLineNum
        Try
            While Not EndOfData
                Dim fields As String() = ReadFields()
                lineNumber = CurrentLineNumber(totalLineNum)
                Dim index As Integer = Array.IndexOf({"", "Cut", "Fill"}, fields(0))
                If fields.Length <> HeaderFieldCount OrElse index < 1 OrElse found(index) Then Return False

                Dim section As New DaylightWithExternalFile.SAParamsFromFileStructure
                section.IsCut = (index = 1)
                section.isInfinity = Boolean.Parse(fields(1))
                section.StepNum = Long.Parse(fields(2), CultureInfo.InvariantCulture)
                section.MinCutFillHeight = ReadDouble(fields(3))
                section.IsActualDaylightUseFixedSlope = Boolean.Parse(fields(4))
                section.ActualDaylightFixedSlope = ReadDouble(fields(5))
                If section.StepNum < 1 Then Return False

                Dim stepNum As Long = section.StepNum
                ReDim section.MaxCutOrFillHeight(stepNum), section.CutOrFillSlope(stepNum), section.BenchWidth(stepNum),
                      section.BenchSlope(stepNum), section.DitchExistence(stepNum), section.DitchInnerHeight(stepNum),
                      section.DitchInnerSlope(stepNum), section.DitchBottomWidth(stepNum), section.DitchBottomSlope(stepNum),
                      section.DitchOuterSlope(stepNum), section.CustomCodePointDaylightStart(stepNum),
                      section.CustomCodePointDaylightEnd(stepNum), section.CustomCodePointBenchEnd(stepNum),
                      section.CustomCodeLinkDaylight(stepNum), section.CustomCodeLinkBench(stepNum)
                For stepIndex As Long = 1 To stepNum
                    If EndOfData Then
                        lineNumber = totalLineNum
                        Return False
                    End If
                    fields = ReadFields()
                    lineNumber = CurrentLineNumber(totalLineNum)
                    If fields.Length <> StepFieldCount Then Return False
                    section.MaxCutOrFillHeight(stepIndex) = ReadDouble(fields(0))
                    section.CutOrFillSlope(stepIndex) = ReadDouble(fields(1))
                    section.BenchWidth(stepIndex) = ReadDouble(fields(2))
                    section.BenchSlope(stepIndex) = ReadDouble(fields(3))
                    section.DitchExistence(stepIndex) = Boolean.Parse(fields(4))
                    section.DitchInnerHeight(stepIndex) = ReadDouble(fields(5))
                    section.DitchInnerSlope(stepIndex) = ReadDouble(fields(6))
                    section.DitchBottomWidth(stepIndex) = ReadDouble(fields(7))
                    section.DitchBottomSlope(stepIndex) = ReadDouble(fields(8))
                    section.DitchOuterSlope(stepIndex) = ReadDouble(fields(9))
                    section.CustomCodePointDaylightStart(stepIndex) = fields(10)
                    section.CustomCodePointDaylightEnd(stepIndex) = fields(11)
                    section.CustomCodePointBenchEnd(stepIndex) = fields(12)
                    section.CustomCodeLinkDaylight(stepIndex) = fields(13)
                    section.CustomCodeLinkBench(stepIndex) = fields(14)
                Next
                sections(index) = section
                found(index) = True
            End While
            If Not (found(1) AndAlso found(2)) Then
                lineNumber = totalLineNum
                Return False
            End If
            saParamFromFile(1) = sections(1)
            saParamFromFile(2) = sections(2)
            Return True
        Catch ex As MalformedLineException
            lineNumber = CInt(ErrorLineNumber)
            Return False
        Catch ex As FormatException
            Return False
        Catch ex As OverflowException
            Return False
        Finally
            Close()
        End Try
    End Function

    ''' <summary>
    ''' The number of the line that ReadFields just read: the parser's line number is that of the
    ''' next line, or -1 past the end.
    ''' </summary>
    Private Function CurrentLineNumber(ByVal totalLineNum As Integer) As Integer
        If MyBase.LineNumber = -1 Then
            Return totalLineNum
        End If
        Return CInt(MyBase.LineNumber) - 1
    End Function

    Private Shared Function ReadDouble(ByVal text As String) As Double
        Return Double.Parse(text, NumberStyles.Float, CultureInfo.InvariantCulture)
    End Function

End Class
