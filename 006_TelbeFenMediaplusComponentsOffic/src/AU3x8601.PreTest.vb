Partial Class AU3x8601

    ''' <summary>
    ''' Les formes du fichier d'exercice doivent toujours être dans le document : sans forme, le
    ''' document a été modifié hors de l'exercice, l'unité doit être recommencée.
    ''' </summary>
    Private Function isShapesOk601(ByVal document As Microsoft.Office.Interop.Word.Document) As AssignedUnit.ReadyState
        ' Every exit path, including both Catch blocks, calls FinTrace so each DebutTrace has a
        ' matching end trace; the third argument records which result was returned.
        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "isShapesOk601")
        Try
            ' Only the count is checked, not the type or position of the shapes, so any one
            ' floating shape is enough to pass; inline pictures are not in Document.Shapes and do
            ' not count here.
            If document.Shapes.Count = 0 Then
                Dim message As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
                message.Message = Me.Resources.GetStringValue("General_Message_D")
                message.Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                message.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                message.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "isShapesOk601", "ShowDialogAndStartAgain")
                ' The warning content is only built here and handed back inside the ready state;
                ' this function does not display it.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
            End If

            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "isShapesOk601", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "isShapesOk601")
            Throw
        Catch ex As Exception
            ' Any other error is wrapped with this check's own error number before it is logged
            ' and thrown.
            Dim exp As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification des formes du point : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU3x8601_isShapesOk601_Error
            Trace.TraceError("Error : " & exp.ToString)
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "isShapesOk601")
            Throw exp
        End Try
    End Function

End Class
