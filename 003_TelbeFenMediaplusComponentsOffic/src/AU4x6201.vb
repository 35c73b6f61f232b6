Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports Microsoft.Win32

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools

Friend Class AU4x6201
    Inherits AssignedUnitModel

#Region "Enum"
    ''' <summary>
    ''' Enumeration handling the exceptions of this class
    '''     The exceptions will be created as followed: 123602xx.
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Codes run contiguously from 12360242 to 12360252 inside the 123602xx block, and each
        ''' method's catch tags its wrapper with its own code.
        ''' </summary>
        AU4x6201_PreInit_Error = 12360242
        AU4x6201_Init_Error = 12360243
        AU4x6201_InitComplete_Error = 12360244
        AU4x6201_PreTest_Error = 12360245
        AU4x6201_Test_Error = 12360246
        AU4x6201_TestComplete_Error = 12360247
        AU4x6201_ResetRegistry_Error = 12360248
        AU4x6201_GetDicRegistryValues_Error = 12360249
        AU4x6201_ClearDicRegistryValues_Error = 12360250
        AU4x6201_SetNewDicRegistryValues_Error = 12360251
        AU4x6201_RestoreDicRegistryValues_Error = 12360252

    End Enum

#End Region


#Region "Fields"
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the values exactly as found in Init, for RestoreDicRegistryValues. Both lists stay
    ''' Nothing unless Init found the key.
    ''' </summary>
    Private registryOldDictionnaries As List(Of RegistryValue)
    ''' <summary>
    ''' Holds copies of the same values, renamed in place by SetNewDicRegistryValues.
    ''' </summary>
    Private registryNewDictionnaries As List(Of RegistryValue)
    ''' <summary>
    ''' Captured in Init before it is overwritten, and restored at the start of TestComplete.
    ''' </summary>
    Private userDictLang As Integer = 0
    Private workbookManager As New Tools.WorkbookManager
    ''' <summary>
    ''' This path is relative to HKEY_CURRENT_USER, and both Init and ResetRegistry open it
    ''' writable.
    ''' </summary>
    Const CUSTOM_DICTIONARY As String = "Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries"

#End Region

#Region "Properties"

    ''' <summary>
    ''' Used to detect the AU by the JALRALOR Launcher
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid As Guid
        Get

            Return New System.Guid()
        End Get
    End Property

    Protected Property Paths() As Component.Paths
        Get

            Return CType(pioPaths, Component.Paths)

        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Implements"
    ''' <summary>
    ''' Pre-Initialization phase : Change boot's color. step : 0%
    ''' </summary>
    ''' <returns>Ready State</returns>
    ''' <remarks>
    ''' Returns the ready state
    ''' </remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim mReadyState As ReadyState
        Try

            'The calling of PreInit (and so the EndPreInit phase) is done 
            '   only if the application is of right version


            mReadyState = My.Component.PreInit.IsValidApplication(Resources)

            ' On an invalid application nothing else runs, so userParameters stays Nothing and
            ' MyBase.PreInit is not called.
            If Not mReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return mReadyState
            End If

            'used to check the processname and call the common tasks from preinit
            Dim strApplicationProcessName As String = Resources.ApplicationProcessName
            Dim AU101instance As My.Component.PreInit.AU101 = Nothing

            My.Component.PreInit.CommonTasks(strApplicationProcessName, AU101instance)

            ' Saved here and restored by RestoreUserParameters near the end of TestComplete.
            userParameters = My.Component.PreInit.SaveUserParameters()


            
        Catch mEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch exc As System.Exception
            Dim w As WindowsApplicationException
            w = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exc)
            w.ErrorNumber = enuExceptionNumber.AU4x6201_PreInit_Error
            Trace.TraceError("Error : " & w.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw w
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
    ''' <summary>
    ''' Initialization phase : create all needed objects, copy files to stick with the author process etc. step : 10%
    ''' </summary>
    ''' <returns>Ready State</returns>
    ''' <remarks>
    ''' Returns the ready state
    ''' </remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oSource As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oFile As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim mWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim regKey As Microsoft.Win32.RegistryKey = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            'oSource contains all information about copying files into the working folder
            'Use the FileSystem.FileCopy method in the DLL JALRALOR.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem to copy all files
            'Use Paths(Resources) to get the path to copy to
            'Use oPaths.SourceFilePath to get the path to copy from

            oSource = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            oSource.SourceFolder = Paths.SourceFilePath
            oSource.DestinationFolder = Paths(Resources)

            oFile = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oSource.FileInfosList.Add(oFile)
            oFile = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            oSource.FileInfosList.Add(oFile)

            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oSource)

            'Trying to delete JALRALOR.DIC
            DeleteJalralorDictionary()
            ' The key is opened writable because values are deleted and written under it. If
            ' the key does not exist, nothing is swapped, both lists stay Nothing, and
            ' ResetRegistry later has nothing to restore. Any JALRALOR.DIC file was removed
            ' from the proofing folder just before this entry name is registered.
            regKey = Registry.CurrentUser.OpenSubKey(CUSTOM_DICTIONARY, True)

            If regKey IsNot Nothing Then

                ' Order matters here. Values must be captured before the clear deletes them,
                ' and the new set is written only onto an emptied key. Both lists must exist
                ' before GetDicRegistryValues runs.
                registryOldDictionnaries = New List(Of RegistryValue)
                registryNewDictionnaries = New List(Of RegistryValue)

                'First, get all current values
                GetDicRegistryValues(regKey)

                'Second, clear
                ClearDicRegistryValues(regKey)

                'Third : Setup new branch value
                SetNewDicRegistryValues(regKey)

                'At end, Ensure that the registry key is close.
                regKey.Close()

            End If

            ' This opens the copy made above in the working folder.
            mWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' Activating makes this the ActiveWorkbook that InitComplete and Test read later.
            mWorkBook.Activate()

            'saving user original language
            userDictLang = My.Component.ApplicationManager.Application.SpellingOptions.DictLang

            'setting the dictlang to lang of the office
            Try
                ' userDictLang was read just above and must be captured before this
                ' assignment, because TestComplete writes it back. A failure here is swallowed
                ' so the exercise still opens with the user's language.
                My.Component.ApplicationManager.Application.SpellingOptions.DictLang = My.Component.ApplicationManager.InitialCultureInfo.LCID
            Catch ex As Exception
                'avoid errors, if the functionnality 'VersatureRelector' is not installed

            End Try

            ' If the source file is loaded, maximize excel's window
            If mWorkBook IsNot Nothing Then

                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

            End If


            My.Component.Init.FinalTasks(Paths(Resources))


        Catch mEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch exc As System.Exception
            Dim w As WindowsApplicationException
            w = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exc)
            w.ErrorNumber = enuExceptionNumber.AU4x6201_Init_Error
            Trace.TraceError("Error : " & w.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw w
        Finally
            ' This only drops the local reference; the workbook stays open for the learner.
            mWorkBook = Nothing
            oFile = Nothing
            oSource = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' Final phase of initialization : checks that everything was initialized. step 20%
    ''' </summary>
    ''' <returns>Ready State</returns>
    ''' <remarks>
    ''' Returns the ready state
    ''' </remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim mWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim mWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try


            ' This relies on Init having activated the opened workbook. Whatever workbook is
            ' active at this point receives the comments and is saved.
            mWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Add association of comment ids and range
            With workbookManager.CommentCells
                ' Comment id 1 is placed on both L11 and E13, and D11 carries ids 2 to 4.
                ' PreTest hands this same list to IsCommentOK, so a change here also changes
                ' what is checked there.
                .Add(New KeyValuePair(Of Integer, String)(1, "L11"))
                .Add(New KeyValuePair(Of Integer, String)(1, "E13"))
                .Add(New KeyValuePair(Of Integer, String)(2, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(3, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(4, "D11"))
            End With

            My.Component.InitComplete.CreateComment(Resources, mWorkBook, workbookManager.CommentCells)

            'getting (from resources) the correct value
            mWorksheet = CType(mWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            'add specifics ranges to the list (is the cell contains the correct value when it is modified by the user ?)
            With workbookManager.CellsReferenceText
                ' This captures each cell's displayed text before the learner edits it.
                ' Range.Text gives the text as formatted on screen, not the underlying value.
                ' Test reads these entries in insertion order to pair them with
                ' Var_Correction1 to 3, so the order must stay. The same three addresses are
                ' passed to IsValidCell in PreTest.
                .Add(New KeyValuePair(Of String, String)("G6", mWorksheet.Range("G6").Text.ToString))
                .Add(New KeyValuePair(Of String, String)("G9", mWorksheet.Range("G9").Text.ToString))
                .Add(New KeyValuePair(Of String, String)("H12", mWorksheet.Range("H12").Text.ToString))
            End With


            'Store the active cells in the lists
            With workbookManager.ActiveCells
                .Add(New KeyValuePair(Of Integer, String)(4, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(3, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            End With

            My.Component.InitComplete.ActiveCell(Resources, mWorkBook, workbookManager.ActiveCells)

            'retrieve sheets count
            workbookManager.SheetsCount = mWorkBook.Sheets.Count

            Dim intIndex As Integer
            'retrieve each sheet name
            For intIndex = 1 To mWorkBook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(mWorkBook.Sheets(intIndex), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            'Save the changes to the activeworkbook
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch mEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch exc As System.Exception
            Dim w As WindowsApplicationException
            w = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exc)
            w.ErrorNumber = enuExceptionNumber.AU4x6201_InitComplete_Error
            Trace.TraceError("Error : " & w.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw w
        Finally
            mWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    ''' <summary>
    ''' Pre-Test phase : Verify that all files are closed and everything needed for testing has been initialized. step : 45%
    ''' </summary>
    ''' <returns>Ready State</returns>
    ''' <remarks>
    ''' Returns the ready state
    ''' </remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' If the workbook is open retrieve the workbook
        Dim mWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ReadyState As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try


            'Execute all commons tasks of the PreTest method for all components (Execute for all AU101 without exception)
            ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check returns its failing state at once, so later checks run only when all
            ' earlier ones passed. The first failing check decides the state returned.
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' during the pretest phase we give the focus back to Excel
            My.Component.ApplicationManager.Activate()


            'Check if the application is in Edit mode (Specific functionality to excel 2013)
            ReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If Not ReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If


            ' The later checks use mWorkBook, which is set only through this call.
            ReadyState = My.Component.PreTest.GetWorkBook(Resources, mWorkBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            'test if the workbook is currentlyused by the user

            If Not ReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))

            If Not ReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsWorkBookActive(Resources, mWorkBook)

            If Not ReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, mWorkBook, workbookManager.SheetsCount)

            If Not ReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, mWorkBook, workbookManager.SheetsNames)

            If Not ReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsSheetActive(Resources, CType(mWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))

            If Not ReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' These are the same three cells recorded in CellsReferenceText during
            ' InitComplete and scored in Test.
            ReadyState = My.Component.PreTest.IsValidCell(Resources, CType(mWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), "G6", "G9", "H12")
            If Not ReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'Check if all the comment were not removed
            ReadyState = My.Component.PreTest.IsCommentOK(Resources, mWorkBook, workbookManager.CommentCells)

            If Not ReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If


        Catch mEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch exc As System.Exception
            Dim w As WindowsApplicationException
            w = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exc)
            w.ErrorNumber = enuExceptionNumber.AU4x6201_PreTest_Error
            Trace.TraceError("Error : " & w.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw w
        Finally

            mWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Test phase : Check that what is done by the user is good. step : 100%
    ''' </summary>
    ''' <param name="result">result of the test</param>
    ''' <returns>Ready State</returns>
    ''' <remarks>
    ''' Returns the ready state
    ''' </remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim mWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim mWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim tmp As String
        ' result is replaced before anything else, so the caller gets a fresh Result even when
        ' an exception follows.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        mWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            'get the 1st Worksheet        
            mWorkSheet = CType(mWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)


            'Verify that something is wrong.
            Dim varSolution As Integer = 1

            ' Each cell must no longer contain its original text and must contain its expected
            ' correction. The first cell that fails either condition ends scoring with 0. G6
            ' is compared with Var_Correction1, G9 with Var_Correction2 and H12 with
            ' Var_Correction3. Contains is a case-sensitive substring match, so extra text
            ' around the correction still passes.
            For Each item In workbookManager.CellsReferenceText

                tmp = mWorkSheet.Range(item.Key).Text.ToString

                If tmp.Contains(item.Value) OrElse Not tmp.Contains(Resources.GetStringValue("Var_Correction" & varSolution)) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    ' A wrong answer still returns OK. The state reports that the test ran,
                    ' and the outcome is carried in result.
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                varSolution += 1
            Next

            'Fill in result object values
            'in case of success
            result.Score = 100
            ' This is reached only when all three cells pass, so there is no partial score.
            result.Message = Resources.HtmlWellDone


        Catch mEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch exc As System.Exception
            Dim w As WindowsApplicationException
            w = New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, exc)
            w.ErrorNumber = enuExceptionNumber.AU4x6201_Test_Error
            Trace.TraceError("Error : " & w.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw w
        Finally
            mWorkBook = Nothing
            mWorkSheet = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    ''' <summary>
    ''' Post-Test phase : Closes all opened files in Jalralor working dir but those which are currently used by the user and leave his environment as it was before. step : 100%
    ''' </summary>
    ''' <returns>Ready State</returns>
    ''' <remarks>
    ''' Returns the ready state
    ''' </remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim regKey As Microsoft.Win32.RegistryKey = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        ' The spelling language is restored before anything else, so it is tried even on
        ' the early returns below.
        Try

            'restore saved user language
            Try
                My.Component.ApplicationManager.Application.SpellingOptions.DictLang = userDictLang
            Catch oEx As Exception

            End Try

            'Execute all commons tasks of the TestComplete method for all components (Execute for all AU101 without exception)
            Dim ReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not ReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                ' PrxNok is the only failing state that still closes all files in the working
                ' folders before returning.
                If ReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

                    If Not closeState.ReadyState = ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                'test application's state
                Dim AppState As My.Component.ApplicationManager.ApplicationSate = My.Component.ApplicationManager.IsApplicationAlive

                ' On this early path, the registry is put back only when Excel is no longer
                ' visible or has exited; otherwise the swapped dictionary list stays in place.
                ' The dictionary file and user parameters are not restored on this path.
                If AppState = My.Component.ApplicationManager.ApplicationSate.NotVisible Or AppState = My.Component.ApplicationManager.ApplicationSate.HasExited Then
                    ResetRegistry()
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsInEditMode(Resources)

            If Not ReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            'No need to close the windows if we are there !

            'Saving file in case 'ActionOnWorkingFile' was set to OpenCopy
            'close the working file by saving any changes.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'Close file in jalralor working directory which were opened by the AU and not used by the user.
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            If Not ReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            'restoring userParameters
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'we can finaly close alll files in jalralor working dir
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            If Not ReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' This runs only after every file in the working folders has been closed.
            ' ResetRegistry then removes the "1" entry and writes the user's original
            ' dictionary names back.
            DeleteJalralorDictionary()
            ResetRegistry()

        Catch mEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch exc As System.Exception
            Dim w As WindowsApplicationException
            w = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exc)
            w.ErrorNumber = enuExceptionNumber.AU4x6201_TestComplete_Error
            Trace.TraceError("Error : " & w.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw w
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Functions"

    ''' <summary>
    '''     Restores Registry values changed during the Init-Phase if applicable.
    ''' </summary>
    Private Sub ResetRegistry()
        Dim regKey As Microsoft.Win32.RegistryKey = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "ResetRegistry")
        Try


            'Get the name of the active branch.
            regKey = Registry.CurrentUser.OpenSubKey(CUSTOM_DICTIONARY, True)

            If regKey IsNot Nothing Then

                'Second, clear
                ClearDicRegistryValues(regKey)

                'third : Reset old branch value
                RestoreDicRegistryValues(regKey)

                'Ensure that the registry key is close
                regKey.Close()

            End If

            TraceHelp.FinTrace(Me.GetType.ToString(), "ResetRegistry")
        Catch mEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "ResetRegistry")
            Throw


        Catch ex As Exception
            Dim mExc As New WindowsApplicationException("Une erreur est survenue dans la fonction ResetRegistry du point : " & Me.GetType.ToString, ex)

            mExc.ErrorNumber = enuExceptionNumber.AU4x6201_ResetRegistry_Error
            Trace.TraceError("Error : " & mExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "ResetRegistry")
            Throw mExc
        End Try
    End Sub

    ''' <summary>
    ''' Precondition: both lists must already exist, since Init creates them just before this
    ''' call.
    ''' </summary>
    Private Sub GetDicRegistryValues(ByVal regKey As RegistryKey)
        Dim valueName As String
        TraceHelp.DebutTrace(Me.GetType.ToString(), "GetDicRegistryValues")
        Try


            For Each valueName In regKey.GetValueNames

                registryOldDictionnaries.Add(New RegistryValue(valueName, regKey.GetValueKind(valueName), regKey.GetValue(valueName)))
                ' These are separate RegistryValue instances from the ones in
                ' registryOldDictionnaries. SetNewDicRegistryValues renames these in place,
                ' and the old list must keep the original names for RestoreDicRegistryValues.
                registryNewDictionnaries.Add(New RegistryValue(valueName, regKey.GetValueKind(valueName), regKey.GetValue(valueName)))

            Next

            TraceHelp.FinTrace(Me.GetType.ToString(), "GetDicRegistryValues")
        Catch mEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "GetDicRegistryValues")
            Throw


        Catch ex As Exception
            Dim mExc As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction GetDicRegistryValues du point : " & Me.GetType.ToString, ex)

            mExc.ErrorNumber = enuExceptionNumber.AU4x6201_GetDicRegistryValues_Error
            Trace.TraceError("Error : " & mExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "GetDicRegistryValues")
            Throw mExc
        End Try
    End Sub

    ''' <summary>
    ''' Removes every value under the key, including the entry added by SetNewDicRegistryValues.
    ''' Unlike the other helpers, a WindowsApplicationException raised here is also wrapped with
    ''' this method's own error number.
    ''' </summary>
    Private Sub ClearDicRegistryValues(ByVal regKey As RegistryKey)
        Dim valueName As String
        TraceHelp.DebutTrace(Me.GetType.ToString(), "ClearDicRegistryValues")
        Try


            For Each valueName In regKey.GetValueNames

                ' GetValueNames returns an array snapshot, so deleting values while iterating
                ' over it does not disturb the loop.
                regKey.DeleteValue(valueName)
            Next

            TraceHelp.FinTrace(Me.GetType.ToString(), "ClearDicRegistryValues")
        Catch ex As Exception
            Dim mExc As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction ClearDicRegistryValues du point : " & Me.GetType.ToString, ex)

            mExc.ErrorNumber = enuExceptionNumber.AU4x6201_ClearDicRegistryValues_Error
            Trace.TraceError("Error : " & mExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "ClearDicRegistryValues")
            Throw mExc
        End Try
    End Sub

    Private Sub SetNewDicRegistryValues(ByVal regKey As RegistryKey)

        Dim builder As New System.Text.StringBuilder
        TraceHelp.DebutTrace(Me.GetType.ToString(), "SetNewDicRegistryValues")
        Try

            ' The exercise dictionary takes the name "1". The loop below then raises each
            ' numeric name by one, e.g. "1" becomes "2" and "2" becomes "3", so the user's
            ' entries keep their relative order behind it.
            regKey.SetValue("1", "JALRALOR.DIC", RegistryValueKind.String)

            For Each reg As RegistryValue In registryNewDictionnaries

                Select Case reg.Type

                    Case RegistryValueKind.String

                        'if the name of the key is an integer then adding 1 to the name
                        Dim tmp As Integer = 0

                        If Integer.TryParse(reg.Name, tmp) Then

                            ' A whole-name number is raised by one: "9" becomes "10". TryParse
                            ' succeeding guarantees that CInt parses the name. A name equal to
                            ' Integer.MaxValue overflows on the + 1 and is reported through
                            ' the catch below as SetNewDicRegistryValues_Error.
                            reg.Name = (CInt(reg.Name) + 1).ToString

                        ElseIf reg.Name.IndexOf("_") <> -1 Then

                            ' Only the text before the first underscore is treated as the
                            ' number. The rest is rebuilt with its underscores intact, so
                            ' "3_a_b" becomes "4_a_b". A name like "a_b" with no leading
                            ' number is written back unchanged.
                            Dim subItems() As String = reg.Name.Split("_"c)

                            'If the Name item as the following "<number>_<string>' 
                            '    only the integer will be incremented
                            If Integer.TryParse(subItems(0), tmp) Then


                                subItems(0) = (CInt(subItems(0)) + 1).ToString()

                                'reinit length
                                builder.Length = 0

                                Dim j As Integer
                                'append new items
                                For j = 1 To subItems.GetUpperBound(0)
                                    builder.Append("_")
                                    builder.Append(subItems(j))
                                Next j

                                'setting the new name
                                reg.Name = subItems(0) + builder.ToString

                            End If
                        End If

                    Case Microsoft.Win32.RegistryValueKind.Binary

                        'the reg.Name is composed of <number>_<string> (example  : 89_C;\Program Files\Microsoft Office\OFFICE11\PROOF\MSPTBR10.LEX)
                        Dim subItems() As String = reg.Name.Split("_"c)
                        Dim tmp As Integer = 0

                        If Integer.TryParse(subItems(0), tmp) Then

                            'Only the integer will be incremented
                            subItems(0) = (CInt(subItems(0)) + 1).ToString
                            'reinit length
                            builder.Length = 0

                            'appending all items

                            Dim i As Integer
                            For i = 1 To subItems.GetUpperBound(0)
                                builder.Append("_")
                                builder.Append(subItems(i))
                            Next i

                            reg.Name = subItems(0) + builder.ToString

                        End If


                End Select

                ' Values of any other kind, such as DWord or MultiString, arrive here with
                ' their names unchanged. Every value is written back, renamed or not, because
                ' the key was cleared before this method was called.
                regKey.SetValue(reg.Name, reg.Value, reg.Type)
            Next

            TraceHelp.FinTrace(Me.GetType.ToString(), "SetNewDicRegistryValues")
        Catch ex As Exception
            Dim mExc As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction SetNewDicRegistryValues du point : " & Me.GetType.ToString, ex)

            mExc.ErrorNumber = enuExceptionNumber.AU4x6201_SetNewDicRegistryValues_Error
            Trace.TraceError("Error : " & mExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "SetNewDicRegistryValues")
            Throw mExc
        End Try

    End Sub

    Private Sub RestoreDicRegistryValues(ByVal regKey As RegistryKey)
        TraceHelp.DebutTrace(Me.GetType.ToString(), "RestoreDicRegistryValues")
        Try

            'restoring old data
            If registryOldDictionnaries IsNot Nothing Then

                For Each reg As RegistryValue In registryOldDictionnaries
                    regKey.SetValue(reg.Name, reg.Value, reg.Type)
                Next
            End If

            TraceHelp.FinTrace(Me.GetType.ToString(), "RestoreDicRegistryValues")

        Catch ex As Exception
            Dim mExc As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction RestoreDicRegistryValues du point : " & Me.GetType.ToString, ex)

            mExc.ErrorNumber = enuExceptionNumber.AU4x6201_RestoreDicRegistryValues_Error
            Trace.TraceError("Error : " & mExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "RestoreDicRegistryValues")
            Throw mExc
        End Try
    End Sub

    Private Sub DeleteJalralorDictionary()

        ' Only this one file in the roaming UProof folder is removed, and a missing file is
        ' not an error.
        Dim targetFile As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft\UProof")

        If My.Computer.FileSystem.FileExists(targetFile & "\JALRALOR.DIC") Then
            My.Computer.FileSystem.DeleteFile(targetFile & "\JALRALOR.DIC")
        End If

    End Sub

#End Region

#Region "Class"
    ''' <summary>
    ''' Mutable holder for one registry value's name, kind and data. Name is changed in place
    ''' when entries are shifted.
    ''' </summary>
    Private Class RegistryValue
        Private valueType As Microsoft.Win32.RegistryValueKind
        Private valueName As String
        Private objectValue As Object

        Public Sub New(ByVal name As String, ByVal type As Microsoft.Win32.RegistryValueKind, ByVal value As Object)

            Me.Name = name
            Me.Type = type
            Me.Value = value

        End Sub

        Public Property Type() As Microsoft.Win32.RegistryValueKind
            Get
                Return valueType
            End Get
            Set(ByVal value As Microsoft.Win32.RegistryValueKind)
                valueType = value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return valueName
            End Get
            Set(ByVal Value As String)
                valueName = Value
            End Set
        End Property

        Public Property Value() As Object
            Get
                Return objectValue
            End Get
            Set(ByVal Value As Object)
                objectValue = Value
            End Set
        End Property
    End Class

#End Region


End Class
