Partial Friend Class AU3x8606

    ''' <summary>
    ''' Le premier objet lance l'unité, les suivants composent le schéma : il faut au moins deux
    ''' formes, sinon avertissement et l'utilisateur reprend l'exercice.
    ''' </summary>
    Private Function isPreTest606Ok(ByVal document As Microsoft.Office.Interop.Word.Document) As AssignedUnit.ReadyState
        ' Every exit traces once. Each of the two returns calls FinTrace with its outcome, and
        ' both handlers call it before throwing.
        TraceHelp.DebutTrace(Me.GetType.ToString, "isPreTest606Ok")
        Try
            ' Only floating shapes are counted here; inline pictures are not. With a count of 1,
            ' just the object that starts the unit, the check fails. With 2 or more it passes.
            If document.Shapes.Count < 2 Then
                Dim message As New V1.Forms.MessageBoxContent
                message.Message = Me.Resources.GetStringValue("General_Message_D")
                message.Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                message.Buttons = MessageBoxButtons.OK
                message.Icon = MessageBoxIcon.Warning
                TraceHelp.FinTrace(Me.GetType.ToString, "isPreTest606Ok", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "isPreTest606Ok", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isPreTest606Ok")
            Throw
        Catch ex As Exception
            Dim Excpetion As New WindowsApplicationException("Une erreur est survenue durant le pré-test du point 606", ex)
            Excpetion.ErrorNumber = CInt(enuExceptionNumber.AU3x8606_isPreTest606Ok_Error)
            Trace.TraceError("Error : " & Excpetion.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "isPreTest606Ok")
            Throw Excpetion
        End Try
    End Function

End Class
