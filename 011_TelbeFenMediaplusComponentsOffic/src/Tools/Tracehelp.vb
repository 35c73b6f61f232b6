Namespace Tools
''' <summary>
''' trace de debug
''' </summary>
''' <remarks></remarks>
Public Class Tracehelp

    ''' <summary>
    ''' finTrace
    ''' </summary>
    ''' <param name="sNomClass"></param>
    ''' <param name="sNomFunction"></param>
    ''' <remarks></remarks>
    Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String)

        ' Unindent runs first so the FIN line lines up with its DEBUT line. Every DebutTrace needs
        ' exactly one FinTrace on each exit path, or the shared Trace indent level drifts.
        Trace.Unindent()
        Trace.WriteLine("FIN function " & sNomClass & "." & sNomFunction)

    End Sub


    Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String, ByVal sInfo As String)

        ' The return value is written before unindenting, so it appears inside the traced block.
        Trace.TraceInformation("Retour: " & sInfo)
        Trace.Unindent()
        Trace.WriteLine("FIN function " & sNomClass & "." & sNomFunction)

    End Sub

    ''' <summary>
    ''' debutTrace
    ''' </summary>
    ''' <param name="sNomClass"></param>
    ''' <param name="sNomFunction"></param>
    ''' <remarks></remarks>
    Public Shared Sub DebutTrace(ByVal sNomClass As String, ByVal sNomFunction As String)

        Trace.WriteLine("DEBUT function " & sNomClass & "." & sNomFunction)
        Trace.Indent()

    End Sub

End Class
End Namespace
