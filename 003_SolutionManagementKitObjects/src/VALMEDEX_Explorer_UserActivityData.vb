''' <summary>
''' Holds one session's activity figures as public fields: elapsed and CPU times, last command,
''' current database, memory and status.
''' </summary>
Public Structure VALMEDEX_Explorer_UserActivityData
    Dim SessionId As String
    Dim SessionElapsedTime As Long
    Dim SessionCPUTime As Long
    Dim SessionLastCPUTime As Long
    Dim SessionCommand As String
    Dim SessionCurrentDatabase As String
    Dim SessionMemory As Long
    Dim SessionCommandCount As Long
    Dim SessionStatus As Integer
End Structure
