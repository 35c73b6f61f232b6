Partial Friend Class AU3x8812

    ''' <summary>
    ''' Shared and read-only. Both checks walk the same five names in the same order and stop at the
    ''' first failing one; the warning does not say which bookmark failed.
    ''' </summary>
    Private Shared ReadOnly bookmarkNames As String() = {"s01", "s02", "s03", "s04", "s05"}

    '''<pdl>
    ''' - Chaque signet s01 à s05 tient dans un seul paragraphe : un titre coupé ou fusionné avec
    '''   un autre oblige à recommencer l'unité.
    '''</pdl>
    Private Function CountParagraphOk(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal document As Microsoft.Office.Interop.Word.Document) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every return and each handler calls FinTrace, so each exit is traced once.
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "CountParagraphOk")
        Try
            ' The first failure returns at once, so later bookmarks are not checked.
            For Each bookmarkName As String In bookmarkNames
                ' A title split by Enter spans 2 paragraphs and fails, while a bookmark lying
                ' inside one paragraph gives 1 and passes. If no bookmark of that name exists,
                ' Word raises an error. It lands in the generic handler as CountParagraphOk_Error,
                ' not as a warning.
                If document.Bookmarks(bookmarkName).Range.Paragraphs.Count <> 1 Then
                    AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CountParagraphOk", "ShowDialogAndStartAgain")
                    ' The key is General_Message_B, while the style check uses General_Message_D,
                    ' so the two failures show different texts.
                    Return WarningAndStartAgain(resources, "General_Message_B")
                End If
            Next

            ' Reached only when all five bookmarks hold exactly one paragraph each.
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CountParagraphOk", "Ok")
            Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CountParagraphOk")
            Throw
        Catch ex As Exception
            ' The message names the class through GetType, so a logged error identifies the unit
            ' as well as the method.
            Dim ioWindowsApplicationException As New Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant la vérification de la fonction CountParagraphOk du point : " & _
                    Me.GetType.ToString, ex)
            ioWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8812_CountParagraphOk_Error
            Trace.TraceError("Error : " & ioWindowsApplicationException.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CountParagraphOk")
            Throw ioWindowsApplicationException
        End Try
    End Function

    '''<pdl>
    ''' - Chaque paragraphe des signets s01 à s05 est de niveau 2 (le sien ou celui de son style,
    '''   HasCorrectLevel) ; sinon avertissement et l'utilisateur reprend l'exercice.
    '''</pdl>
    Private Function StyleParagraphOk(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal document As Microsoft.Office.Interop.Word.Document) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "StyleParagraphOk")
        Try
            ' Same names and order as CountParagraphOk, stopping at the first bookmark whose level
            ' is wrong.
            For Each bookmarkName As String In bookmarkNames
                Dim range As Microsoft.Office.Interop.Word.Range = document.Bookmarks(bookmarkName).Range
                ' Only the first paragraph of the range is read. Once CountParagraphOk has passed,
                ' that paragraph is the whole bookmark. Paragraph.Style comes back as Object. If
                ' it is not a Style, TryCast yields Nothing instead of throwing, and
                ' HasCorrectLevel receives that Nothing as is.
                If Not HasCorrectLevel(range, TryCast(range.Paragraphs(1).Style, Microsoft.Office.Interop.Word.Style)) Then
                    AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "StyleParagraphOk", "ShowDialogAndStartAgain")
                    ' Uses key General_Message_D, unlike the paragraph-count failure, which uses
                    ' General_Message_B.
                    Return WarningAndStartAgain(resources, "General_Message_D")
                End If
            Next

            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "StyleParagraphOk", "Ok")
            Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "StyleParagraphOk")
            Throw
        Catch ex As Exception
            ' The message includes the class name, as in CountParagraphOk, with this method's own
            ' ErrorNumber.
            Dim ioWindowsApplicationException As New Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant la vérification de la fonction StyleParagraphOk du point : " & _
                    Me.GetType.ToString, ex)
            ioWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8812_StyleParagraphOk_Error
            Trace.TraceError("Error : " & ioWindowsApplicationException.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "StyleParagraphOk")
            Throw ioWindowsApplicationException
        End Try
    End Function

    ''' <summary>L'avertissement (message de la clé donnée) qui fait reprendre l'exercice.</summary>
    Private Shared Function WarningAndStartAgain(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal messageKey As String) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' It writes no trace of its own; each caller calls FinTrace with "ShowDialogAndStartAgain"
        ' just before calling it. It is Shared because it uses only its arguments.
        Dim iomsgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        iomsgBoxContent.Message = resources.GetStringValue(messageKey)
        iomsgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
        iomsgBoxContent.Buttons = System.Windows.Forms.MessageBoxButtons.OK
        iomsgBoxContent.Icon = System.Windows.Forms.MessageBoxIcon.Warning
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, iomsgBoxContent)
    End Function

End Class
