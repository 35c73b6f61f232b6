Imports System.Windows.Forms
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnitComponent
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop


Namespace My.Component

  ''' <summary>
  ''' Each check returns AllTestsSuccessful when it passes. On failure it returns either
  ''' ShowMessageAndStartPreTestAgain or ShowMessageAndWaitForManualAction, together with the
  ''' message to show. A WindowsApplicationException is rethrown as it is, and any other exception
  ''' is wrapped with this class's error number for that check.
  ''' </summary>
  Friend NotInheritable Class PreTest

    ''' <summary>
    ''' Members without a value take the previous value plus one, so PreTest_GetWorkBook_Error is
    ''' 64510126, PreTest_IsCommentOK_Error is 64510138 and the run from PreTest_IsChartOK_Error at
    ''' 64510146 ends with PreTest_HasMergedCell_Error at 64510160. Inserting or reordering a member
    ''' shifts every implicit number after it, and those numbers are what ErrorNumber carries out of
    ''' this class.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
      PreTest_CommonTasks_Error = 64510125
      PreTest_GetWorkBook_Error
      PreTest_IsWorkBookActive_Error
      PreTest_IsWorkBookHide_Error = 64510130
      PreTest_IsSheetNumberOK_Error = 64510134
      PreTest_IsSheetsNameOK_Error = 64510137
      PreTest_IsCommentOK_Error
      PreTest_IsInEditMode_Error
      PreTest_isThemeOK_Error
      PreTest_IsCaptionWindowCorrect_Error = 64510143
      PreTest_IsChartOK_Error = 64510146
      PreTest_All4SeriesOK_Error
      PreTest_All5SeriesOK_Error
      PreTest_IsShapeOK_Error
      PreTest_IsListObjectsNumberOk_Error
      PreTest_CountFilterOk_Error
      PreTest_IsSheetActive_Error
      PreTest_IsPivotTableNumberOK_Error
      PreTest_IsShared_Error
      PreTest_IsValidCell_Error
      PreTest_IsEmptyCell_Error
      PreTest_HasModifiedCells_Error
      PreTest_valueZeroInCells_Error
      PreTest_TypeCellsOk_Error
      PreTest_HasMergedCell_Error
    End Enum


    ''' <summary>
    ''' Cette fonction effectue quelques taches communes aux pré-tests
    ''' </summary>
    ''' <param name="resources"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function CommonTasks(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      ' Declare function-specific variables msgBoxContent
      Dim msgBoxContent As TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent = Nothing

      ' Every exit path, returns and throws alike, calls FinTrace once to close this DebutTrace,
      ' with a tag naming the outcome. A new return needs its own FinTrace.
      TraceHelp.DebutTrace("PreTest", "CommonTasks")

      Try

        Select Case ApplicationManager.IsApplicationAlive
          ' A busy application waits for the user instead of restarting, because the user has to
          ' finish the current action before the pre-test can run.
          Case ApplicationManager.ApplicationSate.IsBusy

            ' Instance of MessageBoxContent class
            msgBoxContent = New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

            ' Content of the MessageBox
            msgBoxContent.Message = resources.GetStringValue("General_Message_AL") ' SWF - PreventDialogBox
            msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
            msgBoxContent.Buttons = MessageBoxButtons.OK
            msgBoxContent.Icon = MessageBoxIcon.Exclamation

            TraceHelp.FinTrace("PreTest", "CommonTasks", "ShowDialogAndWaitForManualAction")

            ' ReadyState
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndWaitForManualAction, msgBoxContent)

          ' An application that is not running restarts the pre-test after the message is shown.
          Case ApplicationManager.ApplicationSate.IsNotAlive

            ' Instance of MessageBoxContent class
            msgBoxContent = New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

            ' Content of the MessageBox
            msgBoxContent.Message = resources.GetStringValue("General_Message_AM") ' SWF - PreventDialogBox
            msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
            msgBoxContent.Buttons = MessageBoxButtons.OK
            msgBoxContent.Icon = MessageBoxIcon.Exclamation

            TraceHelp.FinTrace("PreTest", "CommonTasks", "ShowDialogAndStartAgain")

            ' ReadyState
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)

          Case ApplicationManager.ApplicationSate.Ok

            TraceHelp.FinTrace("PreTest", "CommonTasks", "Ok")

            ' ReadyState
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        End Select

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "CommonTasks")

        ' Throw with no argument rethrows the exception with its stack trace intact. An exception
        ' already wrapped by a helper keeps its own ErrorNumber instead of being wrapped again.
        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction CommonTasks du PreTest", ex)
        ' The original exception is kept as the inner exception, and ErrorNumber tells callers
        ' which check failed.
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_CommonTasks_Error
        Trace.TraceError("Error : " & WappEx.ToString)

        ' Write trace
        TraceHelp.FinTrace("PreTest", "CommonTasks")

        ' Throw exception
        Throw WappEx

      End Try

    End Function ' CommonTasks


    ''' <summary>
    ''' Renvoi le workbook ouvert depuis son nom si non trouve True
    ''' </summary>
    ''' <param name="workbook"></param>
    ''' <param name="WorkbookName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetWorkBook(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager, ByRef workbook As Microsoft.Office.Interop.Excel.Workbook, ByVal workBookName As String, ByVal path As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Dim msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

      TraceHelp.DebutTrace("PreTest", "GetWorkBook")

      Try
        Dim objApplication As Microsoft.Office.Interop.Excel.Application = ApplicationManager.Application

        ' Search the workbook
        For Each workbook In objApplication.Workbooks
          ' Both sides go through path.encodePath and are lowered, so the match ignores case. Only
          ' the open workbook's FullName passes through path.formatLocalSkyDrivePath first, so
          ' workBookName must already be in the form that call produces.
          If path.encodePath(path.formatLocalSkyDrivePath(workbook.FullName, resources, "")).ToLower() = path.encodePath(workBookName).ToLower() Then
            Exit For
          End If
          ' A non-matching pass clears the loop variable, and Exit For skips this line. After the
          ' loop, workbook therefore holds the matching workbook, or Nothing when every open
          ' workbook was compared and none matched. Because workbook is ByRef, the caller receives
          ' that result.
          workbook = Nothing
        Next

        ' A workbook that is not found restarts the pre-test, so the check runs again once the
        ' user has opened the workbook.
        If workbook Is Nothing Then
          ' Message
          msgBoxContent.Message = resources.GetStringValue("General_Message_C") ' Le classeur sujet doit être ouvert. SWF - PreventDialogBox
          msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
          msgBoxContent.Buttons = MessageBoxButtons.OK
          msgBoxContent.Icon = MessageBoxIcon.Exclamation

          TraceHelp.FinTrace("PreTest", "GetWorkBook", "ShowDialogAndStartAgain")

          Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
        End If

        objApplication = Nothing

        TraceHelp.FinTrace("PreTest", "GetWorkBook", "Ok")

        ' ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "GetWorkBook")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction GetWorkBook du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_GetWorkBook_Error
        Trace.TraceError("Error : " & WappEx.ToString)

        ' Write trace
        TraceHelp.FinTrace("PreTest", "GetWorkBook")

        ' Throw exception
        Throw WappEx

      End Try

    End Function ' GetWorkBook()

    ''' <summary>
    '''   Vérifie si le classeur est actif
    ''' </summary>
    ''' <param name="workbook"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function IsWorkBookActive(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal workbook As Microsoft.Office.Interop.Excel.Workbook) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Dim msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

      TraceHelp.DebutTrace("PreTest", "IsWorkBookActive")

      ' A workbook that is open but not the active one needs the user to switch to it, so this
      ' waits for manual action rather than restarting. workbook must not be Nothing; otherwise
      ' the call throws and is reported with the IsWorkBookActive error number.
      Try
        ' Check that the operation target is the active workbook
        If Not workbook.Equals(ApplicationManager.Application.ActiveWorkbook) Then

          ' Inform the user that the active Workbook is not the target of the operation.
          msgBoxContent.Message = resources.GetStringValue("General_Message_A") ' Vous devez rendre ce classeur actif. SWF - PreventDialogBox
          msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
          msgBoxContent.Buttons = MessageBoxButtons.OK
          msgBoxContent.Icon = MessageBoxIcon.Exclamation

          TraceHelp.FinTrace("PreTest", "IsWorkBookActive", "ShowDialogAndWaitForManualAction")

          Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndWaitForManualAction, msgBoxContent)
        End If

        TraceHelp.FinTrace("PreTest", "IsWorkBookActive", "OK")

        ' ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsWorkBookActive")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction IsWorkBookActive du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_IsWorkBookActive_Error
        Trace.TraceError("Error : " & WappEx.ToString)

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsWorkBookActive")

        ' Throw exception
        Throw WappEx

      End Try

    End Function ' IsWorkBookActive()

    ''' <summary>
    '''     Vérifie si le classeur est visible
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function IsWorkBookHide(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, Optional ByVal nameWorkbook As String = "") As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Dim msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
      Dim common As New TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.Common()
      TraceHelp.DebutTrace("PreTest", "IsWorkBookHide")

      Try

        ' A hidden workbook window restarts the pre-test after the message is shown.
        If common.IsHiddenWindow(nameWorkbook) Then

          ' Inform the user that the workbook window is hidden.
          msgBoxContent.Message = resources.GetStringValue("General_Message_D") ' Attention tel que défini, ce fichier restreint beaucoup l’utilisation de votre classeur. SWF - PreventDialogBox
          msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
          msgBoxContent.Buttons = MessageBoxButtons.OK
          msgBoxContent.Icon = MessageBoxIcon.Exclamation

          TraceHelp.FinTrace("PreTest", "IsWorkBookHide", "ShowDialogAndStartAgain")

          Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
        End If

        TraceHelp.FinTrace("PreTest", "IsWorkBookHide", "Ok")

        ' ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsWorkBookHide")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction IsWorkBookHide du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_IsWorkBookHide_Error

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsWorkBookHide")

        ' Throw exception
        Throw WappEx

      End Try

    End Function

    ''' <summary>
    ''' Vérifie que le nombre de classeur dans le workbook est OK 
    ''' </summary>
    ''' <param name="resources"></param>
    ''' <param name="workbook"></param>
    ''' <param name="countSheet"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function IsSheetNumberOK(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal workbook As Microsoft.Office.Interop.Excel.Workbook, Optional ByVal countSheet As Integer = 0) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Dim msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

      TraceHelp.DebutTrace("PreTest", "IsSheetNumberOK")

      ' The count must match exactly, so both fewer and more sheets fail, and Sheets includes
      ' chart sheets. Callers must pass the expected count: with the default of 0 the check fails
      ' for every workbook, since a workbook always holds at least one sheet.
      Try

        ' Check that the workbook contains exactly x sheets
        If workbook.Sheets.Count <> countSheet Then

          ' Message
          msgBoxContent.Message = resources.GetStringValue("General_Message_B") ' Attention tel que défini, ce fichier restreint beaucoup l’utilisation de votre classeur. SWF - PreventDialogBox
          msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
          msgBoxContent.Buttons = MessageBoxButtons.OK
          msgBoxContent.Icon = MessageBoxIcon.Exclamation

          TraceHelp.FinTrace("PreTest", "IsSheetNumberOK", "ShowDialogAndStartAgain")

          Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
        End If

        TraceHelp.FinTrace("PreTest", "IsSheetNumberOK", "Ok")

        ' ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsSheetNumberOK")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction IsSheetNumberOK du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_IsSheetNumberOK_Error
        Trace.TraceError("Error : " & WappEx.ToString)

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsSheetNumberOK")

        ' Throw exception
        Throw WappEx

      End Try

    End Function ' IsSheetNumberOK

    ''' <summary>
    ''' Vérifie que tous les noms des classeurs sont OK
    ''' </summary>
    ''' <param name="resources"></param>
    ''' <param name="workbook"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function IsSheetsNameOK(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal workbook As Microsoft.Office.Interop.Excel.Workbook, ByVal sheetsNames As List(Of String)) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Dim msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

      TraceHelp.DebutTrace("PreTest", "IsSheetsNameOK")

      Try

        ' Check that the name of the sheets are those required by the
        ' review publisher
        For counter As Integer = 0 To workbook.Sheets.Count - 1
          ' sheetsNames is read by position, where list index 0 is sheet 1 because Excel
          ' collections start at 1. It must hold at least one name per sheet; names beyond the
          ' sheet count are never checked. Names match ignoring case. Every sheet must be a
          ' worksheet, otherwise the cast throws and the failure is reported with the
          ' IsSheetsNameOK error number.
          If Not CType(workbook.Sheets(counter + 1), Microsoft.Office.Interop.Excel.Worksheet).Name.ToLower() = sheetsNames.Item(counter).ToLower() Then
            ' Display a message to inform the user that the workbook contains an unexpected sheet.
            With msgBoxContent
              ' A workbook with a single sheet gets the singular message, and one with several
              ' sheets gets the plural one.
              If workbook.Sheets.Count = 1 Then
                .Message = resources.GetStringValue("General_Message_P")  ' La correspondance de l'onglet avec le titre de votre classeur permet d’identifier rapidement la provenance du fichier après un téléchargement. SWF - PreventDialogBox
              Else
                .Message = resources.GetStringValue("General_Message_O")  ' La correspondance des onglets avec le titre de votre classeur permet d’identifier rapidement la provenance du fichier après un téléchargement. SWF - PreventDialogBox
              End If

              .Title = resources.GetStringValue("MessageBox_Title_Warning")
              .Buttons = MessageBoxButtons.OK
              .Icon = MessageBoxIcon.Exclamation
            End With

            TraceHelp.FinTrace("PreTest", "IsSheetsNameOK", "ShowDialogAndStartAgain")

            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
          End If
        Next

        TraceHelp.FinTrace("PreTest", "IsSheetsNameOK", "Ok")

        ' ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsSheetsNameOK")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction IsSheetsNameOK du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_IsSheetsNameOK_Error

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsSheetsNameOK")

        ' Throw exception
        Throw WappEx

      Finally

      End Try

    End Function ' IsSheetsNameOK

    ''' <summary>
    '''   Vérifie que les commentaires demandés sont ajoutés
    ''' </summary>
    ''' <param name="resources"></param>
    ''' <param name="workbook"></param>
    ''' <param name="commentCells"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function IsCommentOK(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal workbook As Microsoft.Office.Interop.Excel.Workbook, ByVal commentCells As List(Of KeyValuePair(Of Integer, String))) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Dim msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

      TraceHelp.DebutTrace("PreTest", "IsCommentOK")

      Try

        ' Check that the User has added a Comment in these cells
        For Each getComment In commentCells
          ' Key indexes workbook.Worksheets, which skips chart sheets, while the single-cell
          ' overload below indexes workbook.Sheets. The same number can therefore point to
          ' different sheets in the two overloads. The note text must equal the Comment_General
          ' resource exactly, with case taken into account. An empty list passes.
          If CType(workbook.Worksheets(getComment.Key), Microsoft.Office.Interop.Excel.Worksheet).Range(getComment.Value).NoteText() <> resources.GetStringValue("Comment_General") Then

            ' Message
            msgBoxContent.Message = resources.GetStringValue("General_Message_D") ' Attention tel que défini, ce fichier restreint beaucoup l’utilisation de votre classeur. SWF - PreventDialogBox
            msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
            msgBoxContent.Buttons = MessageBoxButtons.OK
            msgBoxContent.Icon = MessageBoxIcon.Exclamation

            TraceHelp.FinTrace("PreTest", "IsCommentOK", "ShowDialogAndStartAgain")

            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
          End If
        Next

        TraceHelp.FinTrace("PreTest", "IsCommentOK", "Ok")

        ' ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsCommentOK")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction IsCommentOK du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_IsCommentOK_Error
        Trace.TraceError("Error : " & WappEx.ToString)

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsCommentOK")

        ' Throw exception
        Throw WappEx

      Finally

      End Try

    End Function ' IsCommentOK

    ''' <summary>
    '''   Vérifie que les commentaires demandés sont ajoutés
    ''' </summary>
    ''' <param name="resources"></param>
    ''' <param name="workbook"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function IsCommentOK(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal workbook As Microsoft.Office.Interop.Excel.Workbook, ByVal NumSheet As Integer, ByVal RefCell As String) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Dim msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

      TraceHelp.DebutTrace("PreTest", "IsCommentOK")

      ' NumSheet counts every sheet, chart sheets included, because it indexes workbook.Sheets.
      ' Both overloads report the same PreTest_IsCommentOK_Error number.
      Try

        ' Check that the User has added a Comment in these cells
        If CType(workbook.Sheets(NumSheet), Microsoft.Office.Interop.Excel.Worksheet).Range(RefCell).NoteText() <> resources.GetStringValue("Comment_General") Then ' SWF - Translation with filename can be different from comment text
          ' Message
          msgBoxContent.Message = resources.GetStringValue("General_Message_D") ' Attention tel que défini, ce fichier restreint beaucoup l’utilisation de votre classeur. SWF - PreventDialogBox
          msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
          msgBoxContent.Buttons = MessageBoxButtons.OK
          msgBoxContent.Icon = MessageBoxIcon.Exclamation

          TraceHelp.FinTrace("PreTest", "IsCommentOK", "ShowDialogAndStartAgain")

          Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
        End If

        TraceHelp.FinTrace("PreTest", "IsCommentOK", "Ok")

        ' ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsCommentOK")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction IsCommentOK-204205 du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_IsCommentOK_Error
        Trace.TraceError("Error : " & WappEx.ToString)

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsCommentOK")

        ' Throw exception
        Throw WappEx

      Finally

      End Try

    End Function ' IsCommentOK-204205

    ''' <summary>
    '''   Vérifie si l'action correcteurs ne sont pas en cours d'édition
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function IsInEditMode(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Dim missing As Object = Type.Missing

      Dim commandBarControl As CommandBarControl = Nothing
      Dim msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

      TraceHelp.DebutTrace("PreTest", "IsInEditMode")

      Try

        ' Type.Missing fills the optional arguments of FindControl, and the final True makes the
        ' search include controls nested in sub-menus.
        commandBarControl = ApplicationManager.Application.CommandBars("Worksheet Menu Bar").FindControl(1, 18, missing, missing, True) ' SWF - uppercase and lowercase can be different
        ' A control that is not found passes. Only a control that exists and is disabled blocks
        ' the run, and it leads to the same wait-for-user state and General_Message_AL text as a
        ' busy application in CommonTasks.
        If commandBarControl IsNot Nothing AndAlso commandBarControl.Enabled = False Then
          msgBoxContent = New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
          msgBoxContent.Message = resources.GetStringValue("General_Message_AL")
          msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
          msgBoxContent.Buttons = MessageBoxButtons.OK
          msgBoxContent.Icon = MessageBoxIcon.Exclamation

          TraceHelp.FinTrace("PreTest", "IsInEditMode", "ShowDialogAndWaitForManualAction")

          Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndWaitForManualAction, msgBoxContent)
        End If

        TraceHelp.FinTrace("PreTest", "IsInEditMode", "Ok")

        ' ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsInEditMode")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction IsInEditMode du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_IsInEditMode_Error
        Trace.TraceError("Error : " & WappEx.ToString)

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsInEditMode")

        ' Throw exception
        Throw WappEx

      Finally

        ' Finally runs on every exit, the early return included, so the control reference is
        ' always released here.
        commandBarControl = Nothing

      End Try

    End Function ' IsInEditMode

    ''' <summary>
    '''   Vérifie que le thème est OK
    ''' </summary>
    ''' <param name="theme"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function isThemeOK(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal theme As Microsoft.Office.Core.OfficeTheme) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Dim thème As New TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.OfficeTheme

      Dim msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

      TraceHelp.DebutTrace("PreTest", "isThemeOK")

      Try

        ' thème is the Tools.OfficeTheme helper and theme is the Office Core parameter. VB names
        ' ignore case but not accents, so renaming the local to Theme would clash with the
        ' parameter.
        If Not thème.isThemeOK(theme) Then

          ' Inform the user that the document does not match the expected.
          ' Message
          msgBoxContent = New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
          msgBoxContent.Message = resources.GetStringValue("General_Message_D")
          msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
          msgBoxContent.Buttons = MessageBoxButtons.OK
          msgBoxContent.Icon = MessageBoxIcon.Exclamation

          TraceHelp.FinTrace("PreTest", "isThemeOK", "ShowDialogAndStartAgain")

          Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
        End If

        TraceHelp.FinTrace("PreTest", "isThemeOK", "Ok")

        ' ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "isThemeOK")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction isThemeOK du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_isThemeOK_Error
        Trace.TraceError("Error : " & WappEx.ToString)

        ' Write trace
        TraceHelp.FinTrace("PreTest", "isThemeOK")

        ' Throw exception
        Throw WappEx

      End Try

    End Function ' isThemeOK

    ''' <summary>
    '''   Vérifie que le titre du classeur est correct
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function IsCaptionWindowCorrect(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As AssignedUnit.ReadyState

      Dim msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

      TraceHelp.DebutTrace("PreTest", "IsCaptionWindowCorrect")

      ' The check reads the active window and the active workbook, not a workbook passed in, so it
      ' tests the target workbook only when IsWorkBookActive has already passed. It fails when the
      ' caption contains the workbook Name immediately followed by the NewWindow_Separator
      ' resource text. String.IndexOf(String) is case-sensitive, so a caption that differs only in
      ' case passes.
      Try
        ' SWF - uppercase and lowercase can be different
        If ApplicationManager.Application.ActiveWindow.Caption.ToString.IndexOf(ApplicationManager.Application.ActiveWorkbook.Name & resources.GetStringValue("NewWindow_Separator")) > -1 Then
          ' Inform the user that the window caption is not as expected.
          ' Message
          msgBoxContent.Message = resources.GetStringValue("General_Message_D") ' Attention tel que défini, ce fichier restreint beaucoup l’utilisation de votre classeur. SWF - PreventDialogBox
          msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
          msgBoxContent.Buttons = MessageBoxButtons.OK
          msgBoxContent.Icon = MessageBoxIcon.Exclamation

          TraceHelp.FinTrace("PreTest", "IsCaptionWindowCorrect", "ShowDialogAndStartAgain")

          Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
        End If

        TraceHelp.FinTrace("PreTest", "IsCaptionWindowCorrect", "Ok")

        ' ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsCaptionWindowCorrect")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction IsCaptionWindowCorrect du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_IsCaptionWindowCorrect_Error
        Trace.TraceError("Error : " & WappEx.ToString)

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsCaptionWindowCorrect")

        ' Throw exception
        Throw WappEx

      End Try

    End Function

    ''' <summary>
    '''   Vérifie le bon format du graphe
    ''' </summary>
    ''' <param name="resources"></param>
    ''' <param name="workbook"></param>
    ''' <param name="numSheet"></param>
    ''' <param name="chart"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function IsChartOK(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal workbook As Microsoft.Office.Interop.Excel.Workbook, ByVal numSheet As Integer, ByRef chart As Microsoft.Office.Interop.Excel.Chart) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Dim msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

      Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

      TraceHelp.DebutTrace("PreTest", "IsChartOK")

      Try

        ' The sheet must be a worksheet; a chart sheet at numSheet makes this cast throw, and the
        ' failure is reported with the IsChartOK error number.
        sheet = CType(workbook.Sheets(numSheet), Microsoft.Office.Interop.Excel.Worksheet)

        ' Check that the sheet contains an affected chart
        If CType(sheet.ChartObjects(), Microsoft.Office.Interop.Excel.ChartObjects).Count <> 1 Then

          msgBoxContent.Message = resources.GetStringValue("General_Message_G")
          msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
          msgBoxContent.Buttons = MessageBoxButtons.OK
          msgBoxContent.Icon = MessageBoxIcon.Exclamation

          TraceHelp.FinTrace("PreTest", "IsChartOK", "ShowDialogAndStartAgain")

          Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
        End If

        ' chart is ByRef and is set only after exactly one chart object has been found. On the
        ' General_Message_G failure the caller's chart is left unchanged. On the General_Message_J
        ' failure below, it has already been set to the chart that failed the type test.
        chart = CType(CType(sheet.ChartObjects(), Microsoft.Office.Interop.Excel.ChartObjects).Item(1), Microsoft.Office.Interop.Excel.ChartObject).Chart

        ' Check that it's an histogram
        If chart.ChartType <> Microsoft.Office.Interop.Excel.XlChartType.xlColumnClustered Then
          msgBoxContent.Message = resources.GetStringValue("General_Message_J")
          msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
          msgBoxContent.Buttons = MessageBoxButtons.OK
          msgBoxContent.Icon = MessageBoxIcon.Exclamation

          TraceHelp.FinTrace("PreTest", "IsChartOK", "ShowDialogAndStartAgain")

          Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
        End If

        TraceHelp.FinTrace("PreTest", "IsChartOK", "Ok")

        ' ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsChartOK")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction IsChartOK du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_IsChartOK_Error
        Trace.TraceError("Error : " & WappEx.ToString)

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsChartOK")

        ' Throw exception
        Throw WappEx

      Finally

        sheet = Nothing

      End Try

    End Function ' IsChartOK

    ''' <summary>
    '''   Vérifie si l'affectation des 4 séries est OK
    ''' </summary>
    ''' <param name="resources"></param>
    ''' <param name="workbook"></param>
    ''' <param name="NumSheet"></param>
    ''' <param name="chart"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function All4SeriesOK(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal workbook As Microsoft.Office.Interop.Excel.Workbook, ByVal NumSheet As Integer, ByVal chart As Microsoft.Office.Interop.Excel.Chart) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Dim msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

      Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

      Dim serie1, serie2, serie3, serie4 As Microsoft.Office.Interop.Excel.Series

      TraceHelp.DebutTrace("PreTest", "All4SeriesOK")

      Try

        ' Check that the number of series affected to the new histogram is equal to 4
        If CType(chart.SeriesCollection(), Microsoft.Office.Interop.Excel.SeriesCollection).Count <> 4 Then
          msgBoxContent.Message = resources.GetStringValue("General_Message_D")
          msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
          msgBoxContent.Buttons = MessageBoxButtons.OK
          msgBoxContent.Icon = MessageBoxIcon.Exclamation

          TraceHelp.FinTrace("PreTest", "All4SeriesOK", "ShowDialogAndStartAgain")

          Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
        End If

        ' Indices 1 to 4 exist here only because the count check above returned first otherwise.
        ' The formulas compared below must match exactly. For a sheet named Sheet A, series 1 must
        ' read =SERIES('Sheet A'!$G$4,'Sheet A'!$H$3:$K$3,'Sheet A'!$H$4:$K$4,1): the name comes
        ' from G, the categories from H3:K3 shared by all series, the values from the same row in
        ' H:K, and the last argument is the plot order.
        serie1 = CType(chart.SeriesCollection(1), Microsoft.Office.Interop.Excel.Series)
        serie2 = CType(chart.SeriesCollection(2), Microsoft.Office.Interop.Excel.Series)
        serie3 = CType(chart.SeriesCollection(3), Microsoft.Office.Interop.Excel.Series)
        serie4 = CType(chart.SeriesCollection(4), Microsoft.Office.Interop.Excel.Series)

        ' Check formulas of each series of the 4 series
        sheet = CType(workbook.Sheets(NumSheet), Microsoft.Office.Interop.Excel.Worksheet)

        ' Check that the series correspond to the lines 4,5,6,7 (first column containing the numbers of lines 4,5,6,7)
        If serie1.Formula.ToString() <> "=SERIES('" & sheet.Name & "'!$G$4,'" & sheet.Name & "'!$H$3:$K$3,'" & sheet.Name & "'!$H$4:$K$4,1)" Or _
          serie2.Formula.ToString() <> "=SERIES('" & sheet.Name & "'!$G$5,'" & sheet.Name & "'!$H$3:$K$3,'" & sheet.Name & "'!$H$5:$K$5,2)" Or _
          serie3.Formula.ToString() <> "=SERIES('" & sheet.Name & "'!$G$6,'" & sheet.Name & "'!$H$3:$K$3,'" & sheet.Name & "'!$H$6:$K$6,3)" Or _
          serie4.Formula.ToString() <> "=SERIES('" & sheet.Name & "'!$G$7,'" & sheet.Name & "'!$H$3:$K$3,'" & sheet.Name & "'!$H$7:$K$7,4)" Then

          msgBoxContent.Message = resources.GetStringValue("General_Message_D")
          msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
          msgBoxContent.Buttons = MessageBoxButtons.OK
          msgBoxContent.Icon = MessageBoxIcon.Exclamation

          TraceHelp.FinTrace("PreTest", "All4SeriesOK", "ShowDialogAndStartAgain")

          Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
        End If

        TraceHelp.FinTrace("PreTest", "All4SeriesOK", "Ok")

        ' ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "All4SeriesOK")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction All4SeriesOK du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_All4SeriesOK_Error
        Trace.TraceError("Error : " & WappEx.ToString)

        ' Write trace
        TraceHelp.FinTrace("PreTest", "All4SeriesOK")

        ' Throw exception
        Throw WappEx

      Finally

        sheet = Nothing
        serie2 = Nothing
        serie3 = Nothing
        serie4 = Nothing
        ' chart is received ByVal here, so clearing it drops only this method's reference. The
        ' caller's variable still holds the chart.
        chart = Nothing

      End Try

    End Function ' All4SeriesOK

    ''' <summary>
    '''   Vérifie si l'affectation des 5 séries est OK
    ''' </summary>
    ''' <param name="resources"></param>
    ''' <param name="workbook"></param>
    ''' <param name="NumSheet"></param>
    ''' <param name="chart"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function All5SeriesOK(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal workbook As Microsoft.Office.Interop.Excel.Workbook, ByVal NumSheet As Integer, ByVal chart As Microsoft.Office.Interop.Excel.Chart) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Dim msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

      Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

      Dim serie1, serie2, serie3, serie4, serie5 As Microsoft.Office.Interop.Excel.Series

      TraceHelp.DebutTrace("PreTest", "All5SeriesOK")

      ' A single chart group is required before the series are counted. A second chart type in the
      ' chart adds a group, and so does a second axis, and either one fails here even when five
      ' series exist.
      Try

        ' Check that the chart contains only one chart group
        If CType(chart.ChartGroups(), Microsoft.Office.Interop.Excel.ChartGroups).Count <> 1 Then
          msgBoxContent.Message = resources.GetStringValue("General_Message_D")
          msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
          msgBoxContent.Buttons = MessageBoxButtons.OK
          msgBoxContent.Icon = MessageBoxIcon.Exclamation

          TraceHelp.FinTrace("PreTest", "All5SeriesOK", "ShowDialogAndStartAgain")

          Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
        End If

        ' Check that the number of series affected to the new histogram is equal to 5
        If CType(chart.SeriesCollection(), Microsoft.Office.Interop.Excel.SeriesCollection).Count <> 5 Then
          msgBoxContent.Message = resources.GetStringValue("General_Message_D")
          msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
          msgBoxContent.Buttons = MessageBoxButtons.OK
          msgBoxContent.Icon = MessageBoxIcon.Exclamation

          TraceHelp.FinTrace("PreTest", "All5SeriesOK", "ShowDialogAndStartAgain")

          Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
        End If

        ' The five formulas below follow the pattern described for All4SeriesOK, one row each from
        ' 4 to 8. Series 5 must read =SERIES('Sheet A'!$G$8,'Sheet A'!$H$3:$K$3,'Sheet
        ' A'!$H$8:$K$8,5) for a sheet named Sheet A. Indices 1 to 5 are read only after the count
        ' check.
        sheet = CType(workbook.Sheets(NumSheet), Microsoft.Office.Interop.Excel.Worksheet)

        serie1 = CType(chart.SeriesCollection(1), Microsoft.Office.Interop.Excel.Series)
        serie2 = CType(chart.SeriesCollection(2), Microsoft.Office.Interop.Excel.Series)
        serie3 = CType(chart.SeriesCollection(3), Microsoft.Office.Interop.Excel.Series)
        serie4 = CType(chart.SeriesCollection(4), Microsoft.Office.Interop.Excel.Series)
        serie5 = CType(chart.SeriesCollection(5), Microsoft.Office.Interop.Excel.Series)

        ' Check that the series correspond to the lines 4,5,6,7,8 (first column containing the numbers of lines 4,5,6,7,8)
        If serie1.Formula.ToString() <> "=SERIES('" & sheet.Name & "'!$G$4,'" & sheet.Name & "'!$H$3:$K$3,'" & sheet.Name & "'!$H$4:$K$4,1)" Or _
                serie2.Formula.ToString() <> "=SERIES('" & sheet.Name & "'!$G$5,'" & sheet.Name & "'!$H$3:$K$3,'" & sheet.Name & "'!$H$5:$K$5,2)" Or _
                serie3.Formula.ToString() <> "=SERIES('" & sheet.Name & "'!$G$6,'" & sheet.Name & "'!$H$3:$K$3,'" & sheet.Name & "'!$H$6:$K$6,3)" Or _
                serie4.Formula.ToString() <> "=SERIES('" & sheet.Name & "'!$G$7,'" & sheet.Name & "'!$H$3:$K$3,'" & sheet.Name & "'!$H$7:$K$7,4)" Or _
                serie5.Formula.ToString() <> "=SERIES('" & sheet.Name & "'!$G$8,'" & sheet.Name & "'!$H$3:$K$3,'" & sheet.Name & "'!$H$8:$K$8,5)" Then

          msgBoxContent.Message = resources.GetStringValue("General_Message_D")
          msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
          msgBoxContent.Buttons = MessageBoxButtons.OK
          msgBoxContent.Icon = MessageBoxIcon.Exclamation

          TraceHelp.FinTrace("PreTest", "All5SeriesOK", "ShowDialogAndStartAgain")

          Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
        End If

        TraceHelp.FinTrace("PreTest", "All5SeriesOK", "Ok")

        ' ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "All5SeriesOK")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction All5SeriesOK du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_All5SeriesOK_Error
        Trace.TraceError("Error : " & WappEx.ToString)

        ' Write trace
        TraceHelp.FinTrace("PreTest", "All5SeriesOK")

        ' Throw exception
        Throw WappEx

      Finally

        serie2 = Nothing
        serie3 = Nothing
        serie4 = Nothing
        serie5 = Nothing

      End Try

    End Function ' All5SeriesOK

    ''' <summary>
    ''' Vérifie si les shape demandées sont présentes.
    ''' </summary>
    ''' <param name="NumSheet"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function IsShapeOK(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal workbook As Microsoft.Office.Interop.Excel.Workbook, ByVal NumSheet As Integer, ByVal listShape As List(Of KeyValuePair(Of String, MsoShapeType))) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Dim msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

      Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
      Dim shape As Microsoft.Office.Interop.Excel.Shape = Nothing
      Dim boolShapeIsOk As Boolean = False

      TraceHelp.DebutTrace("PreTest", "IsShapeOK")

      Try

        sheet = CType(workbook.Sheets(NumSheet), Microsoft.Office.Interop.Excel.Worksheet)

        ' Check that necessary Shapes are in the Worksheet
        For Each shapeToFind In listShape
          ' A shape matches only when both its Type and its Name agree, with the name compared
          ' ignoring case. Shapes on the sheet that are not in listShape are allowed. A sheet
          ' without shapes fails on the first expected shape, and an empty listShape passes.
          For counter As Integer = 1 To sheet.Shapes.Count
            shape = sheet.Shapes.Item(counter)
            If shape.Type = shapeToFind.Value AndAlso shape.Name.ToString().ToLower() = shapeToFind.Key.ToLower() Then
              boolShapeIsOk = True
              Exit For
            End If
          Next

          If boolShapeIsOk = False Then
            msgBoxContent.Message = resources.GetStringValue("General_Message_D") ' Attention tel que défini, ce fichier restreint beaucoup l’utilisation de votre classeur. SWF - PreventDialogBox
            msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
            msgBoxContent.Buttons = MessageBoxButtons.OK
            msgBoxContent.Icon = MessageBoxIcon.Exclamation

            TraceHelp.FinTrace("PreTest", "IsShapeOK", "ShowDialogAndStartAgain")

            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
          End If

          ' The flag must be reset before the next expected shape is searched. Without this, one
          ' shape found earlier would let every later expected shape pass even when it is missing
          ' from the sheet.
          boolShapeIsOk = False
        Next

        TraceHelp.FinTrace("PreTest", "IsShapeOK", "Ok")

        ' ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsShapeOK")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction IsShapeOK du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_IsShapeOK_Error
        Trace.TraceError("Error : " & WappEx.ToString)

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsShapeOK")

        ' Throw exception
        Throw WappEx

      Finally

        sheet = Nothing
        shape = Nothing

      End Try

    End Function ' IsShapeOK

    ''' <summary>
    '''   Vérifie s'il n'y a pas plus d'un Excel.ListObject dans le classeur
    ''' </summary>
    ''' <param name="sheet"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function IsListObjectsNumberOk(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Dim msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

      TraceHelp.DebutTrace("PreTest", "IsListObjectsNumberOk")

      ' Exactly one table is required: a sheet with no table fails as well as one with several.
      Try

        ' Check that there is exactly 1 ListObject in the sheet
        If sheet.ListObjects.Count <> 1 Then

          ' Inform the user that an ListObject is missing in the sheet.
          msgBoxContent.Message = resources.GetStringValue("General_Message_D") ' Attention tel que défini, ce fichier restreint beaucoup l’utilisation de votre classeur. SWF - PreventDialogBox
          msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
          msgBoxContent.Buttons = MessageBoxButtons.OK
          msgBoxContent.Icon = MessageBoxIcon.Exclamation

          TraceHelp.FinTrace("PreTest", "IsListObjectsNumberOk", "ShowDialogAndStartAgain")

          Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
        End If

        TraceHelp.FinTrace("PreTest", "IsListObjectsNumberOk", "Ok")

        ' ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsListObjectsNumberOk")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction IsListObjectsNumberOk du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_IsListObjectsNumberOk_Error
        Trace.TraceError("Error : " & WappEx.ToString)

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsListObjectsNumberOk")

        ' Throw exception
        Throw WappEx

      End Try

    End Function ' IsListObjectsNumberOk

    ''' <summary>
    '''   Vérifie s'il y a bien x filtres réalisés sur l'ListObject
    ''' </summary>
    ''' <param name="sheet"></param>
    ''' <param name="countFilter"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function CountFilterOk(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, _
        ByVal countFilter As Integer) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Dim msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
      Dim strMessage As String = String.Empty

      TraceHelp.DebutTrace("PreTest", "CountFilterOk")

      ' The sheet must contain at least one table, so IsListObjectsNumberOk should pass first;
      ' otherwise Item(1) throws and the failure is reported with the CountFilterOk error number.
      ' A table with no AutoFilter passes whatever countFilter is. Otherwise Filters.Count must
      ' equal countFilter exactly.
      Try

        ' Check that the number of filters created is correct
        If (sheet.ListObjects.Item(1).AutoFilter IsNot Nothing) AndAlso _
            (sheet.ListObjects.Item(1).AutoFilter.Filters.Count <> countFilter) Then
          ' Inform the user that a not autorized filter has been created.
          msgBoxContent.Message = resources.GetStringValue("General_Message_D") ' Attention tel que défini, ce fichier restreint beaucoup l’utilisation de votre classeur. SWF - PreventDialogBox
          msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
          msgBoxContent.Buttons = MessageBoxButtons.OK
          msgBoxContent.Icon = MessageBoxIcon.Exclamation

          TraceHelp.FinTrace("PreTest", "CountFilterOk", "ShowDialogAndStartAgain")

          Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
        End If

        TraceHelp.FinTrace("PreTest", "CountFilterOk", "Ok")

        ' ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "CountFilterOk")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction CountFilterOk du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_CountFilterOk_Error
        Trace.TraceError("Error : " & WappEx.ToString)

        ' Write trace
        TraceHelp.FinTrace("PreTest", "CountFilterOk")

        ' Throw exception
        Throw WappEx

      End Try

    End Function ' CountFilterOk

    ''' <summary>
    '''     Vérifie que la feuille est active
    ''' </summary>
    ''' <param name="sheet"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function IsSheetActive(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByRef sheet As Microsoft.Office.Interop.Excel.Worksheet) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Dim msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

      TraceHelp.DebutTrace("PreTest", "IsSheetActive")

      Try
        ' A chart sheet being active makes the cast to Worksheet throw. That case is reported with
        ' the IsSheetActive error number instead of the message. Waiting for manual action is used
        ' because the user has to select the tab before the run can continue.
        If Not CType(ApplicationManager.Application.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet).Equals(sheet) Then ' SWF - Translation with filename can be different
          ' Inform the user that the Active Worksheet is not the target Worksheet of the operation.
          msgBoxContent.Message = resources.GetStringValue("General_Message_K") ' Vous devez rendre cet onglet actif. SWF - PreventDialogBox
          msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
          msgBoxContent.Buttons = MessageBoxButtons.OK
          msgBoxContent.Icon = MessageBoxIcon.Exclamation

          TraceHelp.FinTrace("PreTest", "IsSheetActive", "ShowDialogAndWaitForManualAction")

          ' ReadyState
          Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndWaitForManualAction, msgBoxContent)
        End If

        TraceHelp.FinTrace("PreTest", "IsSheetActive", "Ok")

        ' ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsSheetActive")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction IsSheetActive du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_IsSheetActive_Error
        Trace.TraceError("Error : " & WappEx.ToString)

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsSheetActive")

        ' Throw exception
        Throw WappEx

      End Try

    End Function ' IsSheetActive

    ''' <summary>
    '''   Vérifie s'il n'y a pas plus d'un tableau et graphique croisé dynamique dans le classeur
    ''' </summary>
    ''' <param name="sheet"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function IsPivotTableNumberOK(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Dim msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

      TraceHelp.DebutTrace("PreTest", "IsPivotTableNumberOK")

      ' Exactly one pivot table is required, so zero fails too. Only PivotTables are counted here;
      ' charts on the sheet play no part.
      Try

        ' Check that there is exactly 1 PivotTable in the sheet
        If CType(sheet.PivotTables(), Microsoft.Office.Interop.Excel.PivotTables).Count <> 1 Then

          ' Inform the user that the sheet does not contain the expected PivotTable.
          msgBoxContent.Message = resources.GetStringValue("General_Message_D") ' Attention tel que défini, ce fichier restreint beaucoup l’utilisation de votre classeur. SWF - PreventDialogBox
          msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
          msgBoxContent.Buttons = MessageBoxButtons.OK
          msgBoxContent.Icon = MessageBoxIcon.Exclamation

          TraceHelp.FinTrace("PreTest", "IsPivotTableNumberOK", "ShowDialogAndStartAgain")

          Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
        End If

        TraceHelp.FinTrace("PreTest", "IsPivotTableNumberOK", "Ok")

        ' ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsPivotTableNumberOK")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction IsPivotTableNumberOK du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_IsPivotTableNumberOK_Error
        Trace.TraceError("Error : " & WappEx.ToString)

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsPivotTableNumberOK")

        ' Throw exception
        Throw WappEx

      Finally

      End Try

    End Function ' IsPivotTableNumberOK

    ''' <summary>
    ''' Verifie je workbook est Shared
    ''' </summary>
    ''' <param name="workbook"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function IsShared(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal workbook As Microsoft.Office.Interop.Excel.Workbook) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Dim _msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

      TraceHelp.DebutTrace("PreTest", "IsShared")

      ' MultiUserEditing is True only for a shared workbook. A workbook that is not shared
      ' restarts the pre-test.
      Try
        ' Verify that the review is Shared
        If Not workbook.MultiUserEditing Then
          ' Inform the user that this review is not shared
          _msgBoxContent.Message = resources.getStringValue("General_Message_D") ' Attention tel que défini, ce fichier restreint beaucoup l’utilisation de votre classeur. SWF - PreventDialogBox
          ' getStringValue and GetStringValue are the same member, because VB names ignore case.
          _msgBoxContent.Title = resources.getStringValue("MessageBox_Title_Warning")
          _msgBoxContent.Buttons = MessageBoxButtons.OK
          _msgBoxContent.Icon = MessageBoxIcon.Exclamation

          TraceHelp.FinTrace("PreTest", "IsShared", "ShowDialogAndStartAgain")

          Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, _msgBoxContent)
        End If

        TraceHelp.FinTrace("PreTest", "IsShared", "Ok")

        ' ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsShared")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction IsShared du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_IsShared_Error
        Trace.TraceError("Error : " & WappEx.ToString)

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsShared")

        ' Throw exception
        Throw WappEx

      End Try

    End Function ' IsShared

    ''' <summary>
    '''   Vérifie qu'il n'y a pas d'erreur présente dans les cellules
    ''' </summary>
    ''' <param name="worksheet"></param>
    ''' <param name="refRange"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function IsValidCell(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal worksheet As Microsoft.Office.Interop.Excel.Worksheet, _
                              ByVal ParamArray refRange As String()) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Dim msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
      Dim range As Microsoft.Office.Interop.Excel.Range = Nothing
      Dim cellule As Microsoft.Office.Interop.Excel.Range = Nothing
      Dim comtools As New TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.Common()

      TraceHelp.DebutTrace("PreTest", "IsValidCell")

      Try

        ' Each entry of refRange is an address that may cover several cells, and the first cell in
        ' error stops the run. An empty array passes. This check uses IsXLCVErr, while IsEmptyCell
        ' uses IsErrorValue.
        For Each _refRange As String In refRange

          range = worksheet.Range(_refRange)
          For Each cellule In range
            ' The cell contains an Excel.Error
            If comtools.IsXLCVErr(cellule) Then
              msgBoxContent.Message = resources.GetStringValue("General_Message_AA")
              msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
              msgBoxContent.Buttons = MessageBoxButtons.OK
              msgBoxContent.Icon = MessageBoxIcon.Exclamation

              TraceHelp.FinTrace("PreTest", "IsValidCell", "ShowDialogAndStartAgain")

              Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
            End If
          Next
        Next

        TraceHelp.FinTrace("PreTest", "IsValidCell", "Ok")

        ' ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsValidCell")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction IsValidCell du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_IsValidCell_Error
        Trace.TraceError("Error : " & WappEx.ToString)

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsValidCell")

        ' Throw exception
        Throw WappEx

      Finally
        range = Nothing
        cellule = Nothing
        comtools = Nothing
      End Try

    End Function ' IsValidCell

    ''' <summary>
    '''   Vérifie que les cellules correspondant aux valeurs saisies sont vides et si les valeurs sont en erreurs
    ''' </summary>
    ''' <param name="worksheet"></param>
    ''' <param name="refRange"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function IsEmptyCell(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal worksheet As Microsoft.Office.Interop.Excel.Worksheet, _
                              ByVal ParamArray refRange As String()) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Dim msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
      Dim range As Microsoft.Office.Interop.Excel.Range = Nothing
      Dim cellule As Microsoft.Office.Interop.Excel.Range = Nothing
      Dim comtools As New TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.Common()

      TraceHelp.DebutTrace("PreTest", "IsEmptyCell")

      Try
        ' The message is built once before the loop, because every failure in this method returns
        ' the same content.
        msgBoxContent.Message = resources.GetStringValue("General_Message_D")
        msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
        msgBoxContent.Buttons = MessageBoxButtons.OK
        msgBoxContent.Icon = MessageBoxIcon.Exclamation


        For Each _refRange As String In refRange

          ' In the test below, Value2 is checked first, so OrElse never calls Value.ToString on an
          ' empty cell. The error test also runs before ToString. Text made only of spaces counts
          ' as empty, so "   " fails while a cell holding 0 passes.
          range = worksheet.Range(_refRange)
          ' For each cell in the range
          For Each cellule In range

            ' The cell is empty or contains an Excel.Error
            If cellule.Value2 Is Nothing OrElse comtools.IsErrorValue(cellule) OrElse String.IsNullOrEmpty(cellule.Value.ToString().Trim()) Then

              TraceHelp.FinTrace("PreTest", "IsEmptyCell", "ShowDialogAndStartAgain")

              Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
            End If
          Next
        Next

        TraceHelp.FinTrace("PreTest", "IsEmptyCell", "Ok")

        ' ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsEmptyCell")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction IsEmptyCell du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_IsEmptyCell_Error
        Trace.TraceError("Error : " & WappEx.ToString)

        ' Write trace
        TraceHelp.FinTrace("PreTest", "IsEmptyCell")

        ' Throw exception
        Throw WappEx

      End Try

    End Function ' IsEmptyCell

    ''' <summary>
    ''' This enum selects how HasModifiedCells compares a cell: by numeric value, by formula text or
    ''' by displayed text.
    ''' </summary>
    Public Enum ValueType As Integer
      NUMERIC
      FORMULA
      TEXT
    End Enum

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '
    '    NOM : <K, V>
    '    HasModifiedCells - VISIBILITE : FRIEND
    '
    '    FEATURE : Vérifie si les cellules des valeurs contrôlées ont été modifiées
    '
    '    ARGUMENTS:
    '
    '    __referenceCells (C) : Un tableau associatif contenant en clé les réferences et en valeur les données

    '    RETOUR DE LA METHODE
    '    ________________________
    '    ReadyState
    '
    '    ENTREE DES DONNEES
    '    _________________________
    '    Positionner une référence de Cell sur un Classeur. (worksheet)
    '
    '    TRAITMENT EFFECTUE : 
    '    _____________________________________________________________________
    '    - Traitement proprement dit
    '    - Retourne un ReadyState
    '
    '    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Shared Function HasModifiedCells(Of K, V)(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal worksheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal referenceCells As List(Of KeyValuePair(Of K, V)), ByVal type As ValueType) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Dim msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
      Dim message As String = String.Empty
      Dim comtools As New TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.Common()

      TraceHelp.DebutTrace("PreTest", "HasModifiedCells")

      Try

        ' Construction du messageBox
        msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
        ' The message is prepared before the loop, because all three comparison types return the
        ' same content on failure.
        msgBoxContent.Message = resources.GetStringValue("General_Message_D")
        msgBoxContent.Buttons = MessageBoxButtons.OK
        msgBoxContent.Icon = MessageBoxIcon.Exclamation

        ' reference.Key is passed to worksheet.Range, so K must be something Range accepts as an
        ' address, such as the String "B4:B6". When one key covers several cells, every cell is
        ' compared with the same value.
        For Each reference As KeyValuePair(Of K, V) In referenceCells
          Dim range As Microsoft.Office.Interop.Excel.Range = worksheet.Range(reference.Key)

          For Each cellule As Microsoft.Office.Interop.Excel.Range In range

            ' type applies to every reference in the list. References that need different
            ' comparisons must be checked in separate calls.
            Select Case type
              Case ValueType.NUMERIC
                If Not TypeOf cellule.Value() Is Double OrElse CType(cellule.Value(), Double) <> Convert.ToDouble(reference.Value) Then
                  TraceHelp.FinTrace("PreTest", "HasModifiedCells", "ShowDialogAndStartAgain")

                  Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
                End If
              Case ValueType.FORMULA
                ' FORMULA passes only when the cell has a formula and its Formula text equals
                ' reference.Value exactly, character for character. Range.Formula is in English A1
                ' notation, so the expected text needs English function names and comma
                ' separators, as in =SUM(B2:B4). Continue For moves to the next cell, and any
                ' other path falls through to the failure return below.
                If cellule.HasFormula Then
                  If cellule.Formula.ToString() = reference.Value.ToString() Then
                    ' We cannot use Value2 because if the formula is for example =mod(200;(right(options!B6,1)))*2+right(options!B6,1)
                    ' and the result is 125 it returns 125 instead of the formula
                    Continue For
                  End If
                End If

                TraceHelp.FinTrace("PreTest", "HasModifiedCells", "ShowDialogAndStartAgain")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
              Case ValueType.TEXT
                ' TEXT compares the displayed Text, so number formatting is part of the
                ' expectation. A cell holding 0.5 shown as a percentage must be expected as "50%".
                ' A column too narrow to show the number displays "####", which then fails the
                ' check.
                If cellule.Text.ToString() <> reference.Value.ToString() Then
                  TraceHelp.FinTrace("PreTest", "HasModifiedCells", "ShowDialogAndStartAgain")

                  Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
                End If
            End Select
          Next
        Next

        TraceHelp.FinTrace("PreTest", "HasModifiedCells", "Ok")

        'ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "HasModifiedCells")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction HasModifiedCells du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_HasModifiedCells_Error
        Trace.TraceError("Error : " & WappEx.ToString)

        ' Write trace
        TraceHelp.FinTrace("PreTest", "HasModifiedCells")

        ' Throw exception
        Throw WappEx

      End Try

    End Function ' HasModifiedCells<K, V>()

    ''' <summary>
    '''   Vérifie que les cellules ne sont pas égale à Zéro
    ''' </summary>
    ''' <param name="resources"></param>
    ''' <param name="worksheet"></param>
    ''' <param name="refRange"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function valueZeroInCells(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal worksheet As Microsoft.Office.Interop.Excel.Worksheet, _
                              ByVal refRange As String()) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Dim msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
      Dim range As Microsoft.Office.Interop.Excel.Range = Nothing
      Dim cellule As Microsoft.Office.Interop.Excel.Range = Nothing

      TraceHelp.DebutTrace("PreTest", "valueZeroInCells")

      Try

        For Each _refRange As String In refRange

          range = worksheet.Range(_refRange)
          For Each cellule In range
            ' Only Double values are tested, and only an exact 0 fails. Blank cells, text "0",
            ' booleans and date-formatted cells pass, because their Value is not a Double. 0.0001
            ' shown as 0 also passes.
            If TypeOf cellule.Value() Is Double Then
              If CType(cellule.Value, Double) = 0 Then
                msgBoxContent.Message = resources.GetStringValue("General_Message_D")
                msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                msgBoxContent.Buttons = MessageBoxButtons.OK
                msgBoxContent.Icon = MessageBoxIcon.Exclamation

                TraceHelp.FinTrace("PreTest", "valueZeroInCells", "ShowDialogAndStartAgain")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
              End If
            End If
          Next
        Next

        TraceHelp.FinTrace("PreTest", "valueZeroInCells", "Ok")

        ' ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "valueZeroInCells")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction valueZeroInCells du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_valueZeroInCells_Error
        Trace.TraceError("Error : " & WappEx.ToString)

        ' Write trace
        TraceHelp.FinTrace("PreTest", "valueZeroInCells")

        ' Throw exception
        Throw WappEx

      End Try

    End Function ' valueZeroInCells

    ''' <summary>
    '''   Vérifie que les cellules correspondent au type attendu
    ''' </summary>
    ''' <param name="worksheet"></param>
    ''' <param name="refRange"></param>
    ''' <param name="typeCell"></param>
    ''' <param name="isHour"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function TypeCellsOk(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal worksheet As Microsoft.Office.Interop.Excel.Worksheet, _
                              ByVal refRange As String(), ByVal typeCell As String, Optional ByVal isHour As Boolean = False) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Dim msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
      Dim range As Microsoft.Office.Interop.Excel.Range = Nothing
      Dim cellule As Microsoft.Office.Interop.Excel.Range = Nothing

      TraceHelp.DebutTrace("PreTest", "TypeCellsOk")

      Try
        msgBoxContent.Message = resources.GetStringValue("General_Message_D")
        msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
        msgBoxContent.Buttons = MessageBoxButtons.OK
        msgBoxContent.Icon = MessageBoxIcon.Exclamation


        For Each _refRange As String In refRange

          range = worksheet.Range(_refRange)
          ' For each cell in the range
          For Each cellule In range
            ' typeCell is compared with the .NET type Name of the value, for example "Double",
            ' "String" or "Boolean". Empty cells are skipped. Any exception while reading a cell
            ' is turned into the restart message here, so it never reaches the outer Catch and
            ' never carries the TypeCellsOk error number.
            Try
              ' The cell contains an Type
              If Not cellule.Value() Is Nothing AndAlso cellule.Value().GetType().Name <> typeCell Then

                TraceHelp.FinTrace("PreTest", "TypeCellsOk", "ShowDialogAndStartAgain")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
              End If
            Catch
              TraceHelp.FinTrace("PreTest", "TypeCellsOk", "ShowDialogAndStartAgain")

              Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
            End Try
            ' Exception lambda : If the value is a number typed as time and the cell format is the time => No error
            If TypeOf cellule.Value() Is Double And Not isHour Then
              ' When isHour is False, a Double whose displayed text contains ":" fails, because
              ' the number has been typed or formatted as a time. For example, 0.5 formatted h:mm
              ' shows "12:00" and is rejected. With isHour True, such cells are accepted.
              If cellule.Text().ToString().IndexOf(":") <> -1 Then ' faire exception que pour EndHour
                TraceHelp.FinTrace("PreTest", "TypeCellsOk", "ShowDialogAndStartAgain")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
              End If
            End If

          Next
        Next

        TraceHelp.FinTrace("PreTest", "TypeCellsOk", "Ok")

        ' ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "TypeCellsOk")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction TypeCellsOk du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_TypeCellsOk_Error
        Trace.TraceError("Error : " & WappEx.ToString)

        ' Write trace
        TraceHelp.FinTrace("PreTest", "TypeCellsOk")

        ' Throw exception
        Throw WappEx

      End Try

    End Function ' TypeCellsOk

    ''' <summary>
    '''   Vérifie que les cellules ne sont pas fusionnées
    ''' </summary>
    ''' <param name="worksheet"></param>
    ''' <param name="refRange"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function HasMergedCell(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal worksheet As Microsoft.Office.Interop.Excel.Worksheet, _
                              ByVal refRange As String()) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Dim msgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
      Dim range As Microsoft.Office.Interop.Excel.Range = Nothing

      TraceHelp.DebutTrace("PreTest", "HasMergedCell")

      Try

        For Each _refRange As String In refRange

          range = worksheet.Range(_refRange)
          ' Each cell is tested on its own. A cell inside any merged area reports True even when
          ' the merge extends outside refRange, and one such cell stops the run.
          For Each cellule As Microsoft.Office.Interop.Excel.Range In range
            ' The cell is merged
            If Convert.ToBoolean(cellule.MergeCells) Then
              msgBoxContent.Message = resources.GetStringValue("General_Message_D")
              msgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
              msgBoxContent.Buttons = MessageBoxButtons.OK
              msgBoxContent.Icon = MessageBoxIcon.Exclamation

              TraceHelp.FinTrace("PreTest", "HasMergedCell", "ShowDialogAndStartAgain")

              Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, msgBoxContent)
            End If
          Next
        Next

        TraceHelp.FinTrace("PreTest", "HasMergedCell", "Ok")

        ' ReadyState
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Catch ex As WindowsApplicationException

        ' Write trace
        TraceHelp.FinTrace("PreTest", "HasMergedCell")

        Throw

      Catch ex As Exception

        ' Process error
        Dim WappEx As New WindowsApplicationException("Une erreur est survenue dans la fonction HasMergedCell du PreTest", ex)
        WappEx.ErrorNumber = enuExceptionNumber.PreTest_HasMergedCell_Error
        Trace.TraceError("Error : " & WappEx.ToString)

        ' Write trace
        TraceHelp.FinTrace("PreTest", "HasMergedCell")

        ' Throw exception
        Throw WappEx

      End Try

    End Function ' HasMergedCell

  End Class ' PreTest

End Namespace ' Component
