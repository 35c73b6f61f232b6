' Runs one Excel exercise unit through the lifecycle its base model defines. PreInit checks the
' application and saves the user's Excel settings, Init copies the source workbook into the
' working folder and opens the copy, and InitComplete prepares the sheet, removes two five-town
' custom lists if present and records a baseline of the workbook. PreTest compares the live
' workbook with that baseline, Test scores the unit by which of the two lists Excel now holds, and
' TestComplete deletes custom lists added since the baseline, closes files and restores the saved
' settings. The workbookManager and countList fields carry state from InitComplete to the later
' phases, and userParameters carries it from PreInit to TestComplete. Each phase rethrows
' WindowsApplicationException unchanged and wraps any other exception with its own error number.
Imports TelbeFen.Common.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Extension
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports MSO = Microsoft.Office.Interop.Excel

Friend Class AU4x6502
    Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' Identifiant de l'unité pour la gestion des erreurs
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' The first error number is set explicitly and each following member takes the next
        ''' integer, so the six phases get six consecutive codes that the catch blocks assign to
        ''' wrapped exceptions.
        ''' </summary>
        AU4x6502_PreInit_Error = 12360592
        AU4x6502_Init_Error
        AU4x6502_InitComplete_Error
        AU4x6502_PreTest_Error
        AU4x6502_Test_Error
        AU4x6502_TestComplete_Error
    End Enum

#End Region


#Region "Properties"

    ''' <summary>
    ''' Guid de l'unité
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid As Guid
        Get
        End Get
    End Property

#End Region

#Region "Fields"
    ''' <summary>
    ''' Chemin des fichiers (media, source et destination)
    ''' </summary>
    ''' <remarks></remarks>
    Protected Property Paths As Component.Paths
        Get
            ' CType converts the pioPaths value to Component.Paths, so a value of another type
            ' raises InvalidCastException here, while Nothing passes through as Nothing.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' handles the differents saves of user parameters
    ''' </summary>
    ''' <remarks></remarks>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Manage the opening of a workbook
    ''' </summary>
    ''' <remarks></remarks>
    Private workbookManager As New Tools.WorkbookManager

    ''' <summary>
    ''' Number of the custom list.
    ''' </summary>
    ''' <remarks></remarks>
    Private numCustomList As Integer = 0

    ''' <summary>
    ''' Count of the custom lists.
    ''' </summary>
    ''' <remarks></remarks>
    Private countList As Long

    ''' <summary>
    ''' Towns of the custom list.
    ''' </summary>
    ''' <remarks></remarks>
    Private towns As String() =
        {"Avila",
         "Madrid",
         "Sevilla.",
         "Tarragona",
         "Toledo",
         "Sevilla"}

#End Region

    ''' <summary>
    ''' Pre-initialisation de l'unité
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' tasks :
    ''' - check the compatibility
    ''' - execute the common treatments
    ''' - save the user parameters
    ''' </remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit from this method, the early return and both catch blocks included, calls
        ' FinTrace, so each DebutTrace is matched by one end trace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Stops before any setup work when the running application is not valid, handing the
            ' non-Ok ready state back to the caller as is.
            Dim objReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return objReadyState
            End If


            ' The process name comes from the unit's resources and is handed, with au101 still
            ' Nothing, to the shared pre-initialisation tasks.
            Dim executable As String = Me.Resources.ApplicationProcessName

            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(executable, au101)

            ' The settings saved here are what TestComplete later passes to RestoreUserParameters;
            ' if PreInit fails before this line the field stays Nothing.
            Me.userParameters = My.Component.PreInit.SaveUserParameters

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Exceptions already of the application's own type are rethrown with Throw, so their
            ' error number and stack trace are kept.
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped together with the original one, given the PreInit
            ' error number and logged with Trace.TraceError before being thrown.
            Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU4x6502_PreInit_Error
            Trace.TraceError("Error : " & exWindowsApplication.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exWindowsApplication

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base class result is returned only after all local steps succeeded.
        Return MyBase.PreInit()

    End Function


    ''' <summary>
    ''' Initialisation de l'unité
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' tasks :
    ''' - copy the working file 
    ''' - open the destination file
    ''' </remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim FolderInfos As FolderInfos
        Dim FileInfos As FileInfos
        Dim objWBDestination As MSO.Workbook = Nothing


        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' The copy is described as one folder pair holding a single source and destination
            ' file pair, both names read from resources, so FileCopy places a fresh working copy
            ' in the working folder before it is opened.
            FolderInfos = New FolderInfos

            FolderInfos.SourceFolder = Me.Paths.SourceFilePath
            FolderInfos.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

            FileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            FolderInfos.FileInfosList.Add(FileInfos)

            FileSystem.FileCopy(FolderInfos)

            ' The workbook opened is the copy in the working folder, its path built from the same
            ' destination name given to FileCopy, so the source file itself is not opened here.
            objWBDestination = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            objWBDestination.Activate()

            ' The window maximised is the application's active window, which is the destination
            ' workbook after the Activate call just above.
            If Not objWBDestination Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

            My.Component.Init.FinalTasks(Me.Paths.WorkingFolder(Me.Resources))

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU4x6502_Init_Error
            Trace.TraceError("Error : " & exWindowsApplication.ToString)


            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exWindowsApplication

        Finally

            ' Clearing the locals in Finally drops this method's references to the workbook COM
            ' object and the copy descriptors on both success and failure.
            objWBDestination = Nothing
            FileInfos = Nothing
            FolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Initialisation de l'unité
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' tasks :
    ''' - create the comment and set the active cell
    ''' - delete the custom lists if they already exist
    ''' - get the item of the cells in order to compare them with the result file
    ''' </remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim objWorkBook As MSO.Workbook = Nothing
        Dim objWorkSheet As MSO.Worksheet = Nothing
        'custom list
        Dim arrayList1 As Object() = {towns(0), towns(1), towns(2), towns(3), towns(4)}
        ' The two lists differ only in their third entry, "Sevilla." with a trailing period in the
        ' first list and "Sevilla" without it in the second; the other four towns come from the
        ' same indexes in both.
        Dim arrayList2 As Object() = {towns(0), towns(1), towns(5), towns(3), towns(4)}

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' The active workbook here is the working copy that Init opened and activated.
            objWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            'comments cells
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "H24"))
            ' Comment cell key 1 is paired with address H24; the same CommentCells collection is
            ' later given to IsCommentOK in PreTest, so the entries added here are what that check
            ' compares.
            My.Component.InitComplete.CreateComment(Me.Resources, objWorkBook, Me.workbookManager.CommentCells)
            'active cells
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "C2"))
            ' The selected cell C2 is recorded the same way in ActiveCells for the shared
            ' ActiveCell helper.
            My.Component.InitComplete.ActiveCell(Me.Resources, objWorkBook, Me.workbookManager.ActiveCells)

            'custom list 1
            numCustomList = My.Component.ApplicationManager.Application.GetCustomListNum(arrayList1)

            ' Excel's GetCustomListNum returns zero when no list matches the array, so a positive
            ' number means the list is already present and is deleted so the exercise starts
            ' without it.
            If numCustomList > 0 Then
                'delete the custom list even if it is created before
                My.Component.ApplicationManager.Application.DeleteCustomList(numCustomList)
            End If
            'custom list 2
            numCustomList = My.Component.ApplicationManager.Application.GetCustomListNum(arrayList2)

            ' Same removal for the second list; it runs after the first deletion, so the lookup
            ' sees the list numbers as they stand after it.
            If numCustomList > 0 Then
                'delete the custom list even if it is created before
                My.Component.ApplicationManager.Application.DeleteCustomList(numCustomList)
            End If

            ' The count is taken after both deletions and is the baseline TestComplete uses: for
            ' example with 4 lists left here and 6 present at TestComplete, lists 6 and 5 are
            ' deleted.
            countList = My.Component.ApplicationManager.Application.CustomListCount

            objWorkSheet = objWorkBook.Sheets.Item(1)

            'cells contain the references
            For row As Integer = 4 To 8
                ' Captures the displayed text of C4 through C8 on the first sheet, five entries
                ' keyed by address; PreTest compares them as TEXT through HasModifiedCells to
                ' detect edits to these reference cells.
                Me.workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("C" & row, objWorkSheet.Range("C" & row).Text.ToString))
            Next

            ' Sheet count and names in order are the baseline for IsSheetNumberOK and
            ' IsSheetsNameOK in PreTest.
            Me.workbookManager.SheetsCount = objWorkBook.Sheets.Count

            For i As Integer = 1 To objWorkBook.Sheets.Count
                ' Each sheet is cast to Worksheet, so a sheet that is not a worksheet raises an
                ' exception and ends InitComplete with its error number.
                Me.workbookManager.SheetsNames.Add((CType(objWorkBook.Sheets.Item(i), MSO.Worksheet)).Name)
            Next

            ' Saving after the comment and active cell are set means the working file on disk
            ' already holds this prepared state.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU4x6502_InitComplete_Error
            Trace.TraceError("Error : " & exWindowsApplication.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exWindowsApplication

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Pre-test de l'unité
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' tasks :
    ''' - execute the common treatments
    ''' - activate the application
    ''' - check the application is not in edit mode
    ''' - get the workbook and check if it is active
    ''' - check the number of the sheets and the names 
    ''' - check if the cells have been not modified
    ''' - check if the comments are not modified
    ''' </remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim objWorkBook As MSO.Workbook = Nothing
        Dim objRsReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Each check below returns its non-Ok state at once, so later checks run only when all
            ' earlier ones passed; the order matters because the workbook checks use objWorkBook,
            ' which stays Nothing until GetWorkBook sets it.
            objRsReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If objRsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objRsReadyState
            End If

            My.Component.ApplicationManager.Activate()

            objRsReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If objRsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objRsReadyState
            End If

            ' objWorkBook enters as Nothing and is used by every later check, so it gets its value
            ' through this call, located by the working file path built from the same destination
            ' name Init opened.
            objRsReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, objWorkBook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If objRsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objRsReadyState
            End If

            objRsReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If objRsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objRsReadyState
            End If

            objRsReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, objWorkBook)
            If objRsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objRsReadyState
            End If

            ' Compared with the sheet count InitComplete recorded; the names check that follows
            ' uses the recorded names in their original order.
            objRsReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, objWorkBook, Me.workbookManager.SheetsCount)
            If objRsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objRsReadyState
            End If

            objRsReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, objWorkBook, Me.workbookManager.SheetsNames)
            If objRsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objRsReadyState
            End If

            ' Only the first sheet is checked, the same sheet whose C4 to C8 text InitComplete
            ' recorded.
            objRsReadyState = My.Component.PreTest.HasModifiedCells(Me.Resources, objWorkBook.Sheets.Item(1), Me.workbookManager.CellsReferenceText, My.Component.PreTest.ValueType.TEXT)
            If objRsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objRsReadyState
            End If

            objRsReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, objWorkBook, Me.workbookManager.CommentCells)
            If objRsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objRsReadyState
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU4x6502_PreTest_Error
            Trace.TraceError("Error : " & exWindowsApplication.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exWindowsApplication

        Finally
            objWorkBook = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Test de l'unité
    ''' </summary>
    ''' <param name="result">Résultat du test (SCORE et/ou MESSAGE)</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' tasks :
    ''' - get the workbook
    ''' - check the custom lists
    ''' </remarks>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim objWorkbook As MSO.Workbook = Nothing
        Dim numCustomList2 As Integer
        Dim numCustomList1 As Integer
        'custom list
        Dim arrayList1 As Object = New Object() {towns(0), towns(1), towns(2), towns(3), towns(4)}
        Dim arrayList2 As Object = New Object() {towns(0), towns(1), towns(5), towns(3), towns(4)}

        ' result is replaced before anything else, so any value the caller passed in is discarded
        ' even when a later step throws.
        result = New AssignedUnit.Result
        objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Both lookups return zero for an absent list. Both absent gives Html_Response_A with
            ' score 0; only the second list, without the period, gives Html_Response_B with score
            ' 0; any case where the first list exists scores 100 with HtmlWellDone, whether or not
            ' the second also exists. For example numCustomList1 = 5 and numCustomList2 = 0 falls
            ' to the Else branch and scores 100.
            numCustomList2 = My.Component.ApplicationManager.Application.GetCustomListNum(arrayList2)
            numCustomList1 = My.Component.ApplicationManager.Application.GetCustomListNum(arrayList1)
            If numCustomList1 = 0 And numCustomList2 = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                ' The early returns log the response key as the trace result, while the scoring
                ' path logs "Ok" after the Try block.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf numCustomList2 <> 0 And numCustomList1 = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU4x6502_Test_Error
            Trace.TraceError("Error : " & exWindowsApplication.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exWindowsApplication

        Finally
            objWorkbook = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Deletes the custom lists created, closes the files and restores the user parameters.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' When the shared tasks end with state None, files in the working and template folders
            ' are still closed; a failing close state is returned in its place, otherwise the
            ' original state. Any other non-Ok state returns without closing anything.
            Dim objRsReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If objRsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If objRsReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim objRsCloseState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources),
                                                                                          Me.Paths.TemplateFolder(Me.Resources),
                                                                                          Me.Resources)
                    If objRsCloseState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return objRsCloseState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objRsReadyState
            End If

            ' The edit-mode check reuses the PreTest helper and must pass before any custom list
            ' is deleted or file closed.
            objRsReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If objRsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objRsReadyState
            End If

            ' The loop runs from the current count down to countList + 1, so only lists beyond the
            ' baseline recorded in InitComplete are deleted; when none were added the start is
            ' below the end and the body never runs. Removing the highest index first means an
            ' earlier deletion cannot shift the indexes still to be visited. This loop variable is
            ' local and shadows the numCustomList field.
            For numCustomList As Integer = My.Component.ApplicationManager.Application.CustomListCount To countList + 1 Step -1
                My.Component.ApplicationManager.Application.DeleteCustomList(numCustomList)
            Next

            ' The working file is closed before the other files and before the user settings are
            ' restored; unlike the calls that follow, its outcome is not checked here.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            objRsReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If objRsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objRsReadyState
            End If

            ' Restores the settings saved in PreInit, only after the workbooks have been closed.
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' A last pass closes anything still open in the working and template folders; a non-Ok
            ' result is returned before workbookManager is released.
            objRsReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If objRsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objRsReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU4x6502_TestComplete_Error
            Trace.TraceError("Error : " & exWindowsApplication.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exWindowsApplication

        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every step above succeeded, after workbookManager has been released.
        Return MyBase.TestComplete()

    End Function

End Class
