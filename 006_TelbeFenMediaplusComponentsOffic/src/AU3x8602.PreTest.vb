Partial Friend Class AU3x8602

    ''' <summary>
    ''' Le document doit tenir deux formes : l'ellipse modèle (la première) et une ellipse
    ''' tracée par l'utilisateur, qui n'est pas une copie du modèle (pas à ses dimensions).
    ''' </summary>
    Private Function isEllipseOk(ByVal document As Microsoft.Office.Interop.Word.Document) As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "isEllipseOk")
        Try
            ' Any count other than two fails at once without reading a shape: zero or one means
            ' the ellipse was not drawn, and three means an extra shape was added.
            Dim isOk As Boolean = document.Shapes.Count = 2
            If isOk Then
                ' The model's size is stored in fields rather than locals, so it stays available
                ' to the rest of the class; it is written only when exactly two shapes exist, and
                ' each such call overwrites it.
                Me.heightInitShape = document.Shapes(1).Height
                Me.widthInitShape = document.Shapes(1).Width
                With document.Shapes(2)
                    ' Shape 2 must be an oval and differ from shape 1 in at least one dimension.
                    ' With a 100 by 50 model, a 100 by 60 oval passes but a 100 by 50 oval fails.
                    ' The sizes are compared exactly, so any small difference counts as different.
                    isOk = .AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeOval _
                        AndAlso Not (.Height = Me.heightInitShape AndAlso .Width = Me.widthInitShape)
                End With
            End If

            ' A wrong count and a wrong second shape both produce the same warning and restart
            ' state.
            If Not isOk Then
                Dim message As New Client.Plugin.Base.V1.Forms.MessageBoxContent
                message.Message = Me.Resources.GetStringValue("General_Message_D")
                message.Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                message.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                message.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "isEllipseOk", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
            End If

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "isEllipseOk", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex1 As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "isEllipseOk")
            Throw
        Catch ex As System.Exception
            Dim ex2 As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de l'ellipse", ex)
            ex2.ErrorNumber = enuExceptionNumber.AU3x8602_isEllipseOk_Error
            Trace.TraceError(String.Concat("Error : ", ex2.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "isEllipseOk")
            Throw ex2
        End Try
    End Function

End Class
