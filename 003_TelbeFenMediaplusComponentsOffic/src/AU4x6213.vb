' Grades one Excel exercise through the assigned-unit lifecycle that the base class drives:
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. Init copies the exercise workbook
' into the working folder and opens it. InitComplete places comments and active cells, snapshots
' reference values from columns K and L, the sheet count and the sheet names into the shared
' bookManager, then saves. PreTest compares the live workbook against that snapshot and stops at
' the first check that is not Ok, and Test scores C5:C11 and the copied cells with four ordered
' checks. TestComplete closes the files, restores the user parameters saved in PreInit and then
' drops bookManager, so the snapshot lives from InitComplete until a TestComplete that gets
' through.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component.MSOffice
Imports Microsoft.Office.Interop.Excel
Imports Base = TelbeFen.Mediaplus.Client.Plugin.Base
Imports Plugin = TelbeFen.Mediaplus.Client.Plugin
Imports Exceptions = TelbeFen.Common.Exceptions

''' <summary>
''' Every phase override follows one pattern: trace entry, rethrow a WindowsApplicationException as
''' is, wrap any other exception with a phase-specific number from enuExceptionNumber, trace exit,
''' and on success return the base class result.
''' </summary>
Friend Class AU4x6213
    Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' Error numbers stamped on the wrapped exception, one per phase or grading helper, so a traced
    ''' error tells which step failed.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU4x6213_PreInit_Error = 12360478

        AU4x6213_Init_Error = 12360479

        AU4x6213_InitComplete_Error = 12360480

        AU4x6213_PreTest_Error = 1236048

        AU4x6213_Test_Error = 12360482

        AU4x6213_TestComplete_Error = 12360483

        AU4x6213_HasErrorValue_Error = 12360991

        AU4x6213_HasFormula_Error = 12360485

        AU4x6213_HasCorrectValues_Error = 12360992

        AU4x6213_HasCorrectCopy_Error = 12360993

    End Enum

#End Region

#Region "Declarations"

    ''' <summary>
    ''' Filled by PreInit and handed back to RestoreUserParameters by TestComplete; stays Nothing if
    ''' PreInit returned early on a non-Ok application check.
    ''' </summary>
    Private savedParameters As UserParameters

    ''' <summary>
    ''' Snapshot shared across phases: InitComplete fills its lists, while PreTest and
    ''' HasCorrectCopy read them. It is created once with the instance and set to Nothing at the end
    ''' of a TestComplete that gets through, after which InitComplete, PreTest or Test on this
    ''' instance would hit a null reference.
    ''' </summary>
    Private bookManager As New WorkbookManager

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Typed view of the inherited pioPaths field; CType throws InvalidCastException if that field
    ''' holds an object of another type.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods"

#Region "Methods / AU"

    ''' <summary>
    ''' Checks that the target application is usable before anything else; a non-Ok result from
    ''' IsValidApplication returns at once, skipping CommonTasks and the saving of user parameters.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim output As Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources())

            If output.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return output
            End If

            Dim strApplicationProcessName As String = Me.Resources.ApplicationProcessName
            Dim Component_AU101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(strApplicationProcessName, Component_AU101)

            ' Captures the user's current settings here, before Init opens the exercise and
            ' maximizes its window, so TestComplete can put them back.
            savedParameters = My.Component.PreInit.SaveUserParameters()

        Catch valEx As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim ApplicationEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            ApplicationEx.ErrorNumber = enuExceptionNumber.AU4x6213_PreInit_Error
            Trace.TraceError("Error : " + ApplicationEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ApplicationEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only after every local step succeeded.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' positionne le fichier source sur le support de lecture et, si besoin, initialise les objets.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        ' Copies the source file under its destination name into the folder resolved from
        ' Resources, opens that copy rather than the source, maximizes its window and runs
        ' FinalTasks on the destination folder.
        Dim fileInfo As FileInfos
        Dim folderCopy As FolderInfos
        Dim work As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            folderCopy = New FolderInfos
            folderCopy.SourceFolder = Paths.SourceFilePath()
            folderCopy.DestinationFolder = Paths(Me.Resources)

            ' Both names come from resource keys; the same File_DestinationName_1 key is used
            ' again to open the copy here and in PreTest to locate it, so these uses must stay in
            ' step.
            fileInfo = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderCopy.FileInfosList.Add(fileInfo)

            ' The copy has to finish before Workbooks.Open below, which opens the file at its
            ' destination path.
            FileSystem.FileCopy(folderCopy)

            'Open the file
            work = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            work.Activate()

            If work IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Paths(Me.Resources))


        Catch valEx As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim ApplicationEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            ApplicationEx.ErrorNumber = enuExceptionNumber.AU4x6213_Init_Error
            Trace.TraceError("Error : " + ApplicationEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ApplicationEx
        Finally
            ' Clearing the locals only drops these references; the workbook itself stays open in
            ' Excel for the next phases.
            work = Nothing
            fileInfo = Nothing
            folderCopy = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Runs on the freshly opened working copy, which is the active workbook after Init. It records
    ''' where comments and active cells go and what the reference cells hold, then saves so the file
    ''' on disk carries that setup.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        Dim book As Workbook = Nothing
        Dim sheet As Worksheet

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            book = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Add comment location
            bookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "E12"))
            ' Integer keys 1 to 4 paired with cell addresses; the same list is later passed to
            ' IsCommentOK in PreTest, so both phases check the very same positions.
            bookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            bookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(3, "D11"))
            bookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(4, "D11"))

            My.Component.InitComplete.CreateComment(Me.Resources, book, bookManager.CommentCells)

            'Add active cell
            bookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(4, "A1"))
            ' Keys are added in the order 4, 3, 2, 1; ActiveCell receives the list in that order,
            ' with K12 for key 1 and A1 for the others.
            bookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(3, "A1"))
            bookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            bookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "K12"))

            My.Component.InitComplete.ActiveCell(Me.Resources, book, bookManager.ActiveCells)

            'Add reference value
            sheet = book.Sheets(1)
            ' Stores the text of L4 at setup time under key C4; HasCorrectCopy later fails if C4
            ' still shows this text. An empty L4 makes Value return Nothing, so ToString throws
            ' and surfaces as the InitComplete error.
            bookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("C4", sheet.Range("L4").Value.ToString()))

            ' Builds exactly seven pairs in row order, B5 to B11, each keyed to the value of K5 to
            ' K11. HasCorrectCopy reads indices 0 to 6, so index 0 is B5 and index 6 is B11. An
            ' empty K cell is stored as 0.
            For index As Integer = 5 To 11
                bookManager.CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("B" & index, sheet.Range("K" & index).Value()))
            Next

            'Init sheets count
            bookManager.SheetsCount = book.Sheets.Count()

            ' Sheet names are stored in sheet order; IsSheetsNameOK in PreTest receives this list
            ' to compare against the live workbook.
            For index As Integer = 1 To book.Sheets.Count
                bookManager.SheetsNames.Add(CType(CType(book.Sheets(index), Worksheet).Name, String))
            Next

            ' Saved after the comments and active cells are placed, so the working file on disk
            ' reflects the prepared state.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch valEx As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim ApplicationEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            ApplicationEx.ErrorNumber = enuExceptionNumber.AU4x6213_InitComplete_Error
            Trace.TraceError("Error : " + ApplicationEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ApplicationEx
        Finally
            book = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Checks run in a fixed order and the first non-Ok result is returned as is, skipping the
    ''' rest; only when all of them pass is the base PreTest called. ApplicationManager.Activate
    ''' runs after CommonTasks but before the edit-mode check.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim book As Workbook = Nothing
        Dim tmp As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'Believe it or not process
            tmp = My.Component.PreTest.CommonTasks(Me.Resources)
            If tmp.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmp
            End If

            'Activate the application (Word, Excel ...)
            My.Component.ApplicationManager.Activate()

            'Believe it or not process
            tmp = My.Component.PreTest.IsInEditMode(Me.Resources)
            If tmp.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmp
            End If

            'Believe it or not process
            tmp = My.Component.PreTest.GetWorkBook(Me.Resources, book, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)
            If tmp.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmp
            End If

            'Believe it or not process
            tmp = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If tmp.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmp
            End If

            'Believe it or not process
            tmp = My.Component.PreTest.IsWorkBookActive(Me.Resources, book)
            If tmp.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmp
            End If

            'Believe it or not process
            tmp = My.Component.PreTest.IsSheetNumberOK(Me.Resources, book, bookManager.SheetsCount)
            If tmp.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmp
            End If

            'Believe it or not process
            tmp = My.Component.PreTest.IsSheetsNameOK(Me.Resources, book, bookManager.SheetsNames)
            If tmp.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmp
            End If

            tmp = My.Component.PreTest.IsSheetActive(Me.Resources, CType(book.Sheets.Item(1), Worksheet))
            If tmp.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmp
            End If

            ' L5:L11 is the range HasCorrectValues compares against. These three checks make sure
            ' those reference cells are valid, hold Double values and pass the zero-value check
            ' before any grading.
            tmp = My.Component.PreTest.IsValidCell(Me.Resources, CType(book.Sheets.Item(1), Worksheet), New String() {"L5:L11"})
            If tmp.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmp
            End If

            tmp = My.Component.PreTest.TypeCellsOk(Me.Resources, CType(book.Sheets.Item(1), Worksheet), New String() {"L5:L11"}, "Double", False)
            If tmp.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmp
            End If

            tmp = My.Component.PreTest.valueZeroInCells(Me.Resources, CType(book.Sheets.Item(1), Worksheet), New String() {"L5:L11"})
            If tmp.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmp
            End If

            ' Reuses the CommentCells list from InitComplete to verify the comments placed there.
            tmp = My.Component.PreTest.IsCommentOK(Me.Resources, book, bookManager.CommentCells)
            If tmp.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmp
            End If

        Catch valEx As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim ApplicationEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            ApplicationEx.ErrorNumber = enuExceptionNumber.AU4x6213_PreTest_Error
            Trace.TraceError("Error : " + ApplicationEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ApplicationEx
        Finally
            book = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades only the first sheet of the active workbook. Checks run in order, and the first
    ''' failure sets score 0 with a resource message. A failed grade still returns Ok, because it is
    ''' a result, not an error. Only when all four checks pass does the score become 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        Dim book As Workbook = Nothing
        Dim sheet As Worksheet = Nothing
        Dim cells As Range = Nothing

        ' result is replaced before anything else, so the caller gets a fresh object even when an
        ' exception is thrown below.
        result = New Plugin.Interfaces.AssignedUnit.Result
        book = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            sheet = CType(book.Sheets.Item(1), Worksheet)

            cells = sheet.Range("C5:C11")
            ' Checked first, so a cell showing an error is reported before any formula or value
            ' comparison; the same Html_Response_A message is used again when the values are
            ' wrong.
            If HasErrorValue(cells) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A formula in any of C5:C11 fails the exercise with Html_Response_B even if it yields
            ' the right number, since this check runs before the value comparison.
            If HasFormula(cells) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Example: if C7 holds 25 but L7 holds 24, the loop stops at row 7 and Test reports
            ' Html_Response_A.
            If HasCorrectValues(sheet) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Runs last, so it only decides the grade once C5:C11 already matches column L.
            If HasCorrectCopy(sheet) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when no check returned early.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch valEx As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ApplicationEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            ApplicationEx.ErrorNumber = enuExceptionNumber.AU4x6213_Test_Error
            Trace.TraceError("Error : " + ApplicationEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ApplicationEx
        Finally
            book = Nothing
            sheet = Nothing
            cells = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Tears down the exercise. It closes the working file and the other files the student opened,
    ''' restores the user parameters saved in PreInit and closes the remaining files in the working
    ''' and template folders, returning at the first non-Ok step.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Dim tmp As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Believe it or not process corresponding to the file structure
            tmp = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A non-Ok CommonTasks result is returned as is. When that state is None, files in the
            ' working and template folders are closed first, and a failure there is returned
            ' instead.
            If tmp.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Close all the files except the excluded ones which where inside these folders
                If tmp.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim ListFolder = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If ListFolder.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ListFolder
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tmp
            End If

            ' Same edit-mode check as in PreTest; while it is not Ok, nothing is closed or
            ' restored.
            tmp = My.Component.PreTest.IsInEditMode(Me.Resources)
            If tmp.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tmp
            End If

            'Close the file used by the student
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            'Close all the files except the excluded ones which where opened by the student
            tmp = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If tmp.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tmp
            End If

            'Restore old user's parameters 
            My.Component.TestComplete.RestoreUserParameters(savedParameters)

            'Close all the files except the excluded ones which where inside these folders
            tmp = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            If tmp.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tmp
            End If


        Catch valEx As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ApplicationEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            ApplicationEx.ErrorNumber = enuExceptionNumber.AU4x6213_TestComplete_Error
            Trace.TraceError("Error : " + ApplicationEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ApplicationEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        bookManager = Nothing

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Methods / Specific"

    ''' <summary>
    ''' Check if the range contains error values.
    ''' </summary>
    ''' <param name="cells">The entire range.</param>
    ''' <returns>Return true if one of the value is an error value</returns>
    Private Function HasErrorValue(ByVal cells As Microsoft.Office.Interop.Excel.Range) As Boolean
        ' Scans every cell of the range and returns True at the first cell that either helper
        ' check flags; False is returned only after all cells pass.
        Dim helper As New Tools.Common
        Dim cell As Microsoft.Office.Interop.Excel.Range = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "HasErrorValue")

        Try
            For Each cell In cells
                ' OrElse skips IsXLCVErr when IsErrorValue already reports True.
                If helper.IsErrorValue(cell) OrElse helper.IsXLCVErr(cell) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasErrorValue", "True")
                    Return True
                End If
            Next
        Catch valEx As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasErrorValue")
            Throw
        Catch ex As Exception
            Dim ApplicationEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction HasErrorValue de la classe : " + Me.GetType.ToString, ex)
            ApplicationEx.ErrorNumber = enuExceptionNumber.AU4x6213_HasErrorValue_Error
            Trace.TraceError("Error : " + ApplicationEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HasErrorValue")
            Throw ApplicationEx
        Finally
            cell = Nothing
            helper = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "HasErrorValue", "False")
        Return False

    End Function

    ''' <summary>
    ''' Check if the range contain formula.
    ''' </summary>
    ''' <param name="cells">The entire range.</param>
    ''' <returns>Return true if one of the values contains formula.</returns>
    Private Function HasFormula(ByVal cells As Microsoft.Office.Interop.Excel.Range) As Boolean
        ' Checks cell by cell and stops at the first formula. HasFormula is read on a single cell,
        ' so Convert.ToBoolean receives a plain Boolean rather than the mixed result a multi-cell
        ' range can return.
        Dim cell As Microsoft.Office.Interop.Excel.Range = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "HasFormula")

        Try
            For Each cell In cells
                If Convert.ToBoolean(cell.HasFormula) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasFormula", "True")
                    Return True
                End If
            Next
        Catch valEx As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasFormula")
            Throw
        Catch ex As Exception
            Dim ApplicationEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction HasFormula de la classe : " + Me.GetType.ToString, ex)
            ApplicationEx.ErrorNumber = enuExceptionNumber.AU4x6213_HasFormula_Error
            Trace.TraceError("Error : " + ApplicationEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HasFormula")
            Throw ApplicationEx
        Finally
            cell = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "HasFormula", "False")
        Return False

    End Function

    ''' <summary>
    ''' Check if range contains the correct values.
    ''' </summary>
    ''' <param name="sheet">The sheet reference to check.</param>
    ''' <returns>Return true if the range contains all the correct values.</returns>
    Private Function HasCorrectValues(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
        ' Compares C5 to C11 with L5 to L11 row by row. An empty C cell, text that is not a
        ' number, or a numeric mismatch returns False at once.
        Dim cell As Microsoft.Office.Interop.Excel.Range

        TraceHelp.DebutTrace(Me.GetType.ToString, "HasCorrectValues")

        Try

            For index As Integer = 5 To 11
                cell = sheet.Range("C" & index)
                If cell.Value() Is Nothing Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectValues", "False")
                    Return False
                End If

                ' The value's text must parse as a Double, so text such as abc in C6 fails here
                ' before any numeric comparison.
                Dim strValue As String = cell.Value().ToString()
                Dim dblValue As Double = 0

                If Double.TryParse(strValue, dblValue) = False Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectValues", "False")
                    Return False
                End If

                ' Compared as Doubles, so 12 in C5 matches 12.0 in L5. An empty L cell converts to
                ' 0, which only a C value of 0 would match.
                If Convert.ToDouble(cell.Value) <> Convert.ToDouble(sheet.Range("L" & index).Value()) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectValues", "False")
                    Return False
                End If

            Next

        Catch valEx As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectValues")
            Throw
        Catch ex As Exception
            Dim ApplicationEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction HasCorrectValues de la classe : " + Me.GetType.ToString, ex)
            ApplicationEx.ErrorNumber = enuExceptionNumber.AU4x6213_HasCorrectValues_Error
            Trace.TraceError("Error : " + ApplicationEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectValues")
            Throw ApplicationEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectValues", "True")
        Return True

    End Function

    ''' <summary>
    ''' Check if the copy is correct.
    ''' </summary>
    ''' <param name="sheet">The sheet reference to check.</param>
    ''' <returns>Return true if the copy is correct.</returns>
    Private Function HasCorrectCopy(ByVal sheet As Worksheet) As Boolean
        ' Applies three rules, each returning False on failure. C4 must no longer show the text L4
        ' held at setup. At least one of B5 to B11 must differ from the value K held at setup. At
        ' least one of D5 to D11 must be non-empty. It depends on the lists InitComplete filled in
        ' bookManager.
        Dim counter As Integer
        Dim temp As KeyValuePair(Of String, Double)
        Dim text As KeyValuePair(Of String, String)

        TraceHelp.DebutTrace(Me.GetType.ToString, "HasCorrectCopy")
        Try
            counter = 0

            text = bookManager.CellsReferenceText(0)
            ' Text comparison of C4 against the stored L4 text; an empty C4 is treated as changed
            ' and passes.
            If sheet.Range(text.Key).Value() IsNot Nothing AndAlso sheet.Range(text.Key).Value().ToString() = text.Value Then
                TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCopy", "False")
                Return False
            End If

            ' counter counts the B cells that parse as numbers and equal the stored K value; cells
            ' that are empty or not numeric do not count.
            For index As Integer = 0 To 6
                temp = bookManager.CellsReferenceValue(index)
                If sheet.Range(temp.Key).Value() IsNot Nothing Then
                    Dim strValue As String = sheet.Range(temp.Key).Value().ToString()
                    Dim dblValue As Double = 0

                    If Double.TryParse(strValue, dblValue) Then
                        If Convert.ToDouble(sheet.Range(temp.Key).Value()) = temp.Value Then
                            counter += 1
                        End If
                    End If
                End If
            Next

            ' Example: if B5 to B10 match the stored values but B11 differs, counter is 6 and the
            ' check passes; the copy fails only when all seven match.
            If counter = 7 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCopy", "False")
                Return False
            End If

            ' And evaluates all seven reads; the copy fails only when every cell from D5 to D11 is
            ' empty.
            If sheet.Range("D5").Value Is Nothing And sheet.Range("D6").Value Is Nothing And sheet.Range("D7").Value Is Nothing And sheet.Range("D8").Value Is Nothing And sheet.Range("D9").Value Is Nothing And sheet.Range("D10").Value Is Nothing And sheet.Range("D11").Value Is Nothing Then
                TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCopy", "False")
                Return False
            End If

        Catch valEx As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCopy")
            Throw
        Catch ex As Exception
            Dim ApplicationEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction HasCorrectCopy de la classe : " + Me.GetType.ToString, ex)
            ApplicationEx.ErrorNumber = enuExceptionNumber.AU4x6213_HasCorrectCopy_Error
            Trace.TraceError("Error : " + ApplicationEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCopy")
            Throw ApplicationEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCopy", "True")
        Return True

    End Function

#End Region

#End Region

End Class
