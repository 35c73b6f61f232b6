Partial Friend Class AU3x8905

    ''' <summary>
    ''' Les modifications suivies de Marie, déjà dans le document au début de l'exercice (datées
    ''' au plus tard de lastDateRevision), doivent toutes avoir été traitées : il n'en reste aucune.
    ''' </summary>
    Private Function IsRevisionMarieOk(ByVal document As Microsoft.Office.Interop.Word.Document) As Boolean
        TraceHelp.DebutTrace(Me.GetType().ToString(), "IsRevisionMarieOk")
        Try
            For i As Integer = 1 To document.Revisions.Count
                If document.Revisions(i).Date <= Me.lastDateRevision AndAlso String.Equals(document.Revisions(i).Author, "Marie", StringComparison.OrdinalIgnoreCase) Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "IsRevisionMarieOk", "False")
                    Return False
                End If
            Next

            TraceHelp.FinTrace(Me.GetType().ToString(), "IsRevisionMarieOk", "True")
            Return True
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "IsRevisionMarieOk")
            Throw
        Catch ex As Exception
            Dim WinException As New WindowsApplicationException("Une erreur est survenue durant la vérification des révisions de Marie", ex)
            WinException.ErrorNumber = enuExceptionNumber.AU3x8905_IsRevisionMarieOk_Error
            Trace.TraceError("Error : " & WinException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "IsRevisionMarieOk")
            Throw WinException
        End Try
    End Function

End Class
