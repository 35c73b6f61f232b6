Partial Friend Class AU3x8603

    ''' <summary>
    ''' La page ne doit tenir qu'une forme, l'ellipse de l'exercice : une forme ajoutée,
    ''' supprimée ou changée de type oblige à recommencer l'unité.
    ''' </summary>
    Private Function isEllipseOk(ByVal document As Microsoft.Office.Interop.Word.Document) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(ME.GetType.ToString, "isEllipseOk")
        Try
            ' OrElse reads Shapes(1) only when the count is exactly one, so an empty page returns
            ' the warning instead of failing on a missing item. For example, two ovals fail on the
            ' count, and one rectangle fails on the type.
            If document.Shapes.Count <> 1 OrElse document.Shapes(1).AutoShapeType <> Microsoft.Office.Core.MsoAutoShapeType.msoShapeOval Then
                Dim message As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
                message.Message = Me.Resources.GetStringValue("General_Message_D")
                message.Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                message.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                message.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                Tools.TraceHelp.FinTrace(ME.GetType.ToString, "isEllipseOk", "ShowDialogAndStartAgain")
                ' Both failure cases return the same state, which carries the warning content to
                ' the caller.
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
            End If

            Tools.TraceHelp.FinTrace(ME.GetType.ToString, "isEllipseOk", "Ok")
            Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch excWindows As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(ME.GetType.ToString, "isEllipseOk")
            Throw
        Catch exc As Exception
            ' Other errors, for example a failure from the Word object model, are wrapped with
            ' this check's error number and logged before they are thrown.
            Dim responseException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de l'ellipse", exc)
            responseException.ErrorNumber = enuExceptionNumber.AU3x8603_isEllipseOk_Error
            Trace.TraceError("Error : " & responseException.ToString)
            Tools.TraceHelp.FinTrace(ME.GetType.ToString, "isEllipseOk")
            Throw responseException
        End Try
    End Function

End Class
