' Stand-in for Windows' COM class registry: Type.GetTypeFromProgID throws on Mono.
' A class is "registered" when a loaded assembly (or one they reference) holds a type whose
' ProgId attribute is that ProgID, as Windows answers for an installed Office (Nothing when missing).
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace Global.ComRegistry

    Public NotInheritable Class ClassRegistry

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Les ProgID retirés du registre, comme sur une machine où cette application n'est pas
        ''' installée (seul un test en retire).
        ''' </summary>
        Public Shared ReadOnly Property Unregistered As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Le type enregistré sous ce ProgID, ou Nothing s'il n'y en a aucun.</summary>
        Public Shared Function GetTypeFromProgID(progId As String) As Type
            If String.IsNullOrEmpty(progId) OrElse Unregistered.Contains(progId) Then Return Nothing
            Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim pending As New Queue(Of Assembly)(AppDomain.CurrentDomain.GetAssemblies())
            While pending.Count > 0
                Dim asm = pending.Dequeue()
                ' Les bibliothèques du framework (GAC) n'enregistrent aucune application.
                If Not seen.Add(asm.FullName) OrElse asm.GlobalAssemblyCache Then Continue While
                Dim found = FindIn(asm, progId)
                If found IsNot Nothing Then Return found
                ' Une partie peut référencer la bibliothèque d'une application sans l'avoir encore chargée.
                For Each name In asm.GetReferencedAssemblies()
                    If seen.Contains(name.FullName) Then Continue For
                    Try
                        pending.Enqueue(Assembly.Load(name))
                    Catch
                    End Try
                Next
            End While
            Return Nothing
        End Function

        Private Shared Function FindIn(asm As Assembly, progId As String) As Type
            Dim types As Type()
            Try
                types = asm.GetTypes()
            Catch ex As ReflectionTypeLoadException
                types = ex.Types
            Catch
                Return Nothing
            End Try
            For Each t In types
                If t Is Nothing Then Continue For
                Dim attr = CType(Attribute.GetCustomAttribute(t, GetType(ProgIdAttribute), False), ProgIdAttribute)
                If attr IsNot Nothing AndAlso String.Equals(attr.Value, progId, StringComparison.OrdinalIgnoreCase) Then Return t
            Next
            Return Nothing
        End Function

    End Class

End Namespace
