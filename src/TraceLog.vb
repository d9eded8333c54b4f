''' <summary>
''' Debug trace: the phase the script's targeting routines are in, set by each on entry.
''' </summary>
Public NotInheritable Class TraceLog
    Public NotInheritable Class DebugTrace
        Public Shared Property CurrentPhase As Phase = Phase.Idle
    End Class
End Class
