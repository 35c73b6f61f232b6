Namespace Tools
''' <summary>
''' Writes paired DEBUT and FIN lines through System.Diagnostics.Trace and indents the lines in
''' between by call depth. Each DebutTrace must be matched by exactly one FinTrace, or every later
''' line shifts depth.
''' </summary>
Public Class TraceHelp

    ''' <summary>Nom de composant des traces de l'ApplicationManager</summary>
    Public Const componentName As String = "ApplicationManager"

    ''' <summary>
    ''' Alternative a System.Diagnostics.Trace.WriteLine(Ending function)
    ''' Laisse une trace du type :   FIN function classe.fonction
    ''' 
    ''' </summary>
    ''' <param name="sNomClass">Nom de classe (sans ".vb")</param>
    ''' <param name="sNomFunction">Nom de la fonction</param>
    ''' <remarks></remarks>
    Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String)
        'Retour a la position "0" dans la structure hierachique
        System.Diagnostics.Trace.Unindent()
        ' Unindent has already run, so this line is written at the same depth as its DEBUT line.
        System.Diagnostics.Trace.WriteLine("FIN function " & sNomClass & "." & sNomFunction)
    End Sub

    ''' <summary>
    ''' Surcharge pour ajouter une information
    ''' </summary>
    ''' <param name="sNomClass">Nom de classe (sans ".vb")</param>
    ''' <param name="sNomFunction">Nom de la fonction</param>
    ''' <param name="sInfo">Information a ajouter</param>
    ''' <remarks></remarks>
    Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String, ByVal sInfo As String)
        ' This is written before Unindent, so the return info sits one level deeper than the FIN
        ' line.
        System.Diagnostics.Trace.TraceInformation("Retour: " & sInfo)
        'Retour a la position "0" dans la structure hierachique
        System.Diagnostics.Trace.Unindent()
        System.Diagnostics.Trace.WriteLine("FIN function " & sNomClass & "." & sNomFunction)

    End Sub

    ''' <summary>
    ''' Alternative a System.Diagnostics.Trace.WriteLine(Starting function)
    ''' Laisse une trace du type : DEBUT function classe.fonction
    ''' </summary>
    ''' <param name="sNomClass">Nom de classe (sans ".vb")</param>
    ''' <param name="sNomFunction">Nom de la fonction</param>
    ''' <remarks></remarks>
    Public Shared Sub DebutTrace(ByVal sNomClass As String, ByVal sNomFunction As String)
        System.Diagnostics.Trace.WriteLine("DEBUT function " & sNomClass & "." & sNomFunction)
        ' Indent follows the DEBUT line, so only lines written inside the function are indented.
        ' For example, DebutTrace("UIManager", "getAccPrintPane") writes "DEBUT function
        ' UIManager.getAccPrintPane".
        System.Diagnostics.Trace.Indent()
    End Sub

End Class
End Namespace
