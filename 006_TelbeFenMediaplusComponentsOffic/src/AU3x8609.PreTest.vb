Partial Friend Class AU3x8609

	''' <summary>
	''' Pré-test du point 6.09 : l'image flottante du document doit être à la bonne distance du
	''' texte (isCorrectDistance) ; sinon avertissement et l'utilisateur reprend l'exercice.
	''' </summary>
	Private Function isPreTest609Ok(ByVal document As Microsoft.Office.Interop.Word.Document) As AssignedUnit.ReadyState

		' Each return and each handler closes the trace with FinTrace, so every exit is traced
		' once.
		TraceHelp.DebutTrace(Me.GetType.ToString(), "isPreTest609Ok")

		Try
			Dim shape As Microsoft.Office.Interop.Word.Shape = Nothing
			' When the document has no floating shape, shape stays Nothing and is passed to
			' isCorrectDistance as is. Inline pictures are not looked at here.
			If document.Shapes.Count > 0 Then shape = document.Shapes(1)

			' Any False from isCorrectDistance gives the warning. It uses the same
			' General_Message_D key as the other pre-tests, so the learner sees the generic text,
			' not a distance-specific one.
			If Not isCorrectDistance(shape) Then
				Dim message As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
				message.Message = resources.GetStringValue("General_Message_D")
				message.Title = resources.GetStringValue("MessageBox_Title_Warning")
				message.Buttons = System.Windows.Forms.MessageBoxButtons.OK
				message.Icon = System.Windows.Forms.MessageBoxIcon.Warning
				TraceHelp.FinTrace(Me.GetType.ToString(), "isPreTest609Ok", "ShowDialogAndStartAgain")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
			End If

			TraceHelp.FinTrace(Me.GetType.ToString(), "isPreTest609Ok", "Ok")
			Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "isPreTest609Ok")
			Throw
		Catch ex As Exception
			Dim objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant le pré-test du point 609", ex)
			objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8609_isPreTest609Ok_Error
			Trace.TraceError("Error : " & objWindowsApplicationException.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString(), "isPreTest609Ok")
			Throw objWindowsApplicationException
		End Try

	End Function

End Class
