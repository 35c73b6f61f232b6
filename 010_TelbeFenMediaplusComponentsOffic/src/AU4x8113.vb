' Grades one Excel exercise through a fixed lifecycle that the host calls in order: PreInit, Init,
' InitComplete, PreTest, Test, TestComplete. PreInit checks the application and stores the user's
' settings in userParameters, and TestComplete hands them back. Init copies the exercise workbook
' into the working folder and opens it. InitComplete records the expected comments, active cells,
' sheet count and sheet names in workbookManager, and PreTest later checks the open workbook
' against them. Test scores the formulas on the first sheet. Every phase rethrows
' WindowsApplicationException unchanged and wraps any other exception with its own error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

Friend Class AU4x8113
    Inherits AssignedUnitModel

#Region " Members "

    ''' <summary>
    ''' Set at the end of PreInit and passed to RestoreUserParameters in TestComplete. If PreInit
    ''' returns early with a non-Ok state, it is never assigned.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance. InitComplete fills its comment list, active-cell list, sheet
    ''' count and sheet names. PreTest reads the same members, so InitComplete must have run first
    ''' on this instance.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

#End Region

#Region " ErrorNumber Enumerations "

    ''' <summary>
    ''' Each member is written to ErrorNumber of the WindowsApplicationException built in the
    ''' generic catch of the method it is named after. Exceptions that are already
    ''' WindowsApplicationException keep the number they carry.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8113_PreInit_Error = 64509714
        AU4x8113_Init_Error = 64509715
        AU4x8113_InitComplete_Error = 64509716
        AU4x8113_PreTest_Error = 64509717
        AU4x8113_Test_Error = 64509718
        AU4x8113_TestComplete_Error = 64509719
        AU4x8113_CellSourceFormulaOK_Error = 64509720
    End Enum

#End Region

#Region " Constructor "

    Sub New()
        MyBase.New()
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Every instance reports System.Guid.Empty as its identifier.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property
    ''' <summary>
    ''' Casts the inherited pioPaths field to Component.Paths. DirectCast throws
    ''' InvalidCastException if pioPaths holds another type, and passes Nothing through. Init,
    ''' PreTest and TestComplete build their folder and working-file paths from this.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region " PreInit "

    ''' <summary>
    ''' Returns the application check's state unchanged when it is not Ok, skipping CommonTasks, the
    ''' settings save and MyBase.PreInit. Otherwise it runs the common tasks for the application's
    ''' process name, saves the user settings, and returns whatever the base class returns.
    ''' </summary>
    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(MyBase.[GetType].ToString(), "PreInit")
        Try
            Dim stcReadyState As Plugin.Base.AssignedUnit.ReadyState
            ' Must come first, because the later steps assume a valid application.
            stcReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If stcReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "PreInit")
                Return stcReadyState
            End If
            'Sauvegarde et positionnement sur les paramètres
            Dim strApplicationProcessName As String = Resources.ApplicationProcessName
            'Sauvegarde et positionnement sur les paramètres
            My.Component.PreInit.CommonTasks(strApplicationProcessName, Nothing)
            ' The saved settings are what TestComplete restores, so a unit that never reaches this
            ' line restores Nothing.
            userParameters = My.Component.PreInit.SaveUserParameters()
        Catch ex As WindowsApplicationException
            ' Already numbered errors pass up untouched, after the trace is closed so each
            ' DebutTrace keeps a matching FinTrace.
            Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "PreInit")
            Throw
        Catch ex As Exception
            'Erreur(s) lors de la sauvegarde et positionnement sur les paramètres
            Dim newEx As New WindowsApplicationException(("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString), ex)
            ' Any other failure is wrapped with the PreInit number, written to the trace
            ' listeners, and thrown after the trace is closed.
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU4x8113_PreInit_Error)
            System.Diagnostics.Trace.TraceError(("Error : " + newEx.ToString))
            Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "PreInit")
            Throw newEx
        End Try
        Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "PreInit")
        ' Reached only when every step succeeded, so the base class has the final say on the ready
        ' state.
        Return MyBase.PreInit()

    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Copies one file pair, named by the resource keys File_SourceName_1 and
    ''' File_DestinationName_1, from Paths.SourceFilePath to Paths(Resources). It then opens the
    ''' copy from the working path. PreTest rebuilds that path from the same destination key, so the
    ''' two keys and both methods must stay in step.
    ''' </summary>
    Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(MyBase.[GetType].ToString(), "Init")
        ' Declared outside the Try so the Finally block can clear it on every exit path.
        Dim fioFileInfos As FileInfos
        Try

            '----Copy 
            Dim foiFolderInfos As New FolderInfos
            With foiFolderInfos
                ' The source folder comes from a Paths property, while the destination is obtained
                ' by indexing Paths with Resources.
                .SourceFolder = Paths.SourceFilePath
                .DestinationFolder = Paths(Resources)
            End With
            fioFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            foiFolderInfos.FileInfosList.Add(fioFileInfos)
            ' The copy must finish before the Open below, which reads the file under its
            ' destination name.
            FileSystem.FileCopy(foiFolderInfos)

            '-----  Open
            Dim worbook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            worbook.Activate()
            If worbook IsNot Nothing Then
                ' Only the active window is maximized, which is the workbook window because
                ' Activate ran just before.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            ' FinalTasks receives the same destination folder the file was copied to.
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString), ex)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU4x8113_Init_Error)
            System.Diagnostics.Trace.TraceError(("Error : " + newEx.ToString))
            Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "Init")
            Throw newEx
        Finally
            ' Runs on success and on both throw paths.
            fioFileInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region " InitComplete "

    ''' <summary>
    ''' Takes ActiveWorkbook to be the workbook Init opened and activated, and snapshots its
    ''' reference data into workbookManager. The workbook is then saved so the file on disk matches
    ''' the recorded state.
    ''' </summary>
    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(MyBase.[GetType].ToString(), "InitComplete")
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook
        Try

            '----------------------------------
            '--
            '-- Get workbook object in ApplicationManager prope
            '--
            '----------------------------------
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            '----------------------------------
            '--
            '-- Set and add comment in list
            '--
            '----------------------------------
            Dim listComment As List(Of KeyValuePair(Of Integer, String)) = workbookManager.CommentCells
            ' Each entry pairs an integer key with a cell address. Both keys 1 and 2 point to D11,
            ' which is allowed because this is a list, not a dictionary. The same list is later
            ' checked by IsCommentOK in PreTest.
            listComment.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
            listComment.Add(New KeyValuePair(Of Integer, String)(2, "D11"))

            '----------------------------------
            '--
            '-- Create comment
            '--
            '----------------------------------
            My.Component.InitComplete.CreateComment(Resources, workbook, workbookManager.CommentCells)

            '----------------------------------
            '--
            '-- Set and add Active Cell in list
            '--
            '----------------------------------
            Dim listActiveCell As List(Of KeyValuePair(Of Integer, String)) = workbookManager.ActiveCells
            ' Key 2 goes to A1 and key 1 goes to E5, in that order of insertion. E5 is also one of
            ' the two formula cells that CellSourceFormulaOK checks.
            listActiveCell.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            listActiveCell.Add(New KeyValuePair(Of Integer, String)(1, "E5"))

            ' '----------------------------------
            '--
            '-- Set ActiveCell
            '--
            '----------------------------------
            My.Component.InitComplete.ActiveCell(Resources, workbook, workbookManager.ActiveCells)

            '----------------------------------
            '--
            '-- Set the no of Sheets
            '--
            '----------------------------------
            workbookManager.SheetsCount = workbook.Sheets.Count

            '----------------------------------
            '--
            '-- Set the names of Sheets
            '--
            '----------------------------------
            For s As Integer = 1 To workbook.Sheets.Count
                ' Excel's Sheets collection is 1-based, so the loop runs from 1 to Count
                ' inclusive. A sheet that is not a Worksheet, such as a chart sheet, makes the
                ' CType throw, and that error becomes InitComplete_Error. The names are stored in
                ' sheet order for IsSheetsNameOK.
                workbookManager.SheetsNames.Add(CType(workbook.Sheets(s), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next s

            '-----  ReSave
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            ' Closes the trace before rethrowing, the same pattern as the other phases.
            Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString), ex)
            ' This message text matches Init's, so the error number is what tells the two phases
            ' apart.
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU4x8113_InitComplete_Error)
            System.Diagnostics.Trace.TraceError(("Error : " + newEx.ToString))
            Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "InitComplete")
            Throw newEx
        Finally
            ' Clears only the local reference. The workbook itself stays open for the later
            ' phases.
            workbook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "InitComplete")
        ' Returns the base state only after the save succeeded.
        Return MyBase.InitComplete()

    End Function

#End Region

#Region " PreTest "

    ''' <summary>
    ''' Runs the checks in a fixed chain. The first state that is not Ok is returned at once, so the
    ''' later checks do not run. Order matters: the workbook checks use the object produced by
    ''' GetWorkBook, and CellSourceFormulaOK, which can show a dialog, runs last. When every check
    ''' passes, the base PreTest result is returned.
    ''' </summary>
    Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState

        ' Starts as Nothing. The checks after GetWorkBook read this variable once that call has
        ' received it.
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim stcReadyState As Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(MyBase.[GetType].ToString(), "PreTest")
        Try
            ' Shared checks run first. Only if they pass is the application brought forward.
            stcReadyState = My.Component.PreTest.CommonTasks(Resources)
            If stcReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "PreTest")
                Return stcReadyState
            End If

            '----------------------------------
            '--
            '-- Test if the MediaplusTools window is actively
            '--
            '----------------------------------
            My.Component.ApplicationManager.Activate()

            ''''--------------------------------------
            ''''--
            ''''-- Check if the process is in edit mode
            ''''--
            ''''--------------------------------------
            stcReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' Returned before any workbook access, since the state from the edit-mode check is
            ' handed back as-is.
            If stcReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "PreTest")
                Return stcReadyState
            End If

            ''''--------------------------------------
            ''''--
            ''''-- Get workbook
            ''''--
            ''''--------------------------------------
            stcReadyState = My.Component.PreTest.GetWorkBook(Resources, workbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' The working path is built exactly as in Init, from File_DestinationName_1.
            If stcReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "PreTest")
                Return stcReadyState
            End If

            ''''--------------------------------------
            ''''--
            ''''-- Check if workbook is hide
            ''''--
            ''''--------------------------------------
            stcReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            ' Identifies the workbook by its file name rather than by the object obtained above.
            If stcReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "PreTest")
                Return stcReadyState
            End If

            ''''--------------------------------------
            ''''--
            ''''-- Test if workbook is active
            ''''--
            ''''--------------------------------------
            stcReadyState = My.Component.PreTest.IsWorkBookActive(Resources, workbook)
            If stcReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "PreTest")
                Return stcReadyState
            End If

            ''''--------------------------------------
            ''''--
            ''''-- Test if Sheet number is OK
            ''''--
            ''''--------------------------------------
            stcReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, workbook, workbookManager.SheetsCount)
            ' Compares against the count recorded in InitComplete, so a sheet added or deleted by
            ' the user stops the chain here.
            If stcReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "PreTest")
                Return stcReadyState
            End If

            ''''--------------------------------------
            ''''--
            ''''-- Test if Sheets Name is OK
            ''''--
            ''''--------------------------------------
            stcReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, workbook, workbookManager.SheetsNames)
            ' Compares against the names captured in sheet order during InitComplete.
            If stcReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "PreTest")
                Return stcReadyState
            End If

            ''''--------------------------------------
            ''''--
            ''''-- Test if Sheet is active
            ''''--
            ''''--------------------------------------
            stcReadyState = My.Component.PreTest.IsSheetActive(Resources, CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))
            ' Always checks the sheet at index 1, the same sheet Test grades.
            If stcReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "PreTest")
                Return stcReadyState
            End If

            ''''--------------------------------------
            ''''--
            ''''-- Test if Comments is OK
            ''''--
            ''''--------------------------------------
            stcReadyState = My.Component.PreTest.IsCommentOK(Resources, workbook, workbookManager.CommentCells)
            ' Uses the comment list InitComplete filled, in which D11 appears under both keys.
            If stcReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "PreTest")
                Return stcReadyState
            End If

            ''''--------------------------------------
            ''''--
            ''''--Test if the RANGE SELECTION on sheet 1 OK
            ''''--
            ''''--------------------------------------
            stcReadyState = My.Component.PreTest.IsValidCell(Resources, CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"D5:E5"})
            ' The range is passed as a one-element array holding the two-cell range D5:E5.
            If stcReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "PreTest")
                Return stcReadyState
            End If

            ''''--------------------------------------
            ''''--
            ''''--Test the formula of the source cells are ok
            ''''--
            ''''--------------------------------------
            stcReadyState = CellSourceFormulaOK(Resources, workbook)
            ' Its state can be ShowDialogAndStartAgain with a warning message, which is handed to
            ' the caller unchanged.
            If stcReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "PreTest")
                Return stcReadyState
            End If
        Catch ex As WindowsApplicationException
            ' Rethrows with the original stack after closing the trace.
            Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException(("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString), ex)
            ' Errors raised inside CellSourceFormulaOK reach here already wrapped, so they keep
            ' the CellSourceFormulaOK number.
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU4x8113_PreTest_Error)
            System.Diagnostics.Trace.TraceError(("Error : " + newEx.ToString))
            Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "PreTest")
            Throw newEx
        Finally
            ' Clears the local reference on every exit, including the early returns inside the
            ' Try.
            workbook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "PreTest")
        ' Reached only when every check in the chain returned Ok.
        Return MyBase.PreTest()

    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' The caller's result is replaced by a new object before the Try, so it is already reset if an
    ''' exception escapes. All three grading outcomes return Ok; the grade is carried only by
    ''' result.Score, which is 0 or 100, and result.Message. It grades Worksheets(1) of the active
    ''' workbook, not the workbook object from PreTest.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState

        Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim ranged11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim ranged12 As Microsoft.Office.Interop.Excel.Range = Nothing
        ' Both flags start True and are only ever set to False, so one bad row among 6 to 10 is
        ' enough to fail the column.
        Dim blnIsDFormulaOk As Boolean = True
        Dim blnIsEFormulaOk As Boolean = True
        result = New Plugin.Interfaces.AssignedUnit.Result
        Tools.TraceHelp.DebutTrace(MyBase.GetType().ToString(), "Test")
        Try

            '----------------------------------
            '--
            '-- Get workbook object in ApplicationManager prope
            '--
            '----------------------------------
            worksheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Worksheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            ''''--------------------------------------
            ''''--
            ''''-- Test the format of the cells
            ''''--
            ''''--------------------------------------
            For row As Integer = 6 To 10

                ' The formula is compared as exact text. For row 7, D7 must read =B7-C7 and E7
                ' must read =D7/B7. An equivalent formula such as =-C7+B7, or one with spaces,
                ' fails. Because Or does not short-circuit, Formula is read even when HasFormula
                ' is False.
                ranged11 = worksheet.Range("D" & row)
                If Not CBool(ranged11.HasFormula) Or ranged11.Formula.ToString() <> "=B" & row & "-C" & row Then blnIsDFormulaOk = False

                ranged12 = worksheet.Range("E" & row)
                If Not CBool(ranged12.HasFormula) Or ranged12.Formula.ToString() <> "=D" & row & "/B" & row Then blnIsEFormulaOk = False

            Next row
            ' The formula check wins over the D11/E11 check. A sheet that fails both gets
            ' Html_Response_SRF.
            If blnIsDFormulaOk = False Or blnIsEFormulaOk = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(MyBase.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Get range of the specified cell.
            ranged11 = worksheet.Range("D11")
            ' The row formulas have passed by this point. Now D11 and E11 are examined.
            ranged12 = worksheet.Range("E11")

            ' If either D11 or E11 contains any formula, the score is 0 with Html_Response_B. Only
            ' when both hold constants or are empty is the score 100 with HtmlWellDone.
            If CBool(ranged11.HasFormula) Or CBool(ranged12.HasFormula) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(MyBase.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                ' This path falls through to the Ok return after the Try block.
                result.Message = Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            ' Result has already been reset when this rethrow happens.
            Tools.TraceHelp.FinTrace(MyBase.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException(("Une erreur est survenue durant la phase de test de la classe : " + Me.GetType.ToString), ex)
            ' The caller receives this wrapped exception, with result already holding the fresh
            ' object from the start.
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU4x8113_Test_Error)
            System.Diagnostics.Trace.TraceError(("Error : " + newEx.ToString))
            Tools.TraceHelp.FinTrace(MyBase.GetType().ToString(), "Test")
            Throw newEx
        Finally
            ' Clears only the local COM references, on every exit path.
            worksheet = Nothing
            ranged11 = Nothing
            ranged12 = Nothing
        End Try
        Tools.TraceHelp.FinTrace(MyBase.GetType().ToString(), "Test", "Ok")
        ' Reached only on the 100-score path, because both zero-score paths return inside the Try.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region " TestComplete "

    ''' <summary>
    ''' Runs CommonTasks first. If its state is not Ok, it returns that state without closing the
    ''' workbook or restoring settings; when the state is None, it first closes the files in the
    ''' jalralor folders, whose failure state takes precedence. Otherwise it checks edit mode,
    ''' closes the working file, closes other files, restores userParameters, and closes the
    ''' jalralor folder files, stopping at the first non-Ok state.
    ''' </summary>
    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(MyBase.[GetType].ToString(), "TestComplete")
        Try

            ''''--------------------------------------
            ''''--
            ''''-- TestComplete
            ''''--
            ''''--------------------------------------
            Dim stcReadyState As Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If stcReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ''''--------------------------------------
                ''''--
                ''''-- Closes all Excel files in jalralor folder
                ''''--
                ''''--------------------------------------
                If stcReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Receives the working folder and the template folder, both taken from Paths.
                    Dim stcReadyStateBis As Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If stcReadyStateBis.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "TestComplete")
                        Return stcReadyStateBis
                    End If
                End If
                Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "TestComplete")
                ' For a None state whose cleanup succeeded, the original None is what the caller
                ' gets.
                Return stcReadyState
            End If

            ''''--------------------------------------
            ''''--
            ''''-- Check if the process is in edit mode
            ''''--
            ''''--------------------------------------
            stcReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' Edit mode is checked again before anything is closed.
            If stcReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "TestComplete")
                Return stcReadyState
            End If

            ''''--------------------------------------
            ''''--
            ''''-- Close the working file
            ''''--
            ''''--------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ''''--------------------------------------
            ''''--
            ''''--  Close other files than published
            ''''--
            ''''--------------------------------------
            stcReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The CloseWorkingFile call above returns nothing that is checked, whereas this call's
            ' state can stop the method. If it does, userParameters is not restored.
            If stcReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "TestComplete")
                Return stcReadyState
            End If

            ''''--------------------------------------
            ''''--
            ''''-- Restore User Parameters
            ''''--
            ''''--------------------------------------
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            '----------------------------------
            '--
            '-- Closes all Excel files in jalralor folder
            '--
            '----------------------------------
            stcReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' Runs after the settings are restored, so a failure here still leaves the user's
            ' settings back in place.
            If stcReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "TestComplete")
                Return stcReadyState
            End If

        Catch ex As WindowsApplicationException
            ' Unlike the other phases, this method has no Finally block, since it holds no COM
            ' references of its own.
            Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException(("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString), ex)
            ' Wrapped with the TestComplete number after the trace is closed.
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU4x8113_TestComplete_Error)
            System.Diagnostics.Trace.TraceError(("Error : " + newEx.ToString))
            Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "TestComplete")
            Throw newEx
        End Try

        Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "TestComplete")
        ' Reached only when every cleanup step returned Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

#Region " Métier "

#Region " CellSourceFormulaOK"

    ''' <summary>
    ''' Requires D5 to hold exactly =B5-C5 and E5 to hold exactly =D5/B5 on the first sheet, the
    ''' same row patterns Test applies to rows 6 to 10. Any mismatch returns ShowDialogAndStartAgain
    ''' carrying one warning message box. Matching cells return Ok, and unexpected errors are
    ''' wrapped with their own number.
    ''' </summary>
    Private Function CellSourceFormulaOK(ByVal resources As Plugin.Base.V1.ResourceManager, ByVal workbook As Microsoft.Office.Interop.Excel.Workbook) As Plugin.Base.AssignedUnit.ReadyState

        Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        ' Built before the checks, so all three failure branches share the same content: the
        ' General_Message_D text, the warning title, an OK button and a warning icon.
        Dim messageContent As MessageBoxContent = New MessageBoxContent
        Tools.TraceHelp.DebutTrace(MyBase.[GetType].ToString(), "CellSourceFormulaOK")
        Try
            ' Uses the workbook passed in by PreTest, sheet index 1.
            worksheet = CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            messageContent.Message = resources.GetStringValue("General_Message_D")
            messageContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
            messageContent.Buttons = Windows.Forms.MessageBoxButtons.OK
            messageContent.Icon = Windows.Forms.MessageBoxIcon.Warning

            ' Checked first so a constant or empty cell fails before its Formula text is compared.
            ' Or evaluates both HasFormula reads.
            If Not CBool(worksheet.Range("D5").HasFormula) Or Not CBool(worksheet.Range("E5").HasFormula) Then
                Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "CellSourceFormulaOK", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageContent)
            ElseIf worksheet.Range("D5").Formula.ToString() <> "=B5-C5" Then
                Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "CellSourceFormulaOK", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageContent)
            ElseIf worksheet.Range("E5").Formula.ToString() <> "=D5/B5" Then
                Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "CellSourceFormulaOK", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageContent)
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "CellSourceFormulaOK")
            Throw
        Catch ex As Exception
            ' This message omits the class name that the other phase messages add.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la formule des cellules sources", ex)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU4x8113_CellSourceFormulaOK_Error)
            System.Diagnostics.Trace.TraceError(("Error : " + newEx.ToString))
            Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "CellSourceFormulaOK")
            Throw newEx
        Finally
            ' Clears the local reference whether the method returns a state or throws.
            worksheet = Nothing
        End Try
        Tools.TraceHelp.FinTrace(MyBase.[GetType].ToString(), "CellSourceFormulaOK", "Ok")
        ' All three conditions passed, so PreTest continues to its base result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#End Region

End Class
