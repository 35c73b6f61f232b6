Partial Friend Class AU3x8203

    ''' <summary>
    ''' Le signet s01 doit toujours tenir dans un seul paragraphe : un paragraphe ajouté ou fusionné
    ''' dans s01 change le découpage que l'unité contrôle, l'utilisateur reprend l'exercice.
    ''' </summary>
    Private Function IsNumberparagraphOKInS01(ByVal document As Microsoft.Office.Interop.Word.Document) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "IsNumberparagraphOKInS01")
        Try
            ' Any paragraph count other than exactly one, for example 2 after the user presses
            ' Enter inside s01, gives ShowDialogAndStartAgain; the warning travels inside the
            ' ReadyState rather than being shown here.
            If document.Bookmarks("s01").Range.Paragraphs.Count <> 1 Then
                Dim message As New V1.Forms.MessageBoxContent
                message.Message = Resources.GetStringValue("General_Message_B")
                message.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                message.Buttons = MessageBoxButtons.OK
                message.Icon = MessageBoxIcon.Warning
                TraceHelp.FinTrace(Me.GetType.ToString(), "IsNumberparagraphOKInS01", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
            End If

            TraceHelp.FinTrace(Me.GetType.ToString(), "IsNumberparagraphOKInS01", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "IsNumberparagraphOKInS01")
            Throw
        Catch ex As Exception
            ' Any other failure, such as an error while reading the s01 bookmark, is wrapped with
            ' this method's error number and kept as the inner exception, then traced before being
            ' thrown.
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la vérification du nombre de paragraphes du signet s01", ex)
            myException.ErrorNumber = enuExceptionNumber.AU3x8203_IsNumberparagraphOKInS01_Error
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "IsNumberparagraphOKInS01")
            Throw myException
        End Try
    End Function

End Class
