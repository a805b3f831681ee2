''' <summary>
''' The corridor codes that the subassemblies give their points, links and shapes. Each code is
''' its member's own name.
''' </summary>
Public NotInheritable Class CodesSpecific

    ''' <summary>
    ''' Wraps one code as an object; the text cannot change after construction, because Code is
    ''' read-only and is set only here.
    ''' </summary>
    Public NotInheritable Class CodeEntry
        Public Sub New(ByVal code As String)
            Me.Code = code
        End Sub

        ''' <summary>
        ''' A null or empty code stored here would be dropped by Point and Link in the runtime stub,
        ''' which skip such codes.
        ''' </summary>
        Public ReadOnly Property Code As String
    End Class

    ''' <summary>
    ''' Every member is a Shared ReadOnly field, so each code exists as a single CodeEntry for the
    ''' whole program, created when the Codes class is first used, and no caller can swap one entry
    ''' for another.
    ''' </summary>
    Public NotInheritable Class Codes
        ''' <summary>
        ''' Each string repeats its member's name letter for letter; renaming a member without its
        ''' string, or the reverse, breaks the rule stated in the class summary.
        ''' </summary>
        Public Shared ReadOnly ChannelFlowline As New CodeEntry("ChannelFlowline")
        Public Shared ReadOnly Channel_Bottom_Left As New CodeEntry("Channel_Bottom_Left")
        Public Shared ReadOnly Channel_Bottom_Right As New CodeEntry("Channel_Bottom_Right")
        Public Shared ReadOnly Channe_Bottom As New CodeEntry("Channe_Bottom")
        Public Shared ReadOnly Channel As New CodeEntry("Channel")
        Public Shared ReadOnly Channel_Structure As New CodeEntry("Channel_Structure")
        Public Shared ReadOnly Top As New CodeEntry("Top")
        Public Shared ReadOnly Channel_Daylight_Right As New CodeEntry("Channel_Daylight_Right")
        Public Shared ReadOnly Channel_Daylight_Left As New CodeEntry("Channel_Daylight_Left")
        Public Shared ReadOnly Channel_Top_Right As New CodeEntry("Channel_Top_Right")
        Public Shared ReadOnly Channel_Top_Left As New CodeEntry("Channel_Top_Left")
        Public Shared ReadOnly Channel_RightBench_Outer As New CodeEntry("Channel_RightBench_Outer")
        Public Shared ReadOnly Channel_LeftBench_Outer As New CodeEntry("Channel_LeftBench_Outer")
        Public Shared ReadOnly Bench_Right_Pave1 As New CodeEntry("Bench_Right_Pave1")
        Public Shared ReadOnly Bench_Right_Pave2 As New CodeEntry("Bench_Right_Pave2")
        Public Shared ReadOnly Bench_Left_Pave1 As New CodeEntry("Bench_Left_Pave1")
        Public Shared ReadOnly Bench_Left_Pave2 As New CodeEntry("Bench_Left_Pave2")
        Public Shared ReadOnly Channel_Out_Right As New CodeEntry("Channel_Out_Right")
        Public Shared ReadOnly Channel_Out_Left As New CodeEntry("Channel_Out_Left")
        Public Shared ReadOnly Channel_Bench_Right As New CodeEntry("Channel_Bench_Right")
        Public Shared ReadOnly Channel_Bench_Left As New CodeEntry("Channel_Bench_Left")
        Public Shared ReadOnly Ditch_Right As New CodeEntry("Ditch_Right")
        Public Shared ReadOnly Ditch_Left As New CodeEntry("Ditch_Left")
        Public Shared ReadOnly Curb_Right As New CodeEntry("Curb_Right")
        Public Shared ReadOnly Curb_Left As New CodeEntry("Curb_Left")
        ''' <summary>
        ''' The cushion codes come as a general Cushion and Cushion_Bottom plus a left and right
        ''' Cushion_Bottom pair.
        ''' </summary>
        Public Shared ReadOnly Cushion As New CodeEntry("Cushion")
        Public Shared ReadOnly Cushion_Bottom As New CodeEntry("Cushion_Bottom")
        Public Shared ReadOnly Cushion_Bottom_Left As New CodeEntry("Cushion_Bottom_Left")
        Public Shared ReadOnly Cushion_Bottom_Right As New CodeEntry("Cushion_Bottom_Right")
        Public Shared ReadOnly Datum As New CodeEntry("Datum")
        ''' <summary>
        ''' Several general codes come in cut and fill forms beside a plain one (HingeCut,
        ''' HingeFill, Hinge; DaylightCut, DaylightFill, Daylight), and others in inner and outer
        ''' forms (BenchIn, BenchOut; DitchIn, DitchOut).
        ''' </summary>
        Public Shared ReadOnly HingeCut As New CodeEntry("HingeCut")
        Public Shared ReadOnly HingeFill As New CodeEntry("HingeFill")
        Public Shared ReadOnly Hinge As New CodeEntry("Hinge")
        Public Shared ReadOnly BenchIn As New CodeEntry("BenchIn")
        Public Shared ReadOnly BenchOut As New CodeEntry("BenchOut")
        Public Shared ReadOnly Daylight As New CodeEntry("Daylight")
        Public Shared ReadOnly DaylightCut As New CodeEntry("DaylightCut")
        Public Shared ReadOnly DaylightFill As New CodeEntry("DaylightFill")
        Public Shared ReadOnly DitchIn As New CodeEntry("DitchIn")
        Public Shared ReadOnly DitchOut As New CodeEntry("DitchOut")
        Public Shared ReadOnly Slope_Link As New CodeEntry("Slope_Link")
        Public Shared ReadOnly Bench As New CodeEntry("Bench")
        Public Shared ReadOnly Ditch As New CodeEntry("Ditch")
    End Class

End Class
