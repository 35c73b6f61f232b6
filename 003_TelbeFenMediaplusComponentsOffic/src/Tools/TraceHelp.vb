' Writes paired start and end lines for a function to the Trace output, and indents everything
' traced in between by one level. Each DebutTrace needs a matching FinTrace, because DebutTrace
' indents and FinTrace unindents.
Imports System.Diagnostics
Namespace Tools
Public Class TraceHelp

    ''' <summary>
    ''' Niveau de trace d'une fonction : les erreurs seules, ou tout.
    ''' </summary>
    Public Enum enuNiveauTrace
        NiveauErreur
        NiveauTout
    End Enum

    Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String)
        Trace.Unindent()
        Trace.WriteLine("FIN function " & sNomClass & "." & sNomFunction)
    End Sub

    Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String, ByVal sInfo As String)
        ' The return value is logged before Unindent, so it appears at the function's inner
        ' indentation.
        Trace.TraceInformation("Retour: " & sInfo)
        Trace.Unindent()
        Trace.WriteLine("FIN function " & sNomClass & "." & sNomFunction)
    End Sub

    Public Shared Sub DebutTrace(ByVal sNomClass As String, ByVal sNomFunction As String)
        System.Diagnostics.Trace.WriteLine("DEBUT function " & sNomClass & "." & sNomFunction)
        System.Diagnostics.Trace.Indent()
    End Sub
End Class
End Namespace
