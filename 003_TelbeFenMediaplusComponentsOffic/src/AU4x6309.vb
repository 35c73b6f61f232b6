' Grades one spreadsheet exercise by driving Excel through Office interop across a fixed
' lifecycle. PreInit checks the application and saves the user's settings. Init copies the
' previous step's result file into the working folder and opens it, and InitComplete records its
' sheets, comment cell and active cell and saves it. PreTest confirms the learner's workbook still
' matches that record, Test scores the window's freeze and split layout, and TestComplete closes
' files and restores the saved settings. The userParameters and workbookManager fields carry state
' between phases, so the phases rely on being called in that order.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools

''' <summary>
''' Overrides the AssignedUnitModel phase hooks. Each override returns the base implementation's
''' ReadyState only after all its own steps succeed; a failed check returns its non-Ok ReadyState
''' directly and the base method is not called.
''' </summary>
Friend Class AU4x6309
    Inherits AssignedUnitModel

#Region "Variables"

    ''' <summary>
    ''' Sauvegarde des propriétés de l'application
    ''' </summary>
    ''' <remarks></remarks>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Created with the instance. InitComplete fills its sheet count, sheet names, comment cells
    ''' and active cells, and PreTest reads them back as the reference the learner's workbook must
    ''' still match.
    ''' </summary>
    Private workbookManager As New WorkbookManager
#End Region

#Region "Enumerations"

    ''' <summary>
    ''' Liste des erreurs applicative spécifique au point 6309
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase and helper has its own code, assigned to ErrorNumber when an unexpected
        ''' exception is wrapped, so a logged error shows which step failed; the codes must stay
        ''' distinct.
        ''' </summary>
        AU4x6309_PreInit_Error = 12360566
        AU4x6309_Init_Error = 12360567
        AU4x6309_InitComplete_Error = 12360568
        AU4x6309_PreTest_Error = 12360569
        AU4x6309_Test_Error = 12360570
        AU4x6309_TestComplete_Error = 12360571
        AU4x6309_HasFreezePanes_Error = 12360572
        AU4x6309_HasHiddenColumn = 12360573
    End Enum

#End Region

#Region "Proprietees"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    Protected Property Paths As Component.Paths
        Get
            ' Reads and writes pioPaths directly. The value is used both as an object
            ' (SourceFilePath, WorkingFile, TemplateFolder) and indexed with Resources to get the
            ' working destination folder.
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methode(s)"

    ''' <summary>
    ''' Validation
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            ' A non-Ok state from IsValidApplication is returned as is, after closing the trace,
            ' so neither the setup below nor the base PreInit runs.
            Dim currentReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return currentReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Nothing)

            ' The settings saved here are restored only near the end of TestComplete, which reads
            ' this field; an early return above leaves it unset.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch exception As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Bare Throw rethrows an exception already of the application's own type with its
            ' stack and error number intact; only other exceptions are wrapped below. Every exit
            ' path calls FinTrace, so each DebutTrace is matched, and the other phases follow the
            ' same pattern.
            Throw
        Catch exception As System.Exception
            ' The original exception is kept as the inner exception, the PreInit code is assigned,
            ' and the full text is logged with Trace.TraceError before the wrapper is thrown.
            Dim applicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString()), exception)
            applicationException.ErrorNumber = enuExceptionNumber.AU4x6309_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", applicationException.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw applicationException
        End Try

        ' Reached only when every step above succeeded; the final state then comes from the base
        ' class.
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Appel de la classe parent
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialisation
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState

        Dim infoFiles As Client.Plugin.Base.Component.FileInfos
        Dim infoFolder As Client.Plugin.Base.Component.FolderInfos
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try

            'Copie fichier resultat de l'etape precedente
            infoFolder = New Client.Plugin.Base.Component.FolderInfos()
            ' Copies from the source folder to the working folder returned by Paths(Resources);
            ' the file names come from the resource keys File_SourceName_1 and
            ' File_DestinationName_1, so changing those resources changes which file is copied and
            ' opened.
            infoFolder.SourceFolder = Paths.SourceFilePath
            infoFolder.DestinationFolder = Paths(Resources)

            infoFiles = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            infoFolder.FileInfosList.Add(infoFiles)
            Client.Plugin.Base.Component.FileSystem.FileCopy(infoFolder)

            ' Builds the path from the same destination name used for the copy, so the learner
            ' works on the copy in the working folder, not on the source file.
            workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            workbook.Activate()

            If workbook IsNot Nothing Then
                ' After Activate the active window belongs to this workbook, so xlNormal takes it
                ' out of a maximized or minimized state.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlNormal
            End If

            ' Finalisation en cas de réussite
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch exception As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch exception As System.Exception
            Dim applicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), exception)
            applicationException.ErrorNumber = enuExceptionNumber.AU4x6309_Init_Error
            Trace.TraceError(String.Concat("Error : ", applicationException.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw applicationException
        Finally
            ' Only drops references; the workbook is not closed and stays open for the learner and
            ' the later phases.
            workbook = Nothing
            infoFiles = Nothing
            infoFolder = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Traitements réalisés après initialisation
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try

            ' Takes whichever workbook is active, relying on Init having activated the working
            ' copy.
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Splits the active window after row 7 before the learner works; Test later answers
            ' Html_Response_C for a frozen window whose SplitRow is still not 0.
            My.Component.ApplicationManager.Application.ActiveWindow.SplitRow = 7

            ' The lists are appended to, not cleared. The integer 1 is paired with N22 for the
            ' comment and with A1 for the active cell, and PreTest later hands the comment list to
            ' IsCommentOK.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "N22"))
            My.Component.InitComplete.CreateComment(Resources, workbook, workbookManager.CommentCells)

            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            My.Component.InitComplete.ActiveCell(Resources, workbook, workbookManager.ActiveCells)

            ' Récupération de la liste des feuilles et de leurs nom
            Dim idxSheet As Integer

            ' The count and names stored here are the reference for IsSheetNumberOK and
            ' IsSheetsNameOK, so adding, removing or renaming a sheet makes PreTest return non-Ok
            ' before Test runs. Interop sheet indexes are 1-based, hence the loop from 1 to Count.
            workbookManager.SheetsCount = workbook.Sheets.Count

            For idxSheet = 1 To workbook.Sheets.Count
                workbookManager.SheetsNames.Add(DirectCast(workbook.Sheets(idxSheet), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Saves the prepared workbook so the file on disk carries the comment, active cell and
            ' split set above.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch exception As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch exception As System.Exception
            Dim applicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), exception)
            applicationException.ErrorNumber = enuExceptionNumber.AU4x6309_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", applicationException.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw applicationException
        Finally
            workbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Test de pré validation
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As ReadyState

        Dim currentWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        ' Recuperation des objets necessaires aux tests
        Try

            ' The checks run in this order, and the first non-Ok ReadyState is returned at once
            ' without running the later checks or the base PreTest.
            Dim currentReadyState As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return currentReadyState
            End If

            ' Brings Excel forward before the edit-mode check and the workbook lookups.
            My.Component.ApplicationManager.Activate()

            'Test présence en mode édition
            currentReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return currentReadyState
            End If

            'Test presence workbook resultat cree à l etape precedente
            currentReadyState = My.Component.PreTest.GetWorkBook(Resources, currentWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' currentWorkbook starts as Nothing and is handed to GetWorkBook with the working-file
            ' path before any check that takes the workbook.
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return currentReadyState
            End If

            'Test présence workbook masque
            currentReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return currentReadyState
            End If

            'Test presence workbook actif
            currentReadyState = My.Component.PreTest.IsWorkBookActive(Resources, currentWorkbook)
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return currentReadyState
            End If

            'Test presence du bon nombre de feuille dans le workbook
            currentReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, currentWorkbook, workbookManager.SheetsCount)
            ' Example: if the learner renamed a sheet, the count still matches but IsSheetsNameOK
            ' returns non-Ok, so the comment check and Test are never reached.
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return currentReadyState
            End If

            'Test present nom feuille du workbook
            currentReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, currentWorkbook, workbookManager.SheetsNames)
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return currentReadyState
            End If

            'Test presence commentaire
            currentReadyState = My.Component.PreTest.IsCommentOK(Resources, currentWorkbook, workbookManager.CommentCells)
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return currentReadyState
            End If

        Catch exception As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch exception As System.Exception
            Dim applicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType().ToString()), exception)
            applicationException.ErrorNumber = enuExceptionNumber.AU4x6309_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", applicationException.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw applicationException
        Finally
            currentWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim currentWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim currentWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        currentWorksheet = Nothing
        Dim currentWindow As Microsoft.Office.Interop.Excel.Window = Nothing

        ' A new Result is assigned on every call, so the caller's ByRef variable never keeps a
        ' score from an earlier run.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        currentWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        currentWindow = My.Component.ApplicationManager.Application.ActiveWindow

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            ' Hidden columns are checked on the first sheet only, while all the pane settings come
            ' from the active window.
            currentWorksheet = currentWorkbook.Sheets(1)

            ' Checks run in a fixed order. The first failure sets Score to 0, picks a message
            ' resource and returns an Ok ReadyState, since a wrong answer is a graded result
            ' rather than an error; when several faults are present, only the earliest one's
            ' message is given.
            If Not HasFreezePanes(currentWindow) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_G")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when HasFreezePanes returned True; a window neither frozen nor split
            ' gets Html_Response_B.
            If Not currentWindow.FreezePanes AndAlso Not currentWindow.Split Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' A frozen window must have no row split. For example, a freeze that keeps the 7-row
            ' split set in InitComplete gives SplitRow 7 and Html_Response_C.
            If currentWindow.FreezePanes AndAlso currentWindow.SplitRow <> 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Runs only once the freeze and split checks above have passed, so a hidden column is
            ' reported only for an otherwise acceptable layout.
            If HasHiddenColumn(currentWorksheet) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Together with the next check, a frozen window passes only with SplitColumn 0 or 2:
            ' freezing after column A alone (1) gives D, after column C or later (3 or more) gives
            ' E.
            If currentWindow.FreezePanes And currentWindow.SplitColumn = 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If currentWindow.FreezePanes And currentWindow.SplitColumn > 2 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' ScrollColumn is the leftmost column shown in the scrolling pane. Example: frozen
            ' after column B (SplitRow 0, SplitColumn 2), columns A to K visible and ungrouped,
            ' and scrolled so K (column 11) is leftmost on the right; every check passes and the
            ' score is 100.
            If Not currentWindow.ScrollColumn = 11 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_F")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            ' Full score, only when no check above returned.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exception As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch exception As System.Exception
            Dim applicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType().ToString()), exception)
            applicationException.ErrorNumber = enuExceptionNumber.AU4x6309_Test_Error
            Trace.TraceError(String.Concat("Error : ", applicationException.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw applicationException
        Finally
            currentWorkbook = Nothing
            currentWorksheet = Nothing
            currentWindow = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            ' A None state from CommonTasks first closes every file in the working and template
            ' folders; if that closing fails its state is returned, otherwise the original None is
            ' returned. Any other non-Ok state is returned directly.
            Dim currentReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If currentReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return currentReadyState
            End If

            'Test présence en mode édition
            currentReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' The edit-mode check comes before any file is closed, so nothing is closed while a
            ' cell is being edited.
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return currentReadyState
            End If

            ' The working file is closed first, then other files; only after both are the user's
            ' settings restored.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            currentReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return currentReadyState
            End If

            ' Restores the settings saved in PreInit; the folder-wide close then runs last, and
            ' its non-Ok state is returned before the base TestComplete.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            currentReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return currentReadyState
            End If

        Catch exception As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch exception As System.Exception
            Dim applicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType().ToString()), exception)
            applicationException.ErrorNumber = enuExceptionNumber.AU4x6309_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", applicationException.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw applicationException
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Vérifie que le workbook a des panneaux gelés
    ''' </summary>
    ''' <param name="window">Fenêtre à vérifier</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function HasFreezePanes(window As Microsoft.Office.Interop.Excel.Window) As Boolean

        ' Returns False only for an unfrozen window that shows a row split, a column split or is
        ' scrolled below row 1 (ScrollRow above 1); any frozen window, and an unfrozen one at the
        ' top with no split, gives True. Example: unfrozen with SplitColumn 3 returns False, so
        ' Test answers Html_Response_G; unfrozen, unsplit and at row 1 returns True, and Test then
        ' answers Html_Response_B.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "HasFreezePanes")

        Try
            If Not window.FreezePanes And ((window.SplitRow <> 0) Or window.ScrollRow > 1) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "HasFreezePanes", "False")
                Return False
            End If

            If Not window.FreezePanes And ((window.SplitColumn <> 0) Or window.ScrollRow > 1) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "HasFreezePanes", "False")
                Return False
            End If

        Catch exception As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "HasFreezePanes")
            Throw
        Catch exception As System.Exception
            Dim applicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la vérification de la fonction HasFreezePanes du point : ", Me.GetType().ToString()), exception)
            applicationException.ErrorNumber = enuExceptionNumber.AU4x6309_HasFreezePanes_Error
            Trace.TraceError(String.Concat("Error : ", applicationException.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString(), "HasFreezePanes")
            Throw applicationException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "HasFreezePanes", "True")

        Return True
    End Function

    ''' <summary>
    ''' Returns True at the first of columns 1 to 11 (A to K) that is hidden or grouped, meaning
    ''' OutlineLevel above 1. Example: column D grouped once has OutlineLevel 2, so the loop stops
    ''' at index 4; columns beyond K are never examined.
    ''' </summary>
    Private Function HasHiddenColumn(worksheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean

        Dim range As Microsoft.Office.Interop.Excel.Range = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "HasHiddenColumn")

        Try
            Dim columnIndex = 1

            Do While columnIndex <= 11
                range = worksheet.Columns(columnIndex)

                If CBool(range.Hidden) Or CInt(range.OutlineLevel) > 1 Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "HasHiddenColumn", "True")
                    Return True
                End If

                columnIndex += 1
            Loop

        Catch exception As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "HasHiddenColumn")
            Throw
        Catch exception As System.Exception
            Dim applicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la vérification de la fonction HasHiddenColumn du point : ", Me.GetType().ToString()), exception)
            applicationException.ErrorNumber = enuExceptionNumber.AU4x6309_HasHiddenColumn
            Trace.TraceError(String.Concat("Error : ", applicationException.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString(), "HasHiddenColumn")
            Throw applicationException
        Finally
            ' Drops the last column Range reference on every exit path, including the early True
            ' return.
            range = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "HasHiddenColumn", "False")
        Return False
    End Function

#End Region

End Class
