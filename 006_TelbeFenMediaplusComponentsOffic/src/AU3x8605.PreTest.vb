Partial Class AU3x8605

    ''' <summary>
    ''' L'image de l'exercice (forme flottante ou image en ligne) doit toujours être dans le
    ''' document ; sinon avertissement et l'utilisateur reprend l'exercice.
    ''' </summary>
    Private Function isPreTest605Ok(ByVal document As Microsoft.Office.Interop.Word.Document) As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isPreTest605Ok")
        Try
            ' Floating shapes and inline pictures are held in separate collections, so both must
            ' be checked. One inline picture with no floating shape passes; only when both
            ' collections are empty does the check fail.
            If document.Shapes.Count = 0 AndAlso document.InlineShapes.Count = 0 Then
                Dim message As New V1.Forms.MessageBoxContent
                message.Message = Resources.GetStringValue("General_Message_D")
                message.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                message.Buttons = MessageBoxButtons.OK
                message.Icon = MessageBoxIcon.Warning
                TraceHelp.FinTrace(Me.GetType.ToString, "isPreTest605Ok", "ShowDialogAndStartAgain")
                ' The warning content is returned with the restart state and is not shown here.
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "isPreTest605Ok", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch pException As WindowsApplicationException
            ' The exception is rethrown without wrapping, so its original error number stays
            ' intact.
            TraceHelp.FinTrace(Me.GetType.ToString, "isPreTest605Ok")
            Throw
        Catch pException As Exception
            ' Other exceptions are wrapped with this point's own error number, logged, and then
            ' thrown.
            Dim PreTestException As New WindowsApplicationException("Une erreur est survenue durant le pré-test du point 605", pException)
            PreTestException.ErrorNumber = enuExceptionNumber.AU3x8605_isPreTest605Ok_Error
            Trace.TraceError("Error : " & PreTestException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "isPreTest605Ok")
            Throw PreTestException
        End Try
    End Function

End Class
