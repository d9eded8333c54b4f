''' <summary>
''' Call-depth markers: each routine sets its own constant from these values to tell script-side
''' code (instance routines) from static code.
''' </summary>
Public NotInheritable Class Api
    Public Enum calldepthSub As Short
        Script_side = 1
        [Static] = 2
    End Enum
End Class
