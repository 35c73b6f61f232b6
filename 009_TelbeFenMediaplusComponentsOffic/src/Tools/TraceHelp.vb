Namespace Tools
''' <summary>
''' Classe permettant la trace des fonctions executees dans Add-in Office
''' </summary>
Public Class TraceHelp

    ''' <summary>
    ''' Ecriture dans le fichier de trace de la fin de fonction
    ''' </summary>
    ''' <param name="sNomClass">Nom de la classe</param>
    ''' <param name="sNomFunction">Nom de la fonction</param>
    Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String)

        ' Unindenting before writing lines the end line up with its matching start line.
        Trace.Unindent()
        Trace.WriteLine("FIN function " & sNomClass & "." & sNomFunction)

    End Sub

    ''' <summary>
    ''' Ecriture dans le fichier de trace de la fin de fonction avec le retour de la fonction
    ''' </summary>
    ''' <param name="sNomClass">Nom de la classes</param>
    ''' <param name="sNomFunction">Nom de la fonction</param>
    ''' <param name="sInfo">Informations complemntaires</param>
    Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String, ByVal sInfo As String)

        ' This is written before unindenting, so the returned info sits at the called function's
        ' level.
        Trace.TraceInformation("Retour: " & sInfo)
        Trace.Unindent()
        Trace.WriteLine("FIN function " & sNomClass & "." & sNomFunction)

    End Sub
    ''' <summary>
    ''' Ecriture dans le fichier de trace du debut de fonction
    ''' </summary>
    ''' <param name="sNomClass">Nom de la classe</param>
    ''' <param name="sNomFunction">Nom de la fonction</param>
    Public Shared Sub DebutTrace(ByVal sNomClass As String, ByVal sNomFunction As String)

        Trace.WriteLine("DEBUT function " & sNomClass & "." & sNomFunction)
        ' The indent level is shared by all Trace output. Every DebutTrace needs exactly one
        ' FinTrace on each exit path, or later lines drift.
        Trace.Indent()

    End Sub

End Class
End Namespace
