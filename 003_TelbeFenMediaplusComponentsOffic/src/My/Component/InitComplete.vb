' Prepares the active Excel workbook when initialization completes. CreateComment writes a hidden
' note, whose text comes from resources, into every cell of each given range. ActiveCell activates
' each given worksheet in turn and selects a range on it. Both take pairs of a worksheet index and
' a range address. Both work on the application's active workbook rather than on the workbook
' argument. Any failure that is not already a WindowsApplicationException is wrapped in one with a
' method-specific error number, logged, traced and rethrown.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools

Namespace My.Component

    Friend NotInheritable Class InitComplete


#Region "Enums"

        ''' <summary>
        ''' Error numbers put into ErrorNumber on the wrapping exception, so a logged failure shows
        ''' which of the two methods raised it.
        ''' </summary>
        Private Enum enuExceptionNumber
            InitComplete_CreateComment_Error = 64510101
            InitComplete_ActiveCell_Error = 64510104
        End Enum

#End Region

        ''' <summary>
        ''' Ajoute le commentaire général, masqué, aux cellules indiquées
        ''' </summary>
        ''' <param name="resources">Resources conteneur des resources disponibles au sein du plugin</param>
        ''' <param name="commentCells">Collection de cellules à commenter</param>
        Friend Shared Sub CreateComment(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal workbook As Microsoft.Office.Interop.Excel.Workbook,
                                        ByVal commentCells As List(Of KeyValuePair(Of Integer, String)))
            ' Declared outside the Try so that the Finally block can clear it on both the success
            ' and the failure path.
            Dim range As Microsoft.Office.Interop.Excel.Range = Nothing

            TraceHelp.DebutTrace(GetType(InitComplete).Name, System.Reflection.MethodBase.GetCurrentMethod().Name)

            Try
                ' The workbook argument is overwritten here, so the notes always land in whatever
                ' workbook is active at call time.
                workbook = ApplicationManager.Application.ActiveWorkbook
                For Each item In commentCells
                    ' The Key is used as the worksheet's position in Worksheets and the Value as
                    ' an address on it; for example (2, "B2:C3") targets four cells on the second
                    ' sheet.
                    range = CType(workbook.Worksheets(item.Key), Microsoft.Office.Interop.Excel.Worksheet).Range(item.Value)
                    ' Enumerating a multi-cell Range yields its cells one by one, so every cell
                    ' gets its own note and not just the top-left one.
                    For Each itm As Microsoft.Office.Interop.Excel.Range In range
                        ' NoteText puts the note on the cell, which gives the Comment object that
                        ' the next line hides.
                        itm.NoteText(resources.GetStringValue("Comment_General"))
                        itm.Comment.Visible = False
                    Next
                Next

                TraceHelp.FinTrace(GetType(InitComplete).Name, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(GetType(InitComplete).Name, System.Reflection.MethodBase.GetCurrentMethod().Name)
                ' Rethrows as is, so an exception that already carries an error number keeps it
                ' and is not wrapped a second time.
                Throw
            Catch ex As Exception
                Dim exCode As WindowsApplicationException = New WindowsApplicationException(
                                    "Une erreur est survenue durant la vérification de l'existence de l'application sur le poste", ex)
                exCode.ErrorNumber = enuExceptionNumber.InitComplete_CreateComment_Error
                Trace.TraceError(String.Concat("Error : ", exCode.ToString()))
                TraceHelp.FinTrace(GetType(InitComplete).Name, System.Reflection.MethodBase.GetCurrentMethod().Name)
                Throw exCode
            Finally
                ' Only the local references are cleared; the caller's own workbook variable is
                ' unaffected because it was passed ByVal.
                workbook = Nothing
                range = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Active chaque feuille indiquée et y sélectionne la plage de cellules indiquée
        ''' </summary>
        ''' <param name="resources">Resources conteneur des resources disponibles au sein du plugin</param>
        ''' <param name="activeCells">Collection de cellules à rendre active</param>
        Friend Shared Sub ActiveCell(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal workbook As Microsoft.Office.Interop.Excel.Workbook,
                                    ByVal activeCells As List(Of KeyValuePair(Of Integer, String)))
            Dim workSheet As Microsoft.Office.Interop.Excel.Worksheet

            TraceHelp.DebutTrace(GetType(InitComplete).Name, System.Reflection.MethodBase.GetCurrentMethod().Name)

            Try
                workbook = ApplicationManager.Application.ActiveWorkbook
                For Each item In activeCells
                    workSheet = workbook.Worksheets(item.Key)
                    ' The sheet is activated before Select because Excel cannot select a range on
                    ' an inactive sheet; after the loop the last pair's sheet and range stay
                    ' active.
                    workSheet.Activate()
                    workSheet.Range(item.Value).Select()
                Next

                TraceHelp.FinTrace(GetType(InitComplete).Name, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(GetType(InitComplete).Name, System.Reflection.MethodBase.GetCurrentMethod().Name)
                Throw
            Catch ex As Exception
                Dim exCode As WindowsApplicationException = New WindowsApplicationException(
                                    "Une erreur est survenue durant la vérification de l'existence de l'application sur le poste", ex)
                exCode.ErrorNumber = enuExceptionNumber.InitComplete_ActiveCell_Error
                Trace.TraceError(String.Concat("Error : ", exCode.ToString()))
                TraceHelp.FinTrace(GetType(InitComplete).Name, System.Reflection.MethodBase.GetCurrentMethod().Name)
                Throw exCode
            Finally
                workbook = Nothing
            End Try
        End Sub
    End Class

End Namespace
