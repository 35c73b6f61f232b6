' Drives one graded Excel exercise through the plugin lifecycle. PreInit checks the host
' application and saves the user's settings. Init copies the source workbook into the working
' folder and opens the copy. InitComplete adds comments, sets active cells and records the sheet
' count and names in workbookManagerObj; PreTest then runs an ordered chain of checks against that
' record, so it relies on InitComplete having run first. Test scores 100 only when C4:G13 on the
' second worksheet is fully unlocked and the one-cell frame around it is fully locked.
' TestComplete closes the files and restores the settings saved by PreInit.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports InteropExcel = Microsoft.Office.Interop.Excel
Imports Utility = TelbeFen.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' AU4x6811 class
''' </summary>
Friend Class AU4x6811
    Inherits AssignedUnitModel

#Region "Attributes"

    ''' <summary>
    ''' Filled by PreInit from SaveUserParameters and handed to RestoreUserParameters in
    ''' TestComplete; it stays Nothing if PreInit returned before reaching that step.
    ''' </summary>
    Private userParametersObj As Tools.UserParameters
    ''' <summary>
    ''' Holds the record built in InitComplete (comment cells, active cells, sheet count and names)
    ''' that PreTest checks the workbook against; it is created with the instance, so each
    ''' InitComplete call adds to the same lists, and TestComplete sets it to Nothing after a full
    ''' pass.
    ''' </summary>
    Private workbookManagerObj As New WorkbookManager

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' Nothing becomes the default value of the Guid structure, since a value type cannot
            ' hold a null reference.
            Return Nothing
        End Get
    End Property

    Protected Property Paths() As Component.Paths
        Get
            ' Typed view of the base field pioPaths; DirectCast throws InvalidCastException if the
            ' stored object is of another type, while Nothing comes back as Nothing.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Procedures and Functions"

#Region "Tasks"

#Region "PreInit"

    ''' <summary>
    ''' Preini the class 
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function PreInit() As ReadyState

        'Traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim readyStateObj As ReadyState

        Try

            '1. Check the active application (the activeApplicationObj.ReadyState value will be set to true if the application active is the right plugin spacific application)
            '-------------------------------------------------------------------------------------------------------
            readyStateObj = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Not applies to the whole comparison, so any state other than Ok, None included, ends
            ' PreInit here and is returned without calling the base PreInit.
            If Not readyStateObj.ReadyState = ReadyState.EnuReadyState.Ok Then
                'Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyStateObj
            End If

            Dim processName As String = Me.Resources.ApplicationProcessName

            ' Tâches communes aux classes (Déplacé depuis le Tasks.CommonTasks)
            My.Component.PreInit.CommonTasks(processName, Nothing)

            '2. Save user parameters
            '-----------------------------------
            Me.userParametersObj = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown with Throw, so its stack trace and its own
            ' ErrorNumber are kept; only other exceptions are wrapped with this class's number.
            ' Every method below uses the same split.
            Throw

        Catch ex As Exception

            Dim applicationexceptionObj As BaseException
            ' The original exception becomes the inner exception, so its details appear in the
            ' traced ToString output.
            applicationexceptionObj = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            applicationexceptionObj.ErrorNumber = enuExceptionNumber.AU4x6811_PreInit_Error

            'Trace de l'erreur
            Diagnostics.Trace.TraceError("Error : " & applicationexceptionObj.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw applicationexceptionObj

        End Try

        'Traces
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' On success the returned state comes from the base class, not from the application check
        ' above.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Init the class 
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function Init() As ReadyState

        'Traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim workBookObj As InteropExcel.Workbook = Nothing

        Try

            ' Builds a one-file copy job: File_SourceName_1 in SourceFilePath is copied into the
            ' working folder as File_DestinationName_1, and the workbook opened below is that
            ' copy, not the source.
            Dim folderInfosObj = New Utility.FolderInfos()
            folderInfosObj.SourceFolder = Me.Paths.SourceFilePath
            folderInfosObj.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
            Dim fileInfosObj As Utility.FileInfos = New Utility.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfosObj.FileInfosList.Add(fileInfosObj)
            Utility.FileSystem.FileCopy(folderInfosObj)

            ' The copy is opened by the same destination name that PreTest later passes to
            ' GetWorkBook and IsWorkBookHide, so those resource keys have to stay in step.
            workBookObj = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            workBookObj.Activate()

            If Not workBookObj Is Nothing Then
                ' Sets the active window to the normal state, neither minimized nor maximized.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = InteropExcel.XlWindowState.xlNormal
            End If

            ' FinalTasks gets the same working folder the copy was placed in.
            My.Component.Init.FinalTasks(Me.Paths.WorkingFolder(Me.Resources))

        Catch ex As WindowsApplicationException

            'Traces appel de la tâche
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch ex As Exception
            Dim applicationexceptionObj As BaseException
            applicationexceptionObj = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            applicationexceptionObj.ErrorNumber = enuExceptionNumber.AU4x6811_Init_Error

            'Trace de l'erreur
            Diagnostics.Trace.TraceError("Error : " & applicationexceptionObj.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw applicationexceptionObj
        Finally
            ' Only drops this method's reference; the workbook stays open in Excel, and later
            ' steps reach it again through ActiveWorkbook or GetWorkBook.
            workBookObj = Nothing
        End Try

        'Traces
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Initcomplete the class 
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function InitComplete() As ReadyState

        'Traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")


        Dim activeWorkBookObj As InteropExcel.Workbook = Nothing

        Try

            ' Reads whichever workbook is active now, which is expected to be the copy Init just
            ' activated; the record below is taken from it.
            activeWorkBookObj = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Set comment cell
            '-----------------------
            workbookManagerObj.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "L13"))
            workbookManagerObj.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "J16"))
            ' CreateComment receives both pairs (key 1 with L13, key 2 with J16); PreTest passes
            ' this same list to IsCommentOK, so both steps see the same addresses.
            My.Component.InitComplete.CreateComment(Me.Resources, activeWorkBookObj, workbookManagerObj.CommentCells)

            'Set active cell
            '-----------------------
            workbookManagerObj.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            workbookManagerObj.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            ' Both pairs point at A1, one under key 1 and one under key 2.
            My.Component.InitComplete.ActiveCell(Me.Resources, activeWorkBookObj, workbookManagerObj.ActiveCells)

            'Sheets number and name
            '------------------------------
            workbookManagerObj.SheetsCount = activeWorkBookObj.Sheets.Count

            ' Sheets is 1-based, so the loop runs from 1 to Count; for a three-sheet workbook
            ' SheetsCount is 3 and SheetsNames gets three names in tab order. Each item is cast to
            ' Worksheet, so a chart sheet would throw and surface as the InitComplete error.
            For i As Integer = 1 To activeWorkBookObj.Sheets.Count
                workbookManagerObj.SheetsNames.Add(CType(activeWorkBookObj.Sheets(i), InteropExcel.Worksheet).Name)
            Next

            ' Saves the copy so the comments and active cells set above are in the file on disk.
            activeWorkBookObj.Save()

        Catch ex As WindowsApplicationException

            'Traces appel de la tâche
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch ex As Exception

            Dim applicationexceptionObj As BaseException
            applicationexceptionObj = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            applicationexceptionObj.ErrorNumber = enuExceptionNumber.AU4x6811_InitComplete_Error

            'Trace de l'erreur
            Diagnostics.Trace.TraceError("Error : " & applicationexceptionObj.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw applicationexceptionObj

        Finally

            activeWorkBookObj = Nothing

        End Try

        'Traces
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' PreTest the class 
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function PreTest() As ReadyState

        Dim readyStateObj As ReadyState

        'Traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim workBookObj As InteropExcel.Workbook = Nothing

        Try

            '1. Basic pre-Test tasks 
            '-------------------------
            readyStateObj = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Every step below follows this pattern: the first state that is not Ok is returned as
            ' is and the later checks are skipped, so the order decides which problem is reported
            ' first.
            If Not readyStateObj.ReadyState = ReadyState.EnuReadyState.Ok Then
                'Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateObj
            End If

            '2. Common pre-test tasks 
            '--------------------------------------------
            My.Component.ApplicationManager.Activate()

            'Check if the edit mode of the active file
            readyStateObj = My.Component.PreTest.IsInEditMode(Me.Resources)
            If Not readyStateObj.ReadyState = ReadyState.EnuReadyState.Ok Then
                'Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateObj
            End If

            '3. Check the activeworkbook 
            '---------------------------------
            readyStateObj = My.Component.PreTest.GetWorkBook(Me.Resources, workBookObj, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' workBookObj enters as Nothing and is only assigned through this call's argument; the
            ' later checks read it, so this step has to stay ahead of them.
            If Not readyStateObj.ReadyState = ReadyState.EnuReadyState.Ok Then
                'Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateObj
            End If

            '4. Check WorkBook is Hide(False = Visible)     
            '----------------------------------------------------
            readyStateObj = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            ' Looked up by the destination file name, the one Init opened.
            If Not readyStateObj.ReadyState = ReadyState.EnuReadyState.Ok Then
                'Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateObj
            End If

            '5. Check WorkBook is Active     
            '----------------------------------------------------
            readyStateObj = My.Component.PreTest.IsWorkBookActive(Me.Resources, workBookObj)
            If Not readyStateObj.ReadyState = ReadyState.EnuReadyState.Ok Then
                'Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateObj
            End If

            '6. Check SheetsNumber   
            '-----------------------
            readyStateObj = My.Component.PreTest.IsSheetNumberOK(Me.Resources, workBookObj, workbookManagerObj.SheetsCount)
            ' Passes the SheetsCount recorded in InitComplete.
            If Not readyStateObj.ReadyState = ReadyState.EnuReadyState.Ok Then
                'Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateObj
            End If

            '7. Check Sheet Name   
            '-----------------------
            readyStateObj = My.Component.PreTest.IsSheetsNameOK(Me.Resources, workBookObj, workbookManagerObj.SheetsNames)
            ' Passes the names recorded in InitComplete, in tab order.
            If Not readyStateObj.ReadyState = ReadyState.EnuReadyState.Ok Then
                'Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateObj
            End If

            '8. Check Active Sheet   
            '------------------------------
            'Check active sheet
            readyStateObj = My.Component.PreTest.IsSheetActive(Me.Resources, CType(workBookObj.Sheets.Item(2), InteropExcel.Worksheet))
            ' Index 2 is the sheet Test later reads as Worksheets(2); Sheets and Worksheets pick
            ' the same sheet only while no chart sheet comes before it.
            If Not readyStateObj.ReadyState = ReadyState.EnuReadyState.Ok Then
                'Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateObj
            End If

            '10. Check "Comment"   
            '-----------------------
            'Check comment cell 
            readyStateObj = My.Component.PreTest.IsCommentOK(Me.Resources, workBookObj, workbookManagerObj.CommentCells)
            ' IsCommentOK gets the same CommentCells list that CreateComment used in InitComplete.
            If Not readyStateObj.ReadyState = ReadyState.EnuReadyState.Ok Then
                'Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateObj
            End If

        Catch ex As WindowsApplicationException

            'Traces appel de la tâche
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim applicationexceptionObj As BaseException
            applicationexceptionObj = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            applicationexceptionObj.ErrorNumber = enuExceptionNumber.AU4x6811_PreTest_Error

            'Trace de l'erreur
            Diagnostics.Trace.TraceError("Error : " & applicationexceptionObj.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw applicationexceptionObj

        Finally

            workBookObj = Nothing

        End Try

        'Traces
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when every check returned Ok; the final state then comes from the base
        ' class.
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"
    ''' <summary>
    ''' Executes the Test of the associated Business Object
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim contentWorkBookObj As InteropExcel.Workbook = Nothing
        Dim checkWorkSheetObj As InteropExcel.Worksheet = Nothing
        Dim scoringRangeObj As InteropExcel.Range = Nothing

        ' result is replaced before the Try, so the caller's variable holds a fresh Result even
        ' when an exception is thrown later.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        'Traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            'Working variables
            contentWorkBookObj = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' Worksheets(2) is the second worksheet; a workbook with fewer worksheets makes this
            ' throw, and that surfaces as the Test error.
            checkWorkSheetObj = CType(contentWorkBookObj.Worksheets(2), InteropExcel.Worksheet)
            ' C4:G13 is the range that must be editable: 5 columns by 10 rows, 50 cells.
            scoringRangeObj = checkWorkSheetObj.Range("C4:G13")

            '1. Check unlocked cells
            If IsLockedCell(scoringRangeObj) Then
                ' Any locked cell in the range fails the exercise with score 0 and
                ' Html_Response_A; the ReadyState is still Ok because the grade lives in result.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                'Traces appel de la tâche
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            '2. Check locked cells
            If IsUnlockedOthersCells(checkWorkSheetObj) Then
                ' Reached only when all 50 cells are unlocked; an unlocked frame cell gives score
                ' 0 and Html_Response_B. Check 1 runs first, so a sheet with both faults always
                ' gets message A.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                'Traces appel de la tâche
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' 100 only when both checks pass: C4:G13 fully unlocked and its frame fully locked.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException

            'Traces appel de la tâche
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw

        Catch ex As Exception

            Dim applicationexceptionObj As BaseException
            applicationexceptionObj = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            applicationexceptionObj.ErrorNumber = enuExceptionNumber.AU4x6811_Test_Error

            'Trace de l'erreur
            Diagnostics.Trace.TraceError("Error : " & applicationexceptionObj.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw applicationexceptionObj

        Finally

            ' Clearing these drops local references only; the workbook stays open for TestComplete
            ' to close.
            contentWorkBookObj = Nothing
            checkWorkSheetObj = Nothing
            scoringRangeObj = Nothing

        End Try

        'Traces
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Same Ok state as the failing branches; callers tell pass from fail by result.Score.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' TestComplete the class 
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function TestComplete() As ReadyState

        'Traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim readyStateObj As ReadyState

            '1.Do the common testcomplete tasks
            '-----------------------------------------
            readyStateObj = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A non-Ok state from CommonTasks ends the method. Only None also triggers closing
            ' every file in the working and template folders first, and a failed close is returned
            ' in place of None.
            If Not readyStateObj.ReadyState = ReadyState.EnuReadyState.Ok Then
                If readyStateObj.ReadyState = ReadyState.EnuReadyState.None Then
                    ' Fermage de tous les fichiers contenu dans tous les dossiers de sauvegarde de la solution
                    Dim closeReadyStateObj As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If Not closeReadyStateObj.ReadyState = ReadyState.EnuReadyState.Ok Then
                        'Traces
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyStateObj
                    End If
                End If
                'Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyStateObj
            End If

            '2. Check the edit mode of the active file
            '------------------------------------------------------
            readyStateObj = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' Reuses PreTest's edit-mode check before any file is closed.
            If Not readyStateObj.ReadyState = ReadyState.EnuReadyState.Ok Then
                'Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyStateObj
            End If

            '3. Close all workBooks...
            '-----------------------------
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            '4. Close other files (Workbooks)...
            '--------------------------------------------
            readyStateObj = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' CloseWorkingFile, just above, has its result ignored; a non-Ok state from
            ' CloseOtherFiles stops the method before the user parameters are restored.
            If Not readyStateObj.ReadyState = ReadyState.EnuReadyState.Ok Then
                'Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyStateObj
            End If

            '5. Remet les paramètres utilisateur
            '-----------------------------------
            My.Component.TestComplete.RestoreUserParameters(userParametersObj)

            ' Fermage de tous les fichiers contenu dans tous les dossiers de sauvegarde de la solution
            readyStateObj = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' The parameters are already restored at this point, so if this final close fails they
            ' stay restored while workbookManagerObj is kept.
            If Not readyStateObj.ReadyState = ReadyState.EnuReadyState.Ok Then
                'Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyStateObj
            End If

        Catch ex As WindowsApplicationException
            'Traces appel de la tâche
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim applicationexceptionObj As BaseException
            applicationexceptionObj = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            applicationexceptionObj.ErrorNumber = enuExceptionNumber.AU4x6811_TestComplete_Error

            'Trace de l'erreur
            Diagnostics.Trace.TraceError("Error : " & applicationexceptionObj.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw applicationexceptionObj

        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        ' Libère les objets COM
        workbookManagerObj = Nothing

        'Traces
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' The final state comes from the base class once every close and restore step has returned
        ' Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

#Region "Check"
    ''' <summary>
    ''' Check if the range is locked 
    ''' </summary>
    ''' <param name="cellsRange">the current range to check</param>
    ''' <returns>boolean</returns>
    Private Function IsLockedCell(ByVal cellsRange As InteropExcel.Range) As Boolean

        'Traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsLockedCell")

        Try

            ' Excel reports Locked as Null, seen here as DBNull, when the range mixes locked and
            ' unlocked cells; that counts as locked, so one locked cell among the 50 returns True.
            ' This test must come before the Boolean one below, which cannot convert DBNull.
            If cellsRange.Locked Is DBNull.Value Then
                'Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "IsLockedCell", "True")
                Return True
            End If

            ' With a uniform range Locked is True or False and is converted to Boolean here; all
            ' 50 cells unlocked gives False, and the method falls through to return False.
            If cellsRange.Locked Then
                'Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "IsLockedCell", "True")
                Return True
            End If

        Catch ex As WindowsApplicationException

            'Traces appel de la tâche
            TraceHelp.FinTrace(Me.GetType.ToString, "IsLockedCell")

            Throw

        Catch ex As Exception

            Dim applicationexceptionObj As BaseException
            applicationexceptionObj = New WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsLockedCell du point : " & Me.GetType.ToString, ex)
            applicationexceptionObj.ErrorNumber = enuExceptionNumber.AU4x6811_IsLockedCell_Error

            'Trace de l'erreur
            Diagnostics.Trace.TraceError("Error : " & applicationexceptionObj.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "IsLockedCell")
            Throw applicationexceptionObj

        End Try

        'Traces
        TraceHelp.FinTrace(Me.GetType.ToString, "IsLockedCell", "False")

        Return False

    End Function

    ''' <summary>
    ''' Check if cells other than C4:G13 are unlocked
    ''' </summary>
    ''' <param name="sheet">the current worksheet</param>
    ''' <returns>boolean</returns>
    Private Function IsUnlockedOthersCells(ByVal sheet As InteropExcel.Worksheet) As Boolean

        Dim lockedCellsArray() As InteropExcel.Range = Nothing

        'Traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsUnlockedOthersCells")

        Try

            ' Top row B3:H3, bottom row B14:H14, left column B4:B13 and right column H4:H13 give 7
            ' + 7 + 10 + 10 = 34 cells, a one-cell frame around C4:G13; cells beyond this frame
            ' are not examined.
            lockedCellsArray = New InteropExcel.Range() { _
                            sheet.Range("B3:H3"), _
                            sheet.Range("B14:H14"), _
                            sheet.Range("B4:B13"), _
                            sheet.Range("H4:H13")}

            ' Stops at the first failing range in the order listed; if only H7 is unlocked, the
            ' first three ranges report True and H4:H13 reports DBNull, so the result is True.
            For Each lockedCellsRangeObj As InteropExcel.Range In lockedCellsArray
                'Locked property is equal to DBNULL when the selection include 2 cells with different contents
                If lockedCellsRangeObj.Locked Is DBNull.Value Then
                    ' A mixed range holds at least one unlocked cell, so it counts as unlocked.
                    Return True
                End If

                ' Reached only with a uniform range, where False means every cell in it is
                ' unlocked.
                If lockedCellsRangeObj.Locked = False Then
                    'Traces
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsUnlockedOthersCells", "True")
                    Return True
                End If
            Next

        Catch ex As WindowsApplicationException

            'Traces appel de la tâche
            TraceHelp.FinTrace(Me.GetType.ToString, "IsUnlockedOthersCells")

            Throw

        Catch ex As Exception

            Dim applicationexceptionObj As BaseException
            applicationexceptionObj = New WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsUnlockedOthersCells du point : " & Me.GetType.ToString, ex)
            applicationexceptionObj.ErrorNumber = enuExceptionNumber.AU4x6811_IsUnlockedOthersCells_Error

            'Trace de l'erreur
            Diagnostics.Trace.TraceError("Error : " & applicationexceptionObj.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "IsUnlockedOthersCells")

            Throw applicationexceptionObj

        Finally
            lockedCellsArray = Nothing
        End Try

        'Traces
        TraceHelp.FinTrace(Me.GetType.ToString, "IsUnlockedOthersCells", "False")

        ' False only when all four ranges report Locked as True.
        Return False

    End Function

#End Region


#End Region

#Region "Enumerations"

    ''' <summary>
    '''AU4x6811 exception numbers 
    ''' </summary>
    Private Enum enuExceptionNumber

        ''' <summary>
        ''' One number per lifecycle step and check, set on the wrapping exception in that method's
        ''' Catch so a traced error shows where it arose.
        ''' </summary>
        AU4x6811_PreInit_Error = 12360928
        AU4x6811_Init_Error = 12360929
        AU4x6811_InitComplete_Error = 12360930
        AU4x6811_PreTest_Error = 12360931
        AU4x6811_Test_Error = 12360932
        AU4x6811_TestComplete_Error = 12360933
        AU4x6811_IsLockedCell_Error = 12360935
        AU4x6811_IsUnlockedOthersCells_Error = 12360936

    End Enum

#End Region


End Class
