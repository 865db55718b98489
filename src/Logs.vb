''' <summary>
''' The program's in-memory text log. ZeusAPI.Client appends a line at each step of a call.
''' </summary>
Public Module Logs
    Public myLOG As New System.Text.StringBuilder
End Module
