''' <summary>
''' Trace phase values. Idle, which is zero, is the only member.
''' </summary>
Public Enum Phase As Integer
    Idle = 0
End Enum
