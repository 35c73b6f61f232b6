' Runs precondition checks on the Excel application and on a workbook's sheets, charts, shapes,
' tables and cells before a plugin action goes ahead. Each check returns a ReadyState that is
' either Ok or carries a prepared warning MessageBoxContent plus a directive: show it and start
' again, or show it and wait for the user to act. GetWorkBook and IsChartOK hand objects back
' through ByRef parameters so they can be fed to later checks, for example the chart from
' IsChartOK into All4SeriesOK or All5SeriesOK. Message texts are looked up by key in the resource
' manager passed to each call, and no state is kept between calls. Each function opens a trace
' with DebutTrace and closes it with FinTrace naming the outcome. It lets
' WindowsApplicationException pass through unchanged and wraps any other exception in one tagged
' with its own code from enuExceptionNumber.
Imports System.Windows.Forms
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TraceHelp = TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools.TraceHelp

Namespace My.Component
''' <summary>
''' Has no fields, so a check can be called again without any reset. Six checks read live Excel
''' state through ApplicationManager instead of taking it as an argument: CommonTasks, GetWorkBook,
''' IsWorkBookActive, IsInEditMode, IsCaptionWindowCorrect and IsSheetActive.
''' </summary>
Friend NotInheritable Class PreTest
    ''' <summary>
    ''' Contrôles communs des Excel
    ''' </summary>
    Friend Shared Function CommonTasks(resources As Client.Plugin.Base.V1.ResourceManager) As ReadyState
        ' Left as Nothing because the Ok path returns a ReadyState with no message content; only
        ' the two failure branches fill it.
        Dim messBoxContent As MessageBoxContent = Nothing
        TraceHelp.DebutTrace("PreTest", "CommonTasks")

        Try
            ' The application state is read once and then branched on, so a state change during
            ' the call is not seen until the next call.
            Dim appliState As ApplicationManager.ApplicationSate = ApplicationManager.IsApplicationAlive
            Select Case appliState
                ' Empty on purpose: Ok falls out of the Select and reaches the Ok return after it,
                ' which is the only way to reach that return.
                Case ApplicationManager.ApplicationSate.Ok
                ' A busy application yields ShowDialogAndWaitForManualAction rather than a
                ' restart, so the caller can let the user finish what Excel is doing before
                ' retrying.
                Case ApplicationManager.ApplicationSate.IsBusy
                    messBoxContent = New MessageBoxContent
                    With messBoxContent
                        .Message = resources.GetStringValue("General_Message_AL")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    TraceHelp.FinTrace("PreTest", "CommonTasks", "ShowDialogAndWaitForManualAction")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messBoxContent)
                ' Catches every state other than Ok and IsBusy, including any value the enum gains
                ' later, and turns it into a restart directive with a different message key from
                ' the busy case.
                Case Else

                    messBoxContent = New MessageBoxContent
                    With messBoxContent
                        .Message = resources.GetStringValue("General_Message_AM")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    TraceHelp.FinTrace("PreTest", "CommonTasks", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
            End Select

            TraceHelp.FinTrace("PreTest", "CommonTasks", "Ok")
            ' This Ok ReadyState is built without message content, matching the Nothing left in
            ' messBoxContent.
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch exp As WindowsApplicationException
            ' Exceptions already of the plugin's own type are not wrapped again: the trace is
            ' closed and the original is rethrown with its stack and error number intact.
            TraceHelp.FinTrace("PreTest", "CommonTasks")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped, keeping the original as the inner exception and
            ' stamping the code for this function from enuExceptionNumber so callers can tell
            ' which check failed.
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction CommonTasks du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_CommonTasks_Error}
            ' Logged before rethrowing, so the error reaches the trace listeners even if the
            ' caller swallows the exception.
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace("PreTest", "CommonTasks")
            Throw exp
        End Try
    End Function

    ''' <summary>
    ''' GetWorkBook
    ''' </summary>
    Friend Shared Function GetWorkBook(resources As Client.Plugin.Base.V1.AssignedUnit.ResourceManager,
                                       ByRef workbook As Workbook,
                                       workBookName As String,
                                       path As TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths) As ReadyState
        ' Created up front but only filled when no workbook matches; the Ok return does not carry
        ' it.
        Dim messBoxContent = New MessageBoxContent
        TraceHelp.DebutTrace("PreTest", "GetWorkBook")

        Try

            ' Scans every workbook open in the Excel instance that ApplicationManager exposes, not
            ' only the active one.
            Dim appli = ApplicationManager.Application
            ' The ByRef parameter itself is the loop variable, so whichever workbook is current
            ' when the loop stops is what the caller receives. With no open workbooks the body
            ' never runs and the variable keeps whatever the caller passed in.
            For Each workbook In appli.Workbooks
                ' FullName is first run through formatLocalSkyDrivePath, then both sides go
                ' through encodePath and ToLower, so the match ignores case. For example, a
                ' FullName of C:\Data\Plan.XLSX matches a workBookName of c:\data\plan.xlsx when
                ' the path helpers leave them otherwise unchanged.
                If path.encodePath(path.formatLocalSkyDrivePath(workbook.FullName, resources, "")).ToLower = path.encodePath(workBookName).ToLower Then
                    Exit For
                End If
                ' Clearing the variable at the end of each non-matching pass means that a loop
                ' running to completion leaves Nothing, which is what the next test relies on to
                ' detect not found.
                workbook = Nothing
            Next
            ' Not found is a restart case: the user is told, and the whole action has to begin
            ' again once the workbook is open.
            If workbook Is Nothing Then
                With messBoxContent
                    .Message = resources.GetStringValue("General_Message_C")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "GetWorkBook", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
            End If

            ' Drops the local reference to the Application COM wrapper before returning; the
            ' caller still holds the found workbook.
            appli = Nothing

            TraceHelp.FinTrace("PreTest", "GetWorkBook", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "GetWorkBook")
            Throw
        Catch ex As Exception
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction GetWorkBook du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_GetWorkBook_Error}
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace("PreTest", "GetWorkBook")
            Throw exp
        End Try
    End Function


    ''' <summary>
    ''' IsWorkBookActive
    ''' </summary>
    Friend Shared Function IsWorkBookActive(resources As Client.Plugin.Base.V1.ResourceManager,
                                            workbook As Workbook) As ReadyState
        ' Builds the message only on failure; a Nothing workbook argument throws in Equals and is
        ' wrapped with this function's code.
        Dim messBoxContent = New MessageBoxContent
        TraceHelp.DebutTrace("PreTest", "IsWorkBookActive")

        Try

            ' If Excel has no active workbook, Equals receives Nothing and returns False, so that
            ' case is reported as not active too. Unlike the not-found case in GetWorkBook, this
            ' one asks the user to act rather than restart.
            If Not workbook.Equals(ApplicationManager.Application.ActiveWorkbook) Then
                With messBoxContent
                    .Message = resources.GetStringValue("General_Message_A")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With

                TraceHelp.FinTrace("PreTest", "IsWorkBookActive", "ShowDialogAndWaitForManualAction")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messBoxContent)
            End If

            TraceHelp.FinTrace("PreTest", "IsWorkBookActive", "OK")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsWorkBookActive")
            Throw
        Catch ex As Exception
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction IsWorkBookActive du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_IsWorkBookActive_Error}
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace("PreTest", "IsWorkBookActive")
            Throw exp
        End Try
    End Function


    ''' <summary>
    ''' IsWorkBookHide
    ''' </summary>
    Friend Shared Function IsWorkBookHide(resources As Client.Plugin.Base.V1.ResourceManager, Optional nameWorkbook As String = "") As ReadyState
        Dim messBoxContent = New MessageBoxContent
        ' Tools.Common supplies the window test; a new instance is made per call.
        Dim tWin As New Tools.Common
        TraceHelp.DebutTrace("PreTest", "IsWorkBookHide")

        Try

            ' nameWorkbook defaults to an empty string when the caller omits it; what
            ' IsHiddenWindow does with that is up to Tools.Common.
            If tWin.IsHiddenWindow(nameWorkbook) Then
                With messBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "IsWorkBookHide", "ShowDialogAndStartAgain")
                ' A hidden window is a restart case, so the caller abandons the action instead of
                ' waiting for the user.
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
            End If
            TraceHelp.FinTrace("PreTest", "IsWorkBookHide", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsWorkBookHide")
            Throw
        Catch ex As Exception
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction IsWorkBookHide du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_IsWorkBookHide_Error}
            TraceHelp.FinTrace("PreTest", "IsWorkBookHide")
            ' This catch wraps and rethrows without a TraceError call, so the failure reaches the
            ' trace only through the caller.
            Throw exp
        End Try
    End Function


    ''' <summary>
    ''' IsSheetNumberOK
    ''' </summary>
    Friend Shared Function IsSheetNumberOK(resources As Client.Plugin.Base.V1.ResourceManager, workbook As Workbook, Optional countSheet As Integer = 0) As ReadyState
        ' countSheet must be the exact expected total; there is no range check, so one sheet more
        ' or fewer both fail.
        Dim messBoxContent = New MessageBoxContent
        TraceHelp.DebutTrace("PreTest", "IsSheetNumberOK")

        Try

            ' Sheets counts chart sheets as well as worksheets, so a workbook with three
            ' worksheets and one chart sheet has a count of 4.
            If workbook.Sheets.Count <> countSheet Then
                With messBoxContent
                    .Message = resources.GetStringValue("General_Message_B")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "IsSheetNumberOK", "ShowDialogAndStartAgain")
                ' General_Message_B is the key for a wrong sheet count, distinct from the name
                ' check that follows in IsSheetsNameOK.
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
            End If

            TraceHelp.FinTrace("PreTest", "IsSheetNumberOK", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsSheetNumberOK")
            Throw
        Catch ex As Exception
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction IsSheetNumberOK du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_IsSheetNumberOK_Error}
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace("PreTest", "IsSheetNumberOK")
            Throw exp
        End Try
    End Function


    ''' <summary>
    ''' IsSheetsNameOK
    ''' </summary>
    Friend Shared Function IsSheetsNameOK(resources As Client.Plugin.Base.V1.ResourceManager, workbook As Workbook, sheetsNames As List(Of String)) As ReadyState
        Dim messBoxContent = New MessageBoxContent
        ' Declared and cleared in Finally but not otherwise used; the loop reads each sheet
        ' inline.
        Dim sheet As Worksheet = Nothing
        TraceHelp.DebutTrace("PreTest", "IsSheetsNameOK")

        Try

            ' Walks the workbook's sheets, not the expected list, so extra names at the end of
            ' sheetsNames are ignored. A list shorter than the sheet count makes Item(i) throw,
            ' and that error is wrapped by the outer catch.
            For i = 0 To workbook.Sheets.Count - 1
                ' Excel sheets are indexed from 1 and the list from 0, hence i + 1 against i.
                ' Names compare case-insensitively, so a sheet Data matches an expected DATA. A
                ' chart sheet fails the cast to Worksheet and ends in the wrapping catch.
                If CType(workbook.Sheets(i + 1), Worksheet).Name.ToLower <> sheetsNames.Item(i).ToLower() Then

                    With messBoxContent
                        ' Picks the singular or plural wording: P when the workbook has exactly
                        ' one sheet, O otherwise.
                        If workbook.Sheets.Count = 1 Then
                            .Message = resources.GetStringValue("General_Message_P")
                        Else
                            .Message = resources.GetStringValue("General_Message_O")
                        End If
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    TraceHelp.FinTrace("PreTest", "IsSheetsNameOK", "ShowDialogAndStartAgain")
                    ' The first misnamed sheet ends the scan; later sheets are not checked.
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)

                End If

            Next

            TraceHelp.FinTrace("PreTest", "IsSheetsNameOK", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsSheetsNameOK")
            Throw
        Catch ex As Exception
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction IsSheetsNameOK du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_IsSheetsNameOK_Error}

            TraceHelp.FinTrace("PreTest", "IsSheetsNameOK")
            Throw exp
        Finally
            sheet = Nothing
        End Try
    End Function


    ''' <summary>
    ''' IsCommentOK
    ''' </summary>
    Friend Shared Function IsCommentOK(resources As Client.Plugin.Base.V1.ResourceManager, workbook As Workbook, commentCells As List(Of KeyValuePair(Of Integer, String))) As ReadyState
        ' The first overload checks several cells that can sit on different sheets; the second
        ' checks one cell on one sheet.
        Dim messBoxContent = New MessageBoxContent
        Dim sheet As Worksheet = Nothing
        TraceHelp.DebutTrace("PreTest", "IsCommentOK")

        Try

            ' Each pair is (sheet index, cell address). An empty list performs no comparison and
            ' returns Ok.
            For Each cell In commentCells
                ' Worksheets is indexed from 1, so Key = 1 means the first worksheet. Chart sheets
                ' are not counted in this collection, unlike the Sheets collection used elsewhere.
                sheet = workbook.Worksheets(cell.Key)
                ' The cell's note text must equal the Comment_General resource exactly, case
                ' included. A cell with no note gives a text that differs from any non-empty
                ' resource value and so fails.
                If sheet.Range(cell.Value).NoteText() <> resources.GetStringValue("Comment_General") Then
                    With messBoxContent
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    TraceHelp.FinTrace("PreTest", "IsCommentOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
                End If
            Next

            TraceHelp.FinTrace("PreTest", "IsCommentOK", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsCommentOK")
            Throw
        Catch ex As Exception
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction IsCommentOK du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_IsCommentOK_Error}
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace("PreTest", "IsCommentOK")
            Throw exp
        Finally
            sheet = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same test as the list overload for a single cell, but it looks the sheet up through Sheets
    ''' rather than Worksheets, so NumSheet counts chart sheets too.
    ''' </summary>
    Friend Shared Function IsCommentOK(resources As Client.Plugin.Base.V1.ResourceManager, workbook As Workbook, NumSheet As Integer, RefCell As String) As ReadyState
        Dim messBoxContent = New MessageBoxContent
        Dim sheet As Worksheet = Nothing
        TraceHelp.DebutTrace("PreTest", "IsCommentOK")

        Try

            ' Assigning the Sheets item to a Worksheet variable converts it at run time; if
            ' NumSheet points at a chart sheet the conversion throws and the error is wrapped.
            sheet = workbook.Sheets(NumSheet)
            If sheet.Range(RefCell).NoteText() <> resources.GetStringValue("Comment_General") Then
                With messBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "IsCommentOK", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
            End If

            TraceHelp.FinTrace("PreTest", "IsCommentOK", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsCommentOK")
            Throw
        Catch ex As Exception
            ' The message text carries a suffix that sets it apart from the list overload, while
            ' both overloads share the same error number.
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction IsCommentOK-204205 du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_IsCommentOK_Error}
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace("PreTest", "IsCommentOK")
            Throw exp
        Finally
            sheet = Nothing
        End Try
    End Function


    ''' <summary>
    ''' IsInEditMode
    ''' </summary>
    Friend Shared Function IsInEditMode(resources As Client.Plugin.Base.V1.ResourceManager) As ReadyState
        ' Type.Missing fills the Tag and Visible arguments of FindControl, leaving them
        ' unspecified.
        Dim Common As Object = Type.Missing
        ' Released in Finally so no COM reference to the control is kept after the call.
        Dim cBarCtl As CommandBarControl = Nothing
        Dim messBoxContent As MessageBoxContent
        messBoxContent = New MessageBoxContent
        TraceHelp.DebutTrace("PreTest", "IsInEditMode")

        Try

            'Retour Barre d'outils en standard
            cBarCtl = ApplicationManager.Application.CommandBars("Worksheet Menu Bar").FindControl(1, _
                18, Common, Common, True)
            ' If the menu bar holds no control with type 1 and id 18, the test is skipped and the
            ' check passes.
            If cBarCtl IsNot Nothing Then
                ' A disabled control is handled exactly like a busy application in CommonTasks:
                ' same message key, General_Message_AL, and the same wait-for-manual-action
                ' directive.
                If cBarCtl.Enabled = False Then

                    messBoxContent = New MessageBoxContent
                    With messBoxContent
                        .Message = resources.GetStringValue("General_Message_AL")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    TraceHelp.FinTrace("PreTest", "IsInEditMode", "ShowDialogAndWaitForManualAction")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messBoxContent)
                End If
            End If
            TraceHelp.FinTrace("PreTest", "IsInEditMode", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsInEditMode")
            Throw
        Catch ex As Exception
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction IsInEditMode du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_IsInEditMode_Error}
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace("PreTest", "IsInEditMode")
            Throw exp
        Finally
            cBarCtl = Nothing
        End Try
    End Function


    ''' <summary>
    ''' isThemeOK
    ''' </summary>
    Friend Shared Function isThemeOK(resources As Client.Plugin.Base.V1.ResourceManager, theme As OfficeTheme) As ReadyState
        Dim messBoxContent As MessageBoxContent
        ' The theme test itself is delegated to Tools.OfficeTheme; this function only turns its
        ' Boolean into a ReadyState.
        Dim objTheme As New Tools.OfficeTheme
        messBoxContent = New MessageBoxContent
        TraceHelp.DebutTrace("PreTest", "isThemeOK")

        Try
            ' Any theme the helper rejects yields a restart; no detail about which part differs
            ' reaches the message.
            If Not objTheme.isThemeOK(theme) Then
                messBoxContent = New MessageBoxContent
                With messBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "isThemeOK", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
            End If
            TraceHelp.FinTrace("PreTest", "isThemeOK", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "isThemeOK")
            Throw
        Catch ex As Exception
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction isThemeOK du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_isThemeOK_Error}
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace("PreTest", "isThemeOK")
            Throw exp
        End Try
    End Function


    ''' <summary>
    ''' IsCaptionWindowCorrect
    ''' </summary>
    Friend Shared Function IsCaptionWindowCorrect(resources As Client.Plugin.Base.V1.ResourceManager) As ReadyState
        Dim messBoxContent = New MessageBoxContent
        TraceHelp.DebutTrace("PreTest", "IsCaptionWindowCorrect")
        Try

            ' Looks for the active workbook name immediately followed by the NewWindow_Separator
            ' resource inside the active window caption. If the separator resource held ":", a
            ' workbook Budget.xlsx shown in a window captioned Budget.xlsx:2 gives IndexOf 0,
            ' which is above -1, so the check fails; a caption of just Budget.xlsx gives -1 and
            ' passes.
            If ApplicationManager.Application.ActiveWindow.Caption.ToString.IndexOf(ApplicationManager.Application.ActiveWorkbook.Name + resources.GetStringValue("NewWindow_Separator")) > -1 Then
                With messBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "IsCaptionWindowCorrect", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
            End If
            TraceHelp.FinTrace("PreTest", "IsCaptionWindowCorrect", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsCaptionWindowCorrect")
            Throw
        Catch ex As Exception
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction IsCaptionWindowCorrect du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_IsCaptionWindowCorrect_Error}
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace("PreTest", "IsCaptionWindowCorrect")
            Throw exp
        End Try
    End Function


    ''' <summary>
    ''' IsChartOK
    ''' </summary>
    Friend Shared Function IsChartOK(resources As Client.Plugin.Base.V1.ResourceManager, workbook As Workbook, numSheet As Integer, ByRef chart As Chart) As ReadyState
        ' The chart is returned through the ByRef parameter so that All4SeriesOK or All5SeriesOK
        ' can check its series without searching again.
        Dim messBoxContent = New MessageBoxContent
        Dim sheet As Worksheet = Nothing
        TraceHelp.DebutTrace("PreTest", "IsChartOK")
        Try
            ' numSheet is a 1-based index into Sheets; a chart sheet at that index fails the
            ' conversion to Worksheet and is wrapped.
            sheet = workbook.Sheets(numSheet)
            ' Exactly one embedded chart is required: zero or two both fail, and in either case
            ' the chart argument is left untouched.
            If CType(sheet.ChartObjects(), Microsoft.Office.Interop.Excel.ChartObjects).Count <> 1 Then
                With messBoxContent
                    .Message = resources.GetStringValue("General_Message_G")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "IsChartOK", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
            End If

            ' The chart is handed out before its type is tested, so the caller receives it even
            ' when the next test fails.
            chart = DirectCast(CType(sheet.ChartObjects(), Microsoft.Office.Interop.Excel.ChartObjects).Item(1), ChartObject).Chart
            ' Only a clustered column chart passes; a stacked column or line chart gets message J,
            ' distinct from the count message G.
            If chart.ChartType <> Microsoft.Office.Interop.Excel.XlChartType.xlColumnClustered Then
                With messBoxContent
                    .Message = resources.GetStringValue("General_Message_J")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "IsChartOK", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
            End If

            TraceHelp.FinTrace("PreTest", "IsChartOK", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsChartOK")
            Throw
        Catch ex As Exception
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction IsChartOK du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_IsChartOK_Error}
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace("PreTest", "IsChartOK")
            Throw exp
        Finally
            sheet = Nothing
        End Try
    End Function


    ''' <summary>
    ''' All4SeriesOK
    ''' </summary>
    Friend Shared Function All4SeriesOK(resources As Client.Plugin.Base.V1.ResourceManager, workbook As Workbook, NumSheet As Integer, chart As Chart) As ReadyState
        ' The chart must come from IsChartOK or an equivalent lookup; a Nothing chart throws on
        ' SeriesCollection and is wrapped.
        Dim MessBox = New MessageBoxContent
        Dim sheet As Worksheet = Nothing
        Dim serie1 As Series = Nothing
        Dim serie2 As Series = Nothing
        Dim serie3 As Series = Nothing
        Dim serie4 As Series = Nothing
        TraceHelp.DebutTrace("PreTest", "All4SeriesOK")
        Try

            ' The count is checked first so that the four indexed lookups below cannot go out of
            ' range.
            If CType(chart.SeriesCollection(), Microsoft.Office.Interop.Excel.SeriesCollection).Count <> 4 Then
                With MessBox
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "All4SeriesOK", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessBox)
            End If

            serie1 = chart.SeriesCollection(1)
            serie2 = chart.SeriesCollection(2)
            serie3 = chart.SeriesCollection(3)
            serie4 = chart.SeriesCollection(4)
            ' The sheet is needed only for its name, which the expected formulas embed.
            sheet = workbook.Sheets(NumSheet)

            ' Despite its name, bOK ends True when at least one series differs, and True is the
            ' failure case.
            Dim bOK As Boolean
            ' Series n must take its name from G(n+3), its categories from H3:K3 and its values
            ' from H(n+3):K(n+3), with plot order n. For a sheet named Data, series 1 must read
            ' exactly =SERIES('Data'!$G$4,'Data'!$H$3:$K$3,'Data'!$H$4:$K$4,1).
            bOK = serie1.Formula.ToString <> "=SERIES('" & sheet.Name & "'!$G$4,'" & sheet.Name & "'!$H$3:$K$3,'" & sheet.Name & "'!$H$4:$K$4,1)"
            bOK = bOK Or serie2.Formula.ToString <> "=SERIES('" & sheet.Name & "'!$G$5,'" & sheet.Name & "'!$H$3:$K$3,'" & sheet.Name & "'!$H$5:$K$5,2)"
            bOK = bOK Or serie3.Formula.ToString <> "=SERIES('" & sheet.Name & "'!$G$6,'" & sheet.Name & "'!$H$3:$K$3,'" & sheet.Name & "'!$H$6:$K$6,3)"
            bOK = bOK Or serie4.Formula.ToString <> "=SERIES('" & sheet.Name & "'!$G$7,'" & sheet.Name & "'!$H$3:$K$3,'" & sheet.Name & "'!$H$7:$K$7,4)"
            ' All four formulas are compared before deciding, so the message does not say which
            ' series was wrong.
            If bOK Then
                With MessBox
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "All4SeriesOK", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessBox)
            End If
            TraceHelp.FinTrace("PreTest", "All4SeriesOK", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "All4SeriesOK")
            Throw
        Catch ex As Exception
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction All4SeriesOK du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_All4SeriesOK_Error}
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace("PreTest", "All4SeriesOK")
            Throw exp
        Finally
            sheet = Nothing
            serie1 = Nothing
            serie2 = Nothing
            serie3 = Nothing
            serie4 = Nothing
            ' chart is a ByVal parameter, so clearing it here affects only the local copy, not the
            ' caller's variable.
            chart = Nothing
        End Try
    End Function


    ''' <summary>
    ''' All5SeriesOK
    ''' </summary>
    Friend Shared Function All5SeriesOK(resources As Client.Plugin.Base.V1.ResourceManager, workbook As Workbook, NumSheet As Integer, chart As Chart) As ReadyState
        ' Same layout rule as All4SeriesOK extended to a fifth series, plus a requirement that all
        ' series share one chart group.
        Dim MessBox = New MessageBoxContent
        Dim sheet As Worksheet = Nothing
        Dim serie1 As Series = Nothing
        Dim serie2 As Series = Nothing
        Dim serie3 As Series = Nothing
        Dim serie4 As Series = Nothing
        Dim serie5 As Series = Nothing
        TraceHelp.DebutTrace("PreTest", "All5SeriesOK")

        Try

            ' More than one chart group means the series are split across chart types or axes;
            ' that is rejected before the series themselves are counted.
            If CType(chart.ChartGroups(), Microsoft.Office.Interop.Excel.ChartGroups).Count <> 1 Then
                With MessBox
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "All5SeriesOK", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessBox)
            End If
            ' Exactly five series: a chart that passes All4SeriesOK fails here, and the reverse
            ' also holds.
            If CType(chart.SeriesCollection(), Microsoft.Office.Interop.Excel.SeriesCollection).Count <> 5 Then
                With MessBox
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "All5SeriesOK", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessBox)
            End If


            ' The sheet lookup comes after both count tests, so a failed count never touches the
            ' sheet.
            sheet = workbook.Sheets(NumSheet)
            serie1 = chart.SeriesCollection(1)
            serie2 = chart.SeriesCollection(2)
            serie3 = chart.SeriesCollection(3)
            serie4 = chart.SeriesCollection(4)
            serie5 = chart.SeriesCollection(5)
            Dim bOK As Boolean
            bOK = serie1.Formula.ToString <> "=SERIES('" & sheet.Name & "'!$G$4,'" & sheet.Name & "'!$H$3:$K$3,'" & sheet.Name & "'!$H$4:$K$4,1)"
            bOK = bOK Or serie2.Formula.ToString <> "=SERIES('" & sheet.Name & "'!$G$5,'" & sheet.Name & "'!$H$3:$K$3,'" & sheet.Name & "'!$H$5:$K$5,2)"
            bOK = bOK Or serie3.Formula.ToString <> "=SERIES('" & sheet.Name & "'!$G$6,'" & sheet.Name & "'!$H$3:$K$3,'" & sheet.Name & "'!$H$6:$K$6,3)"
            bOK = bOK Or serie4.Formula.ToString <> "=SERIES('" & sheet.Name & "'!$G$7,'" & sheet.Name & "'!$H$3:$K$3,'" & sheet.Name & "'!$H$7:$K$7,4)"
            ' The fifth series follows the same pattern: name in G8, values in H8:K8, plot order
            ' 5, with categories still H3:K3.
            bOK = bOK Or serie5.Formula.ToString <> "=SERIES('" & sheet.Name & "'!$G$8,'" & sheet.Name & "'!$H$3:$K$3,'" & sheet.Name & "'!$H$8:$K$8,5)"

            If bOK Then
                With MessBox
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "All5SeriesOK", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessBox)
            End If

            TraceHelp.FinTrace("PreTest", "All5SeriesOK", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "All5SeriesOK")
            Throw
        Catch ex As Exception
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction All5SeriesOK du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_All5SeriesOK_Error}
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace("PreTest", "All5SeriesOK")
            Throw exp
        Finally
            serie1 = Nothing
            serie2 = Nothing
            serie3 = Nothing
            serie4 = Nothing
            serie5 = Nothing
        End Try
    End Function

    ''' <summary>
    ''' IsShapeOK
    ''' </summary>
    Friend Shared Function IsShapeOK(resources As Client.Plugin.Base.V1.ResourceManager, workbook As Workbook, NumSheet As Integer, listShape As List(Of KeyValuePair(Of String, MsoShapeType))) As ReadyState
        ' listShape pairs an expected shape name with its MsoShapeType; every pair must be matched
        ' by some shape on the sheet.
        Dim messBoxContent = New MessageBoxContent
        Dim sheet As Worksheet = Nothing
        Dim Shape As Microsoft.Office.Interop.Excel.Shape = Nothing
        ' found is per required shape; it is set by the inner search and cleared again after each
        ' success.
        Dim found As Boolean = False
        TraceHelp.DebutTrace("PreTest", "IsShapeOK")

        Try
            ' NumSheet is 1-based into Sheets, with the same chart sheet conversion limit as the
            ' other sheet-index checks.
            sheet = workbook.Sheets(NumSheet)
            ' Required shapes are checked in list order, and the first one missing stops the scan.
            ' An empty list returns Ok.
            For Each shapeInfo In listShape
                ' Shapes is 1-based, so the loop runs 1 to Count; on a sheet with no shapes it
                ' does not run and the first required shape is reported missing.
                For i = 1 To sheet.Shapes.Count
                    Shape = sheet.Shapes.Item(i)
                    ' Both the type and the name must agree, and the name ignores case. A
                    ' rectangle named Logo does not satisfy a required picture named logo.
                    If Shape.Type = shapeInfo.Value AndAlso Shape.Name.ToString.ToLower = shapeInfo.Key.ToLower Then
                        found = True
                        Exit For
                    End If
                Next

                If Not found Then
                    With messBoxContent
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    TraceHelp.FinTrace("PreTest", "IsShapeOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
                Else
                    ' Resetting here is needed because found is declared outside the outer loop;
                    ' without it, a success would carry over and hide a later missing shape.
                    found = False
                End If
            Next
            TraceHelp.FinTrace("PreTest", "IsShapeOK", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsShapeOK")
            Throw
        Catch ex As Exception
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction IsShapeOK du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_IsShapeOK_Error}
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace("PreTest", "IsShapeOK")
            Throw exp
        Finally
            sheet = Nothing
            Shape = Nothing
        End Try
    End Function


    ''' <summary>
    ''' IsListObjectsNumberOk
    ''' </summary>
    Friend Shared Function IsListObjectsNumberOk(resources As Client.Plugin.Base.V1.ResourceManager, sheet As Worksheet) As ReadyState
        Dim messBoxContent = New MessageBoxContent
        TraceHelp.DebutTrace("PreTest", "IsListObjectsNumberOk")

        Try
            ' Exactly one table (ListObject) is required on the sheet; CountFilterOk reads
            ' Item(1), so it depends on at least one being present.
            If sheet.ListObjects.Count <> 1 Then
                With messBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "IsListObjectsNumberOk", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
            End If
            TraceHelp.FinTrace("PreTest", "IsListObjectsNumberOk", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsListObjectsNumberOk")
            Throw
        Catch ex As Exception
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction IsListObjectsNumberOk du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_IsListObjectsNumberOk_Error}
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace("PreTest", "IsListObjectsNumberOk")
            Throw exp
        End Try
    End Function


    ''' <summary>
    ''' CountFilterOk
    ''' </summary>
    Friend Shared Function CountFilterOk(resources As Client.Plugin.Base.V1.ResourceManager, sheet As Worksheet, countFilter As Integer) As ReadyState
        Dim messBoxContent = New MessageBoxContent
        Dim tool As String = String.Empty
        TraceHelp.DebutTrace("PreTest", "CountFilterOk")

        Try

            ' Precondition: the sheet has at least one table, otherwise Item(1) throws and the
            ' error is wrapped. A table without an AutoFilter passes without any count check.
            If Not sheet.ListObjects.Item(1).AutoFilter Is Nothing Then
                ' The Filters count must equal countFilter exactly; a larger or smaller count both
                ' fail.
                If sheet.ListObjects.Item(1).AutoFilter.Filters.Count <> countFilter Then
                    With messBoxContent
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    TraceHelp.FinTrace("PreTest", "CountFilterOk", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
                End If
            End If

            TraceHelp.FinTrace("PreTest", "CountFilterOk", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "CountFilterOk")
            Throw
        Catch ex As Exception
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction CountFilterOk du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_CountFilterOk_Error}
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace("PreTest", "CountFilterOk")
            Throw exp
        End Try
    End Function


    ''' <summary>
    ''' IsSheetActive
    ''' </summary>
    Friend Shared Function IsSheetActive(resources As Client.Plugin.Base.V1.ResourceManager, ByRef sheet As Worksheet) As ReadyState
        Dim messBoxContent = New MessageBoxContent
        TraceHelp.DebutTrace("PreTest", "IsSheetActive")

        Try

            ' The active sheet is cast straight to Worksheet, so a chart sheet being active throws
            ' and is wrapped instead of returning a message. A different worksheet being active
            ' asks the user to switch and retry rather than restart.
            If Not DirectCast(ApplicationManager.Application.ActiveSheet, Worksheet).Equals(sheet) Then
                With messBoxContent
                    .Message = resources.GetStringValue("General_Message_K")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "IsSheetActive", "ShowDialogAndWaitForManualAction")

                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messBoxContent)
            End If
            TraceHelp.FinTrace("PreTest", "IsSheetActive", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsSheetActive")
            Throw
        Catch ex As Exception
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction IsSheetActive du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_IsSheetActive_Error}
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace("PreTest", "IsSheetActive")
            Throw exp
        End Try
    End Function


    ''' <summary>
    ''' IsPivotTableNumberOK
    ''' </summary>
    Friend Shared Function IsPivotTableNumberOK(resources As Client.Plugin.Base.V1.ResourceManager, sheet As Worksheet) As ReadyState
        Dim messBoxContent = New MessageBoxContent
        Dim pivot As Microsoft.Office.Interop.Excel.PivotTables = Nothing
        TraceHelp.DebutTrace("PreTest", "IsPivotTableNumberOK")

        Try
            ' Kept in a local so the Finally block can drop the COM reference.
            pivot = sheet.PivotTables
            ' Exactly one pivot table is required; a sheet with none or with two both fail.
            If pivot.Count <> 1 Then
                With messBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "IsPivotTableNumberOK", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
            End If
            TraceHelp.FinTrace("PreTest", "IsPivotTableNumberOK", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsPivotTableNumberOK")
            Throw
        Catch ex As Exception
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction IsPivotTableNumberOK du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_IsPivotTableNumberOK_Error}
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace("PreTest", "IsPivotTableNumberOK")
            Throw exp
        Finally
            pivot = Nothing
        End Try
    End Function


    ''' <summary>
    ''' IsShared
    ''' </summary>
    Friend Shared Function IsShared(resources As Client.Plugin.Base.V1.ResourceManager, workbook As Workbook) As ReadyState
        Dim messBoxContent = New MessageBoxContent
        TraceHelp.DebutTrace("PreTest", "IsShared")

        Try

            ' The workbook must be in multi-user (shared) editing; an unshared workbook is a
            ' restart case.
            If workbook.MultiUserEditing = False Then
                With messBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "IsShared", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
            End If
            TraceHelp.FinTrace("PreTest", "IsShared", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsShared")
            Throw
        Catch ex As Exception
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction IsShared du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_IsShared_Error}
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace("PreTest", "IsShared")
            Throw exp
        End Try
    End Function


    ''' <summary>
    ''' IsValidCell
    ''' </summary>
    Friend Shared Function IsValidCell(resources As Client.Plugin.Base.V1.ResourceManager, worksheet As Worksheet, ParamArray refRange As String()) As ReadyState
        Dim messBoxContent = New MessageBoxContent
        Dim cell As Range = Nothing
        Dim cellErr As Range = Nothing
        ' Tools.Common supplies the error-value test for each cell; a new instance is made per
        ' call.
        Dim common As New Tools.Common
        TraceHelp.DebutTrace("PreTest", "IsValidCell")

        Try

            ' refRange is a ParamArray of address strings such as "B2" or "C4:F9". With no
            ' addresses the check passes.
            For Each ref In refRange
                cell = worksheet.Range(ref)
                ' Enumerates each cell of a multi-cell range one by one, so "C4:F9" tests 24
                ' cells.
                For Each cellErr In cell
                    ' The first cell that IsXLCVErr flags stops the scan with message AA; which
                    ' cell it was is not reported.
                    If common.IsXLCVErr(cellErr) Then
                        With messBoxContent
                            .Message = resources.GetStringValue("General_Message_AA")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Exclamation
                        End With
                        TraceHelp.FinTrace("PreTest", "IsValidCell", "ShowDialogAndStartAgain")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)

                    End If

                Next
            Next

            TraceHelp.FinTrace("PreTest", "IsValidCell", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsValidCell")
            Throw
        Catch ex As Exception
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction IsValidCell du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_IsValidCell_Error}
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace("PreTest", "IsValidCell")
            Throw exp
        Finally
            cell = Nothing
            cellErr = Nothing
            common = Nothing
        End Try
    End Function


    ''' <summary>
    ''' IsEmptyCell
    ''' </summary>
    Friend Shared Function IsEmptyCell(resources As Client.Plugin.Base.V1.ResourceManager, worksheet As Worksheet, ParamArray refRange As String()) As ReadyState
        Dim messBoxContent = New MessageBoxContent
        Dim cell As Range = Nothing
        Dim cellErr As Range = Nothing
        Dim common As New Tools.Common

        TraceHelp.DebutTrace("PreTest", "IsEmptyCell")

        Try

            ' The message is prepared before the scan because two different failure branches below
            ' return it.
            With messBoxContent
                .Message = resources.GetStringValue("General_Message_D")
                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Exclamation
            End With

            ' Each address is expanded cell by cell, and every cell must hold something non-blank;
            ' an empty refRange passes.
            For Each ref In refRange
                cell = worksheet.Range(ref)
                For Each cellErr In cell
                    ' Value2 is Nothing for a cell with no content, which is the first way a cell
                    ' counts as empty.
                    If cellErr.Value2 Is Nothing Then
                        TraceHelp.FinTrace("PreTest", "IsEmptyCell", "ShowDialogAndStartAgain")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
                    Else
                        ' A non-empty cell also fails when IsErrorValue flags it or when its value
                        ' is only whitespace. A cell holding "   " trims to "" and fails, while a
                        ' cell holding 0 gives "0" and passes.
                        If common.IsErrorValue(cellErr) OrElse String.IsNullOrEmpty(cellErr.Value.ToString.Trim) Then
                            TraceHelp.FinTrace("PreTest", "IsEmptyCell", "ShowDialogAndStartAgain")
                            Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
                        End If
                    End If

                Next
            Next

            TraceHelp.FinTrace("PreTest", "IsEmptyCell", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsEmptyCell")
            Throw
        Catch ex As Exception
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction IsEmptyCell du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_IsEmptyCell_Error}
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace("PreTest", "IsEmptyCell")
            Throw exp
        End Try
    End Function


    ''' <summary>
    ''' Tells HasModifiedCells how to compare each reference cell: by numeric value, by formula
    ''' text, or by displayed text.
    ''' </summary>
    Public Enum ValueType
        NUMERIC
        FORMULA
        TEXT
    End Enum

    ''' <summary>
    ''' HasModifiedCells
    ''' </summary>
    Friend Shared Function HasModifiedCells(Of K, V)(
                                    resources As Client.Plugin.Base.V1.ResourceManager,
                                    worksheet As Worksheet,
                                    referenceCells As List(Of KeyValuePair(Of K, V)),
                                    type As ValueType) As ReadyState
        ' One message serves every failure branch, so it is filled once before the scan.
        Dim messBoxContent As New MessageBoxContent

        Dim zoneString As String = String.Empty
        Dim commonTools As New Tools.Common
        TraceHelp.DebutTrace("PreTest", "HasModifiedCells")

        Try
            With messBoxContent
                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                .Message = resources.GetStringValue("General_Message_D")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Exclamation
            End With

            Dim cell As Range
            Dim currentRefCell As Range

            ' Each pair is (address, expected value). The key is passed to Range as given, so K
            ' must be something Range accepts as an address, typically a string.
            For Each refCel As KeyValuePair(Of K, V) In referenceCells
                ' The key can name a block; every cell in it is compared with the same expected
                ' value.
                currentRefCell = worksheet.Range(refCel.Key)
                For Each cell In currentRefCell
                    ' One comparison mode applies to the whole list; mixing numeric and formula
                    ' cells needs two calls.
                    Select Case type
                        Case ValueType.NUMERIC
                            If Not (TypeOf cell.Value Is Double) OrElse CDbl(cell.Value) <> Convert.ToDouble(refCel.Value) Then
                                TraceHelp.FinTrace("PreTest", "HasModifiedCells", "ShowDialogAndStartAgain")
                                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
                            End If
                        Case ValueType.FORMULA
                            ' A cell without a formula fails outright, even if its value is right;
                            ' otherwise the formula text must match exactly, so =A1+B1 and =B1+A1
                            ' differ.
                            If cell.HasFormula Then
                                If cell.Formula.ToString <> refCel.Value.ToString Then
                                    TraceHelp.FinTrace("PreTest", "HasModifiedCells", "ShowDialogAndStartAgain")
                                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
                                End If
                            Else
                                TraceHelp.FinTrace("PreTest", "HasModifiedCells", "ShowDialogAndStartAgain")
                                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
                            End If
                        Case ValueType.TEXT
                            ' Compares the displayed text, so the number format matters: 0.5 shown
                            ' as 50% must be expected as "50%".
                            If cell.Text.ToString <> refCel.Value.ToString Then
                                TraceHelp.FinTrace("PreTest", "HasModifiedCells", "ShowDialogAndStartAgain")
                                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
                            End If
                    End Select
                Next
            Next
            TraceHelp.FinTrace("PreTest", "HasModifiedCells", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "HasModifiedCells")
            Throw
        Catch ex As Exception
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction HasModifiedCells du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_HasModifiedCells_Error}
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace("PreTest", "HasModifiedCells")
            Throw exp
        End Try
    End Function

    ''' <summary>
    ''' valueZeroInCells
    ''' </summary>
    Friend Shared Function valueZeroInCells(resources As Client.Plugin.Base.V1.ResourceManager, worksheet As Worksheet, ParamArray refRange As String()) As ReadyState
        ' The message is built only when a zero is found.
        Dim messBoxContent As New MessageBoxContent
        Dim cell As Range = Nothing
        Dim cellErr As Range = Nothing

        TraceHelp.DebutTrace("PreTest", "valueZeroInCells")

        Try
            For Each ref In refRange
                cell = worksheet.Range(ref)
                For Each cellErr In cell
                    ' Only true numeric zeros trigger: text "0" is a String and an empty cell is
                    ' Nothing, so neither fails. Any other number passes.
                    If (TypeOf cellErr.Value Is Double) AndAlso CDbl(cellErr.Value) = 0 Then
                        With messBoxContent
                            .Message = resources.GetStringValue("General_Message_D")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Exclamation
                        End With
                        TraceHelp.FinTrace("PreTest", "valueZeroInCells", "ShowDialogAndStartAgain")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
                    End If
                Next
            Next
            TraceHelp.FinTrace("PreTest", "valueZeroInCells", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "valueZeroInCells")
            Throw
        Catch ex As Exception
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction valueZeroInCells du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_valueZeroInCells_Error}
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace("PreTest", "valueZeroInCells")
            Throw exp
        End Try
    End Function

    ''' <summary>
    ''' TypeCellsOk
    ''' </summary>
    Friend Shared Function TypeCellsOk(resources As Client.Plugin.Base.V1.ResourceManager, worksheet As Worksheet, refRange As String(), typeCell As String, Optional isHour As Boolean = False) As ReadyState
        ' typeCell is a .NET type name compared with the type of each cell's value, and isHour
        ' allows time-formatted numbers.
        Dim messBoxContent As New MessageBoxContent
        Dim cell As Range = Nothing
        Dim cellErr As Range = Nothing

        TraceHelp.DebutTrace("PreTest", "TypeCellsOk")

        Try
            ' Prepared up front because three separate branches below return it.
            With messBoxContent
                .Message = resources.GetStringValue("General_Message_D")
                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Exclamation
            End With

            ' Unlike the sibling checks, refRange is a plain array here, not a ParamArray, because
            ' more parameters follow it.
            For Each ref In refRange
                cell = worksheet.Range(ref)
                For Each cellErr In cell
                    ' The inner Try turns any failure while reading a cell's value into a restart
                    ' directive instead of an exception, so only errors outside it reach the
                    ' wrapping catch.
                    Try
                        ' Empty cells skip the type test, so blank cells pass whatever typeCell
                        ' says.
                        If Not cellErr.Value Is Nothing Then
                            ' Compares the short type name: with typeCell "Double", a number
                            ' passes and text "abc" fails because its value is a String.
                            If cellErr.Value.GetType.Name <> typeCell Then
                                TraceHelp.FinTrace("PreTest", "TypeCellsOk", "ShowDialogAndStartAgain")
                                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
                            End If
                        End If
                    Catch ex As Exception
                        ' Reaching here means reading the cell raised an exception; it is reported
                        ' like a wrong type, and the exception itself is discarded.
                        TraceHelp.FinTrace("PreTest", "TypeCellsOk", "ShowDialogAndStartAgain")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
                    End Try


                    ' A number whose displayed text contains a colon is read as a time and
                    ' rejected unless isHour is True. For example, 0.5 formatted as a time shows
                    ' 12:00 and fails, while 0.5 shown as 0.5 passes.
                    If (TypeOf cellErr.Value Is Double) And isHour = False AndAlso cellErr.Text.ToString.IndexOf(":") <> -1 Then
                        TraceHelp.FinTrace("PreTest", "TypeCellsOk", "ShowDialogAndStartAgain")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
                    End If
                Next
            Next
            TraceHelp.FinTrace("PreTest", "TypeCellsOk", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "TypeCellsOk")
            Throw
        Catch ex As Exception
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction TypeCellsOk du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_TypeCellsOk_Error}
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace("PreTest", "TypeCellsOk")
            Throw exp
        End Try
    End Function


    ''' <summary>
    ''' HasMergedCell
    ''' </summary>
    Friend Shared Function HasMergedCell(resources As Client.Plugin.Base.V1.ResourceManager, worksheet As Worksheet, ParamArray refRange As String()) As ReadyState
        Dim messBoxContent As New MessageBoxContent
        Dim cell As Range = Nothing
        Dim cellErr As Range = Nothing

        TraceHelp.DebutTrace("PreTest", "HasMergedCell")
        Try
            For Each ref In refRange
                cell = worksheet.Range(ref)
                For Each cellErr In cell
                    ' MergeCells is converted to Boolean; the first merged cell in any of the
                    ' given ranges ends the scan with a restart.
                    If Convert.ToBoolean(cellErr.MergeCells) Then
                        With messBoxContent
                            .Message = resources.GetStringValue("General_Message_D")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Exclamation
                        End With

                        TraceHelp.FinTrace("PreTest", "HasMergedCell", "ShowDialogAndStartAgain")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messBoxContent)
                    End If
                Next
            Next
            TraceHelp.FinTrace("PreTest", "HasMergedCell", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "HasMergedCell")
            Throw
        Catch ex As Exception
            Dim exp = New WindowsApplicationException("Une erreur est survenue dans la fonction HasMergedCell du PreTest", ex) _
            With {.ErrorNumber = enuExceptionNumber.PreTest_HasMergedCell_Error}
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace("PreTest", "HasMergedCell")
            Throw exp
        End Try
    End Function

    ''' <summary>
    ''' Codes stamped on WindowsApplicationException.ErrorNumber when a check wraps an unexpected
    ''' exception, one per function so a logged error identifies its source.
    ''' </summary>
    Private Enum enuExceptionNumber
        PreTest_CommonTasks_Error = 12361013
        PreTest_GetWorkBook_Error = 12361022
        PreTest_IsWorkBookActive_Error = 12361023
        PreTest_IsWorkBookHide_Error = 12361024
        PreTest_IsSheetNumberOK_Error = 12361025
        PreTest_IsSheetsNameOK_Error = 12361026
        ''' <summary>
        ''' Both IsCommentOK overloads share this single code; only their message texts differ.
        ''' </summary>
        PreTest_IsCommentOK_Error = 12361027
        PreTest_IsInEditMode_Error = 12361028
        PreTest_isThemeOK_Error = 12361029
        PreTest_IsCaptionWindowCorrect_Error = 12361030
        PreTest_IsChartOK_Error = 12361031
        PreTest_All4SeriesOK_Error = 12361032
        ''' <summary>
        ''' Codes are not contiguous, so they cannot be derived from one another and a new check
        ''' needs its own explicit value.
        ''' </summary>
        PreTest_All5SeriesOK_Error = 12361034
        PreTest_IsShapeOK_Error = 12361040
        PreTest_IsListObjectsNumberOk_Error = 12361041
        PreTest_CountFilterOk_Error = 12361043
        PreTest_IsSheetActive_Error = 12361044
        PreTest_IsPivotTableNumberOK_Error = 12361045
        PreTest_IsShared_Error = 12361046
        PreTest_IsValidCell_Error = 12361053
        PreTest_IsEmptyCell_Error = 12361055
        PreTest_HasModifiedCells_Error = 12361062
        PreTest_valueZeroInCells_Error = 12361105
        PreTest_TypeCellsOk_Error = 12361106
        PreTest_HasMergedCell_Error = 12361107
    End Enum
End Class
End Namespace
