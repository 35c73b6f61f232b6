' Runs one graded Excel exercise through the lifecycle of an assigned unit. PreInit checks the
' host application and saves the user parameters, Init copies the exercise workbook into the
' working folder and opens it, and InitComplete records a reference snapshot of that workbook.
' PreTest compares the open workbook with that snapshot through a chain of checks, Test grades the
' formula in cell B4 of the first sheet, and TestComplete closes the files and restores the saved
' parameters. State passes between phases through the userParameters and workbookManager fields,
' so PreInit must run before TestComplete and InitComplete before PreTest.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component.ApplicationManager

Imports CO = TelbeFen.Common

Friend Class AU4x8702
    Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' One error number per lifecycle phase, attached to the WindowsApplicationException that a
    ''' phase builds when it wraps an unexpected exception, so a logged error shows which phase
    ''' failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8702_PreInit_Error = 64510438
        AU4x8702_Init_Error = 64510439
        AU4x8702_InitComplete_Error = 64510440
        AU4x8702_PreTest_Error = 64510442
        AU4x8702_Test_Error = 64510444
        AU4x8702_TestComplete_Error = 64510446
    End Enum

#End Region


#Region "Constructeurs"

#End Region

#Region "Proprietes"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Typed view over pioPaths; the getter uses CType, so an object of another type stored there
    ''' raises InvalidCastException on read, while Nothing is returned as Nothing.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Replaced in PreInit by the snapshot from SaveUserParameters and handed back to
    ''' RestoreUserParameters in TestComplete, so the initial instance is only used if PreInit has
    ''' not run.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Holds the reference data (comment cells, active cells, sheet count and names, B5/B6 texts)
    ''' that InitComplete fills and PreTest checks against; its lists are appended to and never
    ''' cleared here.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

#End Region

#Region "methodes"

#Region "Init"

#Region "Init"

    ''' <summary>
    ''' Returns early with the validation state when the host application is not valid, so
    ''' CommonTasks and the parameter snapshot only run against a valid application; on success the
    ''' base class result is returned.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' Any state other than Ok is returned to the caller as is; FinTrace is called before
            ' every return so each DebutTrace is closed.
            Dim ready As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(resources)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ready
            End If

            Dim processName As String
            processName = resources.ApplicationProcessName

            ' au101 starts as Nothing and is passed to CommonTasks together with the process name
            ' taken from resources.
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(processName, au101)

            'Save User Parameters before first AU execution
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As CO.Exceptions.WindowsApplicationException
            ' Exceptions already of the common type are rethrown with Throw, which keeps their
            ' stack trace and error number unchanged.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and the PreInit error number,
            ' logged through Trace.TraceError, then thrown in place of the original, which stays
            ' reachable as the inner exception.
            Dim excep As New CO.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            excep.ErrorNumber = enuExceptionNumber.AU4x8702_PreInit_Error
            Trace.TraceError("Error : " & excep.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw excep
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Copies the exercise file from the source folder into the working folder, opens the copy in
    ''' Excel, maximizes its window and runs the shared final tasks; the same File_DestinationName_1
    ''' key is used later in PreTest, so both phases point at this copy.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileCopy As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Try

            ' Source is the package folder given by SourceFilePath and destination is the folder
            ' returned by the Paths default property for these resources.
            Dim folderCopy As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos With {
            .SourceFolder = Me.Paths.SourceFilePath(),
            .DestinationFolder = Me.Paths(resources)
            }
            ' Only one file is listed, so FileCopy copies exactly that source name to its
            ' destination name.
            fileCopy = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
            folderCopy.FileInfosList.Add(fileCopy)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderCopy)

            'Ouverture du fichier
            Dim workbook0 As Microsoft.Office.Interop.Excel.Workbook = Application.Workbooks.Open(Me.Paths.WorkingFile(resources, resources.GetStringValue("File_DestinationName_1")))
            workbook0.Activate()
            If workbook0 IsNot Nothing Then
                ' Maximizes the active window, which is the window of the workbook just activated.
                Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            ' Runs after the workbook is open and maximized, receiving the same destination folder
            ' used for the copy.
            My.Component.Init.FinalTasks(Me.Paths(resources))

        Catch ex As CO.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim excep As New CO.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            excep.ErrorNumber = enuExceptionNumber.AU4x8702_Init_Error
            Trace.TraceError("Error : " & excep.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw excep
        Finally
            ' Clearing the local in Finally releases the file description whether the copy and
            ' open succeeded or threw.
            fileCopy = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Builds the reference snapshot that PreTest compares against, then saves the workbook so the
    ''' file on disk matches that snapshot.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            wb = Application.ActiveWorkbook
            ' Each pair holds an integer key and a cell address; CreateComment reads this list
            ' right after it is filled.
            Dim commentCellsList = workbookManager.CommentCells
            commentCellsList.Add(New KeyValuePair(Of Integer, String)(1, "D8"))
            commentCellsList.Add(New KeyValuePair(Of Integer, String)(2, "K84"))
            commentCellsList.Add(New KeyValuePair(Of Integer, String)(3, "G21"))

            'Saisi de commentaire dans les celules
            My.Component.InitComplete.CreateComment(resources, wb, workbookManager.CommentCells)

            ' Keys are added in the order 3, 2, 1, and ActiveCell receives the list in that order.
            Dim activeCellsList = workbookManager.ActiveCells
            activeCellsList.Add(New KeyValuePair(Of Integer, String)(3, "A1"))
            activeCellsList.Add(New KeyValuePair(Of Integer, String)(2, "A80"))
            activeCellsList.Add(New KeyValuePair(Of Integer, String)(1, "A1"))

            My.Component.InitComplete.ActiveCell(resources, wb, workbookManager.ActiveCells)

            ' The count and the names are read in sheet order from 1 to Count, giving the expected
            ' values for IsSheetNumberOK and IsSheetsNameOK in PreTest.
            workbookManager.SheetsCount = wb.Sheets.Count
            For i As Integer = 1 To wb.Sheets.Count
                workbookManager.SheetsNames.Add(CType(wb.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            'Cellules du vérificateur
            ws = wb.Worksheets(1)
            ' Stores the displayed text (Range.Text), not the underlying value, of B5 and B6 on
            ' the first worksheet; PreTest later compares with ValueType.TEXT, so a change of
            ' number format counts as a modification.
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("B5", ws.Range("B5").Text.ToString))
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("B6", ws.Range("B6").Text.ToString))

            ' Saves only after the comments, active cells and reference texts are in place, so the
            ' saved file and the recorded snapshot agree.
            Application.ActiveWorkbook.Save()

        Catch ex As CO.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim excep As New CO.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            excep.ErrorNumber = enuExceptionNumber.AU4x8702_InitComplete_Error
            Trace.TraceError("Error : " & excep.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw excep
        Finally
            ' Both Excel references are cleared on every exit path, including the
            ' wrapped-exception path.
            wb = Nothing
            ws = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

#End Region
#Region "PreTest"

    ''' <summary>
    ''' Runs the checks one after another and returns the first state that is not Ok, so later
    ''' checks only run when all earlier ones passed; if all pass, the base class result is
    ''' returned.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ready As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Shared checks come first; a non-Ok state here stops the chain before Excel is
            ' activated.
            ready = My.Component.PreTest.CommonTasks(resources)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' Excel is brought to the front before the edit-mode check, and that check comes
            ' before any workbook access.
            My.Component.ApplicationManager.Activate()
            ready = My.Component.PreTest.IsInEditMode(resources)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' wb starts as Nothing and is first handed to GetWorkBook along with the working file
            ' path built from the same destination name as in Init; every later check reads wb.
            ready = My.Component.PreTest.GetWorkBook(resources, wb, Me.Paths.WorkingFile(resources, resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' Checks the workbook by its file name from resources rather than through wb.
            ready = My.Component.PreTest.IsWorkBookHide(resources, resources.GetStringValue("File_DestinationName_1"))
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ready = My.Component.PreTest.IsWorkBookActive(resources, wb)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' Compares with the sheet count recorded in InitComplete; if InitComplete has not run,
            ' the expected count is the default held by workbookManager.
            ready = My.Component.PreTest.IsSheetNumberOK(resources, wb, workbookManager.SheetsCount)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' Compares with the names recorded in InitComplete, in sheet order.
            ready = My.Component.PreTest.IsSheetsNameOK(resources, wb, workbookManager.SheetsNames)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' Requires the first sheet to be the active one, the sheet Test later reads B4 from.
            ready = My.Component.PreTest.IsSheetActive(resources, wb.Sheets(1))
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' Checks the comments created in InitComplete, using the same list of keys and
            ' addresses.
            ready = My.Component.PreTest.IsCommentOK(resources, wb, workbookManager.CommentCells)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' B5:B6 on the first sheet is checked for empty cells and then for valid cells before
            ' the modification check.
            ready = My.Component.PreTest.IsEmptyCell(resources, wb.Sheets(1), {"B5:B6"})
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ready = My.Component.PreTest.IsValidCell(resources, wb.Sheets(1), {"B5:B6"})
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' Compares the current displayed text of B5 and B6 with the texts stored in
            ' InitComplete.
            ready = My.Component.PreTest.HasModifiedCells(Of String, String)(resources, wb.Sheets(1), workbookManager.CellsReferenceText, My.Component.PreTest.ValueType.TEXT)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

        Catch ex As CO.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim excep As New CO.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            excep.ErrorNumber = enuExceptionNumber.AU4x8702_PreTest_Error
            Trace.TraceError("Error : " & excep.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw excep
        Finally
            wb = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function


#End Region
#Region "Test"

    ''' <summary>
    ''' Grades B4 on the first sheet of the active workbook through four checks in a fixed order;
    ''' the first failure sets Score 0 with its own message key and returns an Ok state, so a wrong
    ''' answer is a normal graded result rather than an error, and only passing all four gives Score
    ''' 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim r As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim _common As New Tools.Common
        ' result is replaced at entry, so a caller never sees a result from an earlier call.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            r = CType(Application.ActiveWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Range("B4")
            ' A constant typed over the formula fails here with message Html_Response_SRF, before
            ' the value is looked at.
            If Not CBool(r.HasFormula) Then
                'La formule sur la cellule "B4" a été supprimée
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A formula that evaluates to an Excel error value gets Html_Response_B, so the
            ' numeric check below never sees an error.
            If _common.IsXLCVErr(r) Then
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' OrElse stops the check when Value is not a Double (empty, text), so CDbl only runs
            ' on numbers; the number is rounded to 5 decimals first, so 1.086114 passes while
            ' 1.08612 fails.
            If Not TypeOf (r.Value) Is Double OrElse System.Math.Round(CDbl(r.Value), 5) <> 1.08611 Then
                'la cellule ne contient pas "1,08611" => Erreur sur cette cellule
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The displayed text is compared exactly, so a correct number shown with a different
            ' format still fails with Html_Response_D.
            If r.Text.ToString <> "26:04:00" Then
                'la cellule ne contient pas "26:04:00" => Erreur sur cette cellule
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only after all four checks on B4 passed.
            result.Score = 100
            result.Message = resources.HtmlWellDone

        Catch ex As CO.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim excep As New CO.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            excep.ErrorNumber = enuExceptionNumber.AU4x8702_Test_Error
            Trace.TraceError("Error : " & excep.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw excep
        Finally
            ' The range reference and the helper are cleared on every exit path, including the
            ' early returns for a wrong answer.
            r = Nothing
            _common = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Unlike the other phases, Test returns a new Ok state rather than the base class result.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region
#Region "TestComplete"

    ''' <summary>
    ''' Closes the working file and other files, restores the user parameters saved in PreInit and
    ''' closes the files in the working and template folders, returning the first state that is not
    ''' Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim ready As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(resources)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks returns None, the files in the working and template folders are
                ' closed before returning; a failure of that close is returned in place of None,
                ' and any other non-Ok state is returned without closing.
                If ready.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeReady As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(resources), Me.Paths.TemplateFolder(resources), resources)
                    If closeReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReady
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

            ' Same edit-mode check as in PreTest, run before any file is closed.
            ready = My.Component.PreTest.IsInEditMode(resources)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

            ' The state returned here is not inspected, so the steps below run whatever the close
            ' reports.
            My.Component.TestComplete.CloseWorkingFile(resources, 1, True)

            ready = My.Component.TestComplete.CloseOtherFiles(resources)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

            ' Restores the snapshot taken by SaveUserParameters in PreInit.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Last step, after the parameters are restored; a non-Ok state is returned, otherwise
            ' the base class result is.
            ready = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(resources), Me.Paths.TemplateFolder(resources), resources)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

        Catch ex As CO.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim excep As New CO.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            excep.ErrorNumber = enuExceptionNumber.AU4x8702_TestComplete_Error
            Trace.TraceError("Error : " & excep.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw excep
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

#End Region


#End Region


#End Region
End Class
