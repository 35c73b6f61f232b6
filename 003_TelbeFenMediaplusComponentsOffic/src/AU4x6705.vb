' Grades an Excel exercise in which cell E9 on the third worksheet must hold an IF formula that
' turns the number in E7 into one of three texts, with the split at 600 and 1200. The stages must
' run in the order PreInit, Init, InitComplete, PreTest, Test, TestComplete, because they share
' state. PreInit saves the user parameters, and Init copies and opens the working workbook.
' InitComplete records a baseline in _workbookManager: comments, active cells, sheet count and
' names, and the E7 formula. PreTest checks the workbook against that baseline, Test scores the
' formula, and TestComplete closes files and restores the saved parameters. Every stage wraps
' unexpected errors in a WindowsApplicationException that carries its own error number.
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports XL = Microsoft.Office.Interop.Excel
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.Traces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Class AU4x6705
    Inherits AssignedUnitModel

#Region " Declaration "

    ''' <summary>
    ''' Parameters captured by SaveUserParameters in PreInit and handed back to
    ''' RestoreUserParameters in TestComplete. The field is Nothing until PreInit reaches that call.
    ''' </summary>
    Private _userParameters As Tools.UserParameters
    ''' <summary>
    ''' Local-language formula text of E7, captured at the start of Test. isTextConditionOK writes
    ''' it back into E7 after each trial value, so it must be set before any trial runs.
    ''' </summary>
    Private _initialValueE7 As String = String.Empty


    ''' <summary>
    ''' Workbook manager of the Assigned unit
    ''' </summary>
    Private _workbookManager As New Tools.WorkbookManager

#End Region

    ''' <summary>
    ''' Return AU GUID
    ''' </summary>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base class's pioPaths. The getter casts it to Component.Paths, so the
    ''' base value must be of that type or the cast throws.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Error numbers attached to the WindowsApplicationException that a stage raises when it wraps
    ''' an unexpected error. There is one value per method, so a logged number identifies the
    ''' failing stage.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6705_PreInit_Error = 12360861
        AU4x6705_Init_Error = 12360862
        AU4x6705_InitComplete_Error = 12360863
        AU4x6705_PreTest_Error = 12360864
        AU4x6705_Test_Error = 12360865
        AU4x6705_TestComplete_Error = 12360866
        AU4x6705_isTextConditionOK_Error = 12360867

    End Enum

    ''' <summary>
    ''' Checks that the target application is valid, runs shared start-up tasks for the
    ''' application's process, and keeps the user's parameters for later restoration. A non-Ok state
    ''' from the validity check is returned at once, skipping the other tasks; otherwise the result
    ''' comes from the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim l_preInitAUReturn As Client.Plugin.Base.AssignedUnit.ReadyState
        Try

            l_preInitAUReturn = My.Component.PreInit.IsValidApplication(Resources)
            If l_preInitAUReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return l_preInitAUReturn
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName(), Nothing)
            _userParameters = My.Component.PreInit.SaveUserParameters

        Catch ex As WindowsApplicationException
            ' Already-wrapped errors pass through unchanged, so their original error number
            ' survives; this branch only adds the FinTrace that pairs with DebutTrace.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other error is wrapped with the PreInit error number, logged through Trace and
            ' rethrown; the same pattern closes the other methods below.
            Dim l_applicationException As WindowsApplicationException
            l_applicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            l_applicationException.ErrorNumber = CInt(enuExceptionNumber.AU4x6705_PreInit_Error)
            Trace.TraceError("Error : " & l_applicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw l_applicationException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the source exercise file to the working folder under its destination name, opens that
    ''' copy in Excel, maximizes its window and runs the shared final tasks. Both file names come
    ''' from the resource keys File_SourceName_1 and File_DestinationName_1, and PreTest uses the
    ''' same destination name again to locate the workbook.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim myWorkbook As XL.Workbook = Nothing
        Dim l_fileInfos As FileInfos
        Dim l_folderInfos As FolderInfos
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            l_folderInfos = New FolderInfos
            ' The source folder comes from SourceFilePath and the destination from the Paths
            ' default member indexed by Resources. The workbook opened below uses
            ' Paths.WorkingFile with the same destination name, so the copy and the opened file
            ' must resolve to the same place.
            l_folderInfos.SourceFolder = Me.Paths.SourceFilePath()
            l_folderInfos.DestinationFolder = Me.Paths(Resources)

            l_fileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            l_folderInfos.FileInfosList.Add(l_fileInfos)

            ' Acces au Fichier de travail
            Client.Plugin.Base.Component.FileSystem.FileCopy(l_folderInfos)

            ' The copy must have finished before this open, since the workbook is read from the
            ' working location and not from the source.
            myWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            myWorkbook.Activate()

            If myWorkbook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XL.XlWindowState.xlMaximized
            End If

            ' Instructions après ouverture du classeur
            My.Component.Init.FinalTasks(Me.Paths(Resources))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim l_applicationException As WindowsApplicationException
            l_applicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            l_applicationException.ErrorNumber = CInt(enuExceptionNumber.AU4x6705_Init_Error)
            Trace.TraceError("Error : " & l_applicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw l_applicationException
        Finally
            ' Finally drops the local references on every exit path, including after a rethrow.
            myWorkbook = Nothing
            l_fileInfos = Nothing
            l_folderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Records the baseline that PreTest later compares against, using the active workbook that
    ''' Init opened. It sets up cell comments and active cells, stores the sheet count and names,
    ''' and keeps the formula text of E7 on the third sheet. The workbook is saved afterwards, so
    ''' the file on disk carries the comments and active cells just applied.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim sheetIndex As Integer

        Dim ws As XL.Worksheet = Nothing
        Dim wb As XL.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Nb de feuilles du workbook, valeurs des cellules du workbook
            Try
                wb = My.Component.ApplicationManager.Application.ActiveWorkbook


                ' Associates commnent with cell
                _workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D8"))
                ' Entries are appended and never cleared, so a second InitComplete on the same
                ' instance would leave duplicate pairs. The same list is passed to IsCommentOK in
                ' PreTest.
                _workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "K84"))
                _workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(3, "G21"))
                My.Component.InitComplete.CreateComment(Resources, wb, _workbookManager.CommentCells)


                'Cellules actives
                _workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "B3"))
                ' The active-cell pairs use the same integer-to-address form as the comment pairs
                ' and are handed to ActiveCell right after being added.
                _workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "F78"))
                _workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(3, "A1"))
                My.Component.InitComplete.ActiveCell(Resources, wb, _workbookManager.ActiveCells)

                ' Sheet count and names are captured after the comment and active-cell setup;
                ' PreTest uses them to detect added, removed or renamed sheets.
                _workbookManager.SheetsCount = wb.Sheets.Count()

                ' Excel's Sheets collection is 1-based, so the loop runs from 1 to Count. Each
                ' sheet is cast to Worksheet, so a chart sheet would make the cast throw and end
                ' in the InitComplete error.
                For sheetIndex = 1 To wb.Sheets.Count
                    'Save the sheet's name in a Collection
                    _workbookManager.SheetsNames.Add(CType(wb.Sheets(sheetIndex), XL.Worksheet).Name)
                Next

                ' Index 3 is the third sheet in workbook order, the same sheet that PreTest and
                ' Test read E7 and E9 from.
                ws = CType(wb.Sheets(3), XL.Worksheet)

                ' The E7 formula is stored under the key "E7" so that HasModifiedCells in PreTest
                ' can compare it with the cell's current formula.
                _workbookManager.CellsReferenceFormula.Add(New KeyValuePair(Of String, String)("E7", ws.Range("E7").Formula.ToString))

                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Throw
            Catch ex As Exception
                Dim l_applicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                l_applicationException.ErrorNumber = CInt(enuExceptionNumber.AU4x6705_InitComplete_Error)
                Trace.TraceError("Error : " & l_applicationException.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Throw l_applicationException
            End Try
        Finally
            wb = Nothing
            ws = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs a chain of readiness checks before grading and returns the first non-Ok state, so a
    ''' check runs only when every earlier one passed. Excel is activated before the edit-mode
    ''' check, and the workbook is fetched before the checks that read myWorkbook. The sheet count
    ''' and name checks come before the checks that index the third sheet. If all checks pass, the
    ''' base PreTest supplies the result.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim preTestAUReturn As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myWorkbook As XL.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            preTestAUReturn = My.Component.PreTest.CommonTasks(Resources)
            If preTestAUReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestAUReturn
            End If

            ' Brings Excel forward between the common tasks and the edit-mode check.
            My.Component.ApplicationManager.Activate()

            preTestAUReturn = My.Component.PreTest.IsInEditMode(Resources)
            If preTestAUReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestAUReturn
            End If

            ' Locates the working workbook by the same path that Init opened; the checks that
            ' follow read myWorkbook.
            preTestAUReturn = My.Component.PreTest.GetWorkBook(Resources, myWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If preTestAUReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestAUReturn
            End If

            preTestAUReturn = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If preTestAUReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestAUReturn
            End If


            preTestAUReturn = My.Component.PreTest.IsWorkBookActive(Resources, myWorkbook)
            If preTestAUReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestAUReturn
            End If

            'Check if the workbook has the same number of sheets as the original one.
            preTestAUReturn = My.Component.PreTest.IsSheetNumberOK(Resources, myWorkbook, _workbookManager.SheetsCount)
            If preTestAUReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestAUReturn
            End If

            'Check if the workbook contains all the sheets with the good names
            preTestAUReturn = My.Component.PreTest.IsSheetsNameOK(Resources, myWorkbook, _workbookManager.SheetsNames)
            If preTestAUReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestAUReturn
            End If


            ' Sheet 3 is addressed by position, which relies on the sheet count and name checks
            ' above having passed.
            preTestAUReturn = My.Component.PreTest.IsSheetActive(Resources, CType(myWorkbook.Sheets(3), XL.Worksheet))
            If preTestAUReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestAUReturn
            End If

            ' Compares the workbook's comments with the pairs that InitComplete stored.
            preTestAUReturn = My.Component.PreTest.IsCommentOK(Resources, myWorkbook, _workbookManager.CommentCells)
            If preTestAUReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestAUReturn
            End If

            'Check if the cell reference is User Modifiable
            preTestAUReturn = My.Component.PreTest.IsValidCell(Resources, CType(myWorkbook.Sheets(3), XL.Worksheet), {"E7"})
            If preTestAUReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestAUReturn
            End If


            'Check if the cell reference is a the good type
            preTestAUReturn = My.Component.PreTest.TypeCellsOk(Resources, CType(myWorkbook.Sheets(3), XL.Worksheet), {"E7"}, "Double", False)
            If preTestAUReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestAUReturn
            End If

            'Check if cell 'E7' Formula has been modified
            preTestAUReturn = My.Component.PreTest.HasModifiedCells(Resources, CType(myWorkbook.Sheets(3), XL.Worksheet), _workbookManager.CellsReferenceFormula, My.Component.PreTest.ValueType.FORMULA)
            If preTestAUReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestAUReturn
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim l_applicationException As WindowsApplicationException
            l_applicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            l_applicationException.ErrorNumber = CInt(enuExceptionNumber.AU4x6705_PreTest_Error)
            Trace.TraceError("Error : " & l_applicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw l_applicationException
        Finally
            myWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Scores the formula in E9 of the third sheet. It rejects a cell without a formula, one
    ''' showing an error value, a formula without the localized IF name, or one missing either 600
    ''' or 1200. It then tries the E7 values 580, 650 and 1250 and checks the text E9 shows each
    ''' time. Any failure sets Score 0 with the matching message and returns, while passing
    ''' everything gives Score 100 with the well-done message. A graded answer returns ReadyState Ok
    ''' either way, since the outcome travels in result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim myWorkbook As XL.Workbook = Nothing
        Dim CurrentSheet As XL.Worksheet = Nothing
        Dim CurrentCellFormat As XL.Range = Nothing
        Dim CurrentCellValue As XL.Range = Nothing

        Dim svgObject As Tools.Common = New Tools.Common
        Dim stringWithOtherChar As String = String.Empty
        Dim FirstFormula As String = String.Empty


        ' A fresh Result is created before anything can fail, so the caller's ByRef argument never
        ' keeps an earlier result.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            myWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' Despite their names, CurrentCellValue is E9, the answer cell holding the formula,
            ' and CurrentCellFormat is E7, the input cell whose value the trials change.
            CurrentSheet = CType(myWorkbook.Sheets(3), XL.Worksheet)
            CurrentCellValue = CurrentSheet.Range("E9")
            CurrentCellFormat = CurrentSheet.Range("E7")

            ' Save initial value
            _initialValueE7 = CurrentCellFormat.FormulaLocal.ToString()

            'Fails if there is no formula
            If Not CBool(CurrentCellValue.HasFormula) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Runs after the formula check, so a cell with no formula is reported as
            ' Html_Response_A and not as an error value.
            If svgObject.IsXLCVErr(CurrentCellValue) = True Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Supress all characters that editor could add
            stringWithOtherChar = svgObject.SimplifiedSigns(CurrentCellValue.Formula.ToString().ToLower)

            'Get IF function for the current culture
            FirstFormula = Tools.ResourceManager.GetIfFunction(My.Component.ApplicationManager.GetThreadLanguage()).ToLower

            'Check IF function
            If stringWithOtherChar.ToLower().IndexOf(FirstFormula) = -1 Then

                ' The IF name is searched as a substring of the simplified, lowercased formula, so
                ' its position and arguments are not checked here.
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                result.Score = 0
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Check if 600 and 1200 won't be interpreted have been used
            If stringWithOtherChar.ToLower().IndexOf("600") = -1 Or stringWithOtherChar.ToLower().IndexOf("1200") = -1 Then
                ' Or evaluates both searches, and the test fails when either number is absent; for
                ' example, a formula containing 600 but not 1200 gets Html_Response_E.
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                result.Score = 0
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'First case
            CurrentSheet.Range("E7").Value = 580
            ' 580 is below 600, so isTextConditionOK expects the Var_Text1 text in E9. On a
            ' mismatch it has already set the message, and this method only adds Score 0.
            If isTextConditionOK(CurrentCellFormat, CurrentCellValue, result) = False Then
                result.Score = 0
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Second case
            CurrentSheet.Range("E7").Value = 650
            ' 650 is neither below 600 nor above 1200, so Var_Text2 is expected. The previous
            ' trial has already restored E7 before this value is written.
            If isTextConditionOK(CurrentCellFormat, CurrentCellValue, result) = False Then
                result.Score = 0
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Thirs case
            CurrentSheet.Range("E7").Value = 1250
            ' 1250 is above 1200, so Var_Text3 is expected. isTextConditionOK treats exactly 600
            ' and 1200 as the middle range, but no trial uses those values.
            If isTextConditionOK(CurrentCellFormat, CurrentCellValue, result) = False Then
                result.Score = 0
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every check and all three trials have passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim l_applicationException As WindowsApplicationException
            l_applicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            l_applicationException.ErrorNumber = CInt(enuExceptionNumber.AU4x6705_Test_Error)
            Trace.TraceError("Error : " & l_applicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw l_applicationException
        Finally
            ' Only local references are cleared here; isTextConditionOK has already restored E7
            ' after each trial.
            myWorkbook = Nothing
            CurrentSheet = Nothing
            CurrentCellValue = Nothing
            CurrentCellFormat = Nothing
            svgObject = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes the exercise and returns Excel to the user's state. After the common tasks and an
    ''' edit-mode check, it closes the working file and any other files and restores the parameters
    ''' that PreInit saved. It then closes files under Paths(Resources) and Paths.TemplateFolder.
    ''' Each checked step returns its non-Ok state at once, skipping the rest.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim testCompleteAUReturn As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If testCompleteAUReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from the common tasks still triggers the folder cleanup. The
                ' cleanup's own failure state takes priority; otherwise the original None is
                ' returned. Other non-Ok states return without cleanup.
                If testCompleteAUReturn.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim l_assignedUnitTestCompleteKo As Client.Plugin.Base.AssignedUnit.ReadyState
                    l_assignedUnitTestCompleteKo = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If l_assignedUnitTestCompleteKo.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return l_assignedUnitTestCompleteKo
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testCompleteAUReturn
            End If
            testCompleteAUReturn = My.Component.PreTest.IsInEditMode(Resources)
            If testCompleteAUReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testCompleteAUReturn
            End If

            ' Its return value is not checked, so the flow goes on to CloseOtherFiles whatever it
            ' reports.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            testCompleteAUReturn = My.Component.TestComplete.CloseOtherFiles(Resources)
            If testCompleteAUReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testCompleteAUReturn
            End If


            ' Runs after the files are closed and relies on _userParameters from PreInit.
            My.Component.TestComplete.RestoreUserParameters(_userParameters)

            testCompleteAUReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If testCompleteAUReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testCompleteAUReturn
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim l_applicationException As WindowsApplicationException
            l_applicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            l_applicationException.ErrorNumber = CInt(enuExceptionNumber.AU4x6705_TestComplete_Error)
            Trace.TraceError("Error : " & l_applicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw l_applicationException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Test the text shown in E9 for the value of E7 (below 600, above 1200, or between)
    ''' </summary>
    ''' <param name="cellE7">The active cell, where the user changes its value.</param>
    ''' <param name="cellE9">The cell containing the condition</param>
    ''' <param name="result">Test result</param>
    ''' <returns>True if the condition is respected, False otherwise</returns>
    Private Function isTextConditionOK(ByVal cellE7 As XL.Range, ByVal cellE9 As XL.Range, ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Boolean
        ' The Finally block writes _initialValueE7 back into E7 on every exit, whether success,
        ' mismatch or error, so each trial starts from the original content. FormulaLocal is used
        ' for both capture and restore, so the text round-trips in the user's language.
        TraceHelp.DebutTrace(Me.GetType.ToString, "isTextConditionOK")
        Try
            ' Reads back the trial value that Test just wrote into E7. A non-numeric E7 makes the
            ' conversion throw, which ends in the isTextConditionOK error.
            Dim valueE7 As Double = CType(cellE7.Value, Double)

            ' Exact bounds fall to Case Else: 600 and 1200 both expect Var_Text2. Only values
            ' strictly below 600 expect Var_Text1, and only values strictly above 1200 expect
            ' Var_Text3. For example, 580 selects the first case and 1250 the second.
            Select Case valueE7

                Case Is < 600
                    'Check is the condition is true
                    If (cellE9.Value.ToString().ToLower() <> Resources.GetStringValue("Var_Text1").ToLower()) Then
                        ' Texts are compared after ToString and lowercasing, so E9 must show
                        ' exactly the resource text apart from letter case. The same rule holds in
                        ' the other two cases.
                        result.Message = Resources.GetStringValue("Html_Response_B")
                        TraceHelp.FinTrace(Me.GetType.ToString, "isTextConditionOK", "Html_Response_B")
                        Return False
                    End If
                Case Is > 1200
                    'Check is the condition is true
                    If (cellE9.Value.ToString().ToLower() <> Resources.GetStringValue("Var_Text3").ToLower()) Then
                        result.Message = Resources.GetStringValue("Html_Response_D")
                        TraceHelp.FinTrace(Me.GetType.ToString, "isTextConditionOK", "Html_Response_D")
                        Return False
                    End If
                Case Else
                    'Check is the condition is true
                    If (cellE9.Value.ToString().ToLower() <> Resources.GetStringValue("Var_Text2").ToLower()) Then
                        result.Message = Resources.GetStringValue("Html_Response_C")
                        TraceHelp.FinTrace(Me.GetType.ToString, "isTextConditionOK", "Html_Response_C")
                        Return False
                    End If
            End Select

            ' Reached when the shown text matches the expected one for the range; result is left
            ' untouched in that case.
            TraceHelp.FinTrace(Me.GetType.ToString, "isTextConditionOK", "True")
            Return True

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isTextConditionOK")
            Throw
        Catch ex As Exception
            Dim l_applicationException As WindowsApplicationException
            l_applicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du isTextConditionOK de la classe : " & Me.GetType.ToString, ex)
            l_applicationException.ErrorNumber = CInt(enuExceptionNumber.AU4x6705_isTextConditionOK_Error)
            Trace.TraceError("Error : " & l_applicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "isTextConditionOK")
            Throw l_applicationException
        Finally
            'Set Debut value
            cellE7.FormulaLocal = _initialValueE7
        End Try
    End Function
End Class
