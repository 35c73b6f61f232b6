Partial Friend Class AU3x8608

    ''' <summary>
    ''' Pré-test du point 6.08 : l'image du document (première forme flottante, sinon première
    ''' image en ligne) doit avoir le style attendu sans être rognée ; sinon avertissement et
    ''' l'utilisateur reprend l'exercice.
    ''' </summary>
    Private Function isPreTest608Ok(ByVal document As Microsoft.Office.Interop.Word.Document) As AssignedUnit.ReadyState
        ' Every return and both handlers call FinTrace, so each call to this method is traced
        ' exactly once on exit.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isPreTest608Ok")
        Try
            ' Declared as Object because it may hold either a floating Shape or an InlineShape,
            ' which are unrelated interop types. isCorrectStyle and isPictureCrop receive
            ' whichever kind was found.
            Dim picture As Object = Nothing
            ' Word collections start at 1, so index 1 is the first item. A floating shape takes
            ' precedence: with one floating shape and two inline images, the floating one is
            ' tested. It is taken whatever its type.
            If document.Shapes.Count > 0 Then
                picture = document.Shapes(1)
            ElseIf document.InlineShapes.Count > 0 Then
                picture = document.InlineShapes(1)
            End If

            ' OrElse short-circuits, so a Nothing picture never reaches the two helpers.
            ' isPictureCrop runs only when the style is already correct.
            If picture Is Nothing OrElse Not isCorrectStyle(picture) OrElse isPictureCrop(picture) Then
                Dim message As New V1.Forms.MessageBoxContent
                message.Message = Resources.GetStringValue("General_Message_D")
                message.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                message.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                message.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isPreTest608Ok", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
            End If

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isPreTest608Ok", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch resultException As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isPreTest608Ok")
            Throw
        Catch ex As Exception
            Dim resultException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant le pré-test du point 608", ex)
            resultException.ErrorNumber = enuExceptionNumber.AU3x8608_isPreTest608Ok_Error
            Trace.TraceError("Error : " & resultException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isPreTest608Ok")
            Throw resultException
        End Try
    End Function

End Class
