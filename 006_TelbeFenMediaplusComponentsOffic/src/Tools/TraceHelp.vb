Namespace Tools
Public Class TraceHelp

#Region "Members"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Unindent runs before writing, so the FIN line lines up with its matching DEBUT line. Every
    ''' DebutTrace needs exactly one FinTrace, or later trace lines keep the wrong indentation.
    ''' </summary>
    Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String)
        ' Revenir 1 Niveau en arriere
        Trace.Unindent()
        ' Tracer le message de debut
        Trace.WriteLine("FIN function " & sNomClass & "." & sNomFunction)
    End Sub

    ''' <summary>
    ''' The return information is written while still indented, so it appears under the calls it
    ''' belongs to, one level deeper than the FIN line.
    ''' </summary>
    Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String, ByVal sInfo As String)
        ' Trace the end exit Information
        Trace.TraceInformation("Retour: " & sInfo)

        ' Revenir 1 Niveau en arriere
        Trace.Unindent()
        ' Tracer le message de debut
        Trace.WriteLine("FIN function " & sNomClass & "." & sNomFunction)
    End Sub

    Public Shared Sub DebutTrace(ByVal sNomClass As String, ByVal sNomFunction As String)
        ' Tracer le message de debut
        Trace.WriteLine("DEBUT function " & sNomClass & "." & sNomFunction)
        ' Indent comes after the DEBUT line, so only the lines traced inside the method are
        ' shifted one level.
        Trace.Indent()
    End Sub

#End Region


End Class
End Namespace
