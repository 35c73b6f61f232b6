' Writes nested entry and exit trace lines. Each DebutTrace must be paired with exactly one
' FinTrace, or later output stays indented too deep.
Namespace Tools
Public Class Tracehelp

    Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String)

        Trace.Unindent()
        Trace.WriteLine("FIN function " & sNomClass & "." & sNomFunction)

    End Sub
    Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String, ByVal sInfo As String)

        ' This is logged before Unindent, so it lines up with the traced method's inner output.
        Trace.TraceInformation("Retour: " & sInfo)
        Trace.Unindent()
        Trace.WriteLine("FIN function " & sNomClass & "." & sNomFunction)

    End Sub


    Public Shared Sub DebutTrace(ByVal sNomClass As String, ByVal sNomFunction As String)

        Trace.WriteLine("DEBUT function " & sNomClass & "." & sNomFunction)
        Trace.Indent()

    End Sub


End Class
End Namespace
