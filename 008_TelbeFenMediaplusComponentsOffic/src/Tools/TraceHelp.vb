' Writes start and end trace lines around a method, indenting the lines logged between them.
Imports System.Diagnostics

Namespace Tools
    Public Class TraceHelp
        Public Shared Sub FinTrace(ByVal nomClass As String, ByVal nomFunction As String)
            Trace.Unindent()
            Trace.WriteLine("FIN function " + nomClass + "." + nomFunction)
        End Sub

        ''' <summary>
        ''' The info line is written before unindenting, so it appears at the method's inner depth.
        ''' </summary>
        Public Shared Sub FinTrace(ByVal nomClass As String, ByVal nomFunction As String, ByVal info As String)
            Trace.TraceInformation("Retour: " + info)
            Trace.Unindent()
            Trace.WriteLine("FIN function " + nomClass + "." + nomFunction)
        End Sub

        ''' <summary>
        ''' Each call indents the shared trace output, so it needs one matching FinTrace to restore
        ''' the depth.
        ''' </summary>
        Public Shared Sub DebutTrace(ByVal NomClass As String, ByVal NomFunction As String)
            Trace.WriteLine("DEBUT function " + NomClass + "." + NomFunction)
            Trace.Indent()
        End Sub
    End Class
End Namespace
