Imports System.Globalization
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports C3DChnStockSubassemblies

''' <summary>
''' Plays the host's part: creates the named subassembly, calls it as the host does on stand-in
''' corridor states, and prints what Draw made.
''' Usage: dotnet run --project example -- SubassemblyClass [Key=Value ...]
''' </summary>
Module Program

    ''' <summary>
    ''' Exit codes: 2 when no class is named or the name is not a subassembly, 1 when a Key matches
    ''' no parameter, and 0 once Draw has run and its result is printed; a malformed number or enum
    ''' name throws instead.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("Usage: dotnet run --project example -- SubassemblyClass [Key=Value ...]")
            Return 2
        End If
        ' The class name is given without its namespace and is looked up only in the assembly that
        ' defines SATemplate; a type there that does not derive from SATemplate is refused like an
        ' unknown name.
        Dim type As Type = GetType(SATemplate).Assembly.GetType("C3DChnStockSubassemblies." & args(0))
        If type Is Nothing OrElse Not GetType(SATemplate).IsAssignableFrom(type) Then
            Console.Error.WriteLine("No subassembly class named " & args(0) & ".")
            Return 2
        End If
        Dim subassembly As SATemplate = CType(Activator.CreateInstance(type), SATemplate)

        Dim settings As New Dictionary(Of String, String)
        For Each arg As String In args.Skip(1)
            ' Splitting with a count of 2 keeps any later "=" in the value, so "Codes=a=b" gives
            ' key Codes and value "a=b"; a bare "Key" gets an empty value, and a repeated key
            ' keeps its last value.
            Dim parts As String() = arg.Split("="c, 2)
            settings(parts(0)) = If(parts.Length > 1, parts(1), "")
        Next

        Dim database As New Database()
        ' Utilities.IsProjectUnitsFeet and the surface lookups of CorridorState read
        ' HostApplicationServices.WorkingDatabase, so this database must become current before a
        ' Ground surface is added or the subassembly runs.
        HostApplicationServices.WorkingDatabase = database
        Dim state As New CorridorState With {
            .Mode = CorridorMode.Corridor,
            .CurrentAlignmentId = database.Add(New Alignment())}
        Dim groundId As ObjectId? = Nothing
        Dim profileId As ObjectId? = Nothing
        ' The loop runs over a ToList copy because host keys are removed from settings as they are
        ' handled; whatever remains afterwards is treated as subassembly parameters.
        For Each setting In settings.ToList()
            Dim hostKey As Boolean = True
            Select Case setting.Key
                Case "Mode" : state.Mode = [Enum].Parse(Of CorridorMode)(setting.Value)
                Case "Station" : state.CurrentStation = Number(setting.Value)
                Case "Offset" : state.CurrentOffset = Number(setting.Value)
                Case "Elevation" : state.CurrentElevation = Number(setting.Value)
                Case "Units" : database.Units = [Enum].Parse(Of DrawingUnits)(setting.Value)
                Case "Ground" : groundId = database.Add(New Surface(Points(setting.Value)))
                Case "Profile" : profileId = database.Add(New Profile(state.CurrentAlignmentId, Points(setting.Value)))
                Case Else : hostKey = False
            End Select
            If hostKey Then settings.Remove(setting.Key)
        Next

        ' Logical names: type 1 is a surface target, type 3 a profile target.
        Dim names As New CorridorState()
        ' Logical names are asked for on a separate state, so they never join the parameters of
        ' the state that Draw receives; each one comes back as a long parameter whose value is its
        ' target type.
        subassembly.GetLogicalNames(names)
        For Each target As Param(Of Long) In names.ParamsLong
            ' Only surface (1) and profile (3) targets are bound, and only when Ground or Profile
            ' was given; targets of any other type stay unbound.
            If target.Value = 1 AndAlso groundId.HasValue Then state.ParamsSurface.Add(target.Name, groundId.Value)
            If target.Value = 3 AndAlso profileId.HasValue Then state.ParamsProfile.Add(target.Name, profileId.Value)
        Next

        ' Input and output parameters are both declared before the settings apply, so a Key can
        ' name either kind, and ParamCollection.Add replaces the declared default rather than
        ' adding a second entry.
        subassembly.GetInputParameters(state)
        subassembly.GetOutputParameters(state)
        For Each setting In settings
            ' The collections are tried in the order Double, Long, String, so a name declared in
            ' more than one of them is parsed as the first type.
            If state.ParamsDouble.Any(Function(p) p.Name = setting.Key) Then
                state.ParamsDouble.Add(setting.Key, Number(setting.Value))
            ElseIf state.ParamsLong.Any(Function(p) p.Name = setting.Key) Then
                state.ParamsLong.Add(setting.Key, Long.Parse(setting.Value, CultureInfo.InvariantCulture))
            ElseIf state.ParamsString.Any(Function(p) p.Name = setting.Key) Then
                state.ParamsString.Add(setting.Key, setting.Value)
            Else
                Console.Error.WriteLine(args(0) & " has no input parameter named " & setting.Key & ".")
                Return 1
            End If
        Next

        subassembly.Draw(state)
        Print(state)
        Return 0
    End Function

    Private Function Number(text As String) As Double
        Return Double.Parse(text, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' "x,y;x,y;..." as points.
    ''' </summary>
    Private Function Points(text As String) As Point2d()
        ' For example "0,10;5,12" gives (0,10) and (5,12); each pair needs two numbers, and any
        ' further comma fields are ignored.
        Return text.Split(";"c).Select(Function(pair) pair.Split(","c)).
            Select(Function(xy) New Point2d(Number(xy(0)), Number(xy(1)))).ToArray()
    End Function

    Private Sub Print(state As CorridorState)
        ' Rounds to at most three decimals and drops trailing zeros, so 2.50049 prints as 2.5 and
        ' 3 prints as 3.
        Dim f = Function(value As Double) value.ToString("0.###", CultureInfo.InvariantCulture)
        Console.WriteLine("Points:")
        For i As Integer = 0 To state.Points.Count - 1
            Dim point As Point = state.Points(i)
            Console.WriteLine($"  {i}: ({f(point.Offset)}, {f(point.Elevation)}) {String.Join(",", point.Codes)}")
        Next
        Console.WriteLine("Links:")
        For i As Integer = 0 To state.Links.Count - 1
            Dim link As Link = state.Links(i)
            Dim display As String = If(link.Display = CorridorLinkDisplay.DisplayOnly, " display only", "")
            ' Endpoints print as indexes into state.Points, found by reference; only DisplayOnly
            ' adds a suffix, so any other display value prints like Normal.
            Console.WriteLine($"  {i}: {state.Points.IndexOf(link.Points(0))}-{state.Points.IndexOf(link.Points(1))} {String.Join(",", link.Codes)}{display}")
        Next
        Console.WriteLine("Shapes:")
        For Each shape As Shape In state.Shapes
            Console.WriteLine($"  {shape.Code}: links {String.Join(",", shape.Links.Select(Function(l) state.Links.IndexOf(l)))}")
        Next
        Console.WriteLine("Errors and warnings:")
        For Each recorded As RecordedError In state.Errors
            Console.WriteLine($"  {recorded.Level} {recorded.Error}: {recorded.Message} ({recorded.Source})")
        Next
        Console.WriteLine("Parameters:")
        ' Printed after Draw, so output parameters show the values Draw left, grouped by type
        ' rather than in declaration order.
        For Each param In state.ParamsDouble
            Console.WriteLine($"  {param.Name} = {f(param.Value)}")
        Next
        For Each param In state.ParamsLong
            Console.WriteLine($"  {param.Name} = {param.Value}")
        Next
        For Each param In state.ParamsString
            Console.WriteLine($"  {param.Name} = {param.Value}")
        Next
    End Sub

End Module
