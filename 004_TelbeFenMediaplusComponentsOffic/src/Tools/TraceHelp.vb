' Writes begin and end lines for a class and method name to Trace, indenting on DebutTrace and
' unindenting on FinTrace. Nested calls therefore form an indented tree as long as each DebutTrace
' meets exactly one FinTrace.
Namespace Tools
Public Class TraceHelp

    Public Shared Sub FinTrace(ByVal nomClass As String, ByVal nomFunction As String)
        Trace.Unindent()
        Trace.WriteLine("FIN function " + nomClass + "." + nomFunction)
    End Sub

    Public Shared Sub FinTrace(ByVal nomClass As String, ByVal nomFunction As String, ByVal info As String)
        Trace.TraceInformation("Retour: " & info)
        Trace.Unindent()
        Trace.WriteLine("FIN function " + nomClass + "." + nomFunction)
    End Sub

    Public Shared Sub DebutTrace(ByVal NomClass As String, ByVal NomFunction As String)
        Trace.WriteLine("DEBUT function " + NomClass + "." + NomFunction)
        Trace.Indent()
    End Sub

End Class
End Namespace
