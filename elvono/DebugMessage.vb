''' <summary>
''' Debug lines for a named part ("main", "frontend", ...), written to the trace listeners; under
''' Mono, MONO_TRACE_LISTENER=Console.Out shows them.
''' </summary>
Public Class DebugMessage
    Public Sub Send(ByVal part As String, ByVal message As String)
        Trace.WriteLine(Now.ToString("HH:mm:ss.fff") & " " & part & ": " & message)
    End Sub
End Class
