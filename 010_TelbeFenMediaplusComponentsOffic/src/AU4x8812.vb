' Scores an Excel task in which the copied workbook must end up shared for multi-user editing,
' through a fixed sequence of lifecycle overrides. PreInit checks the application and saves the
' user's settings into userParameters. Init copies the task file into the working folder and opens
' it, and InitComplete records comments, active cells and sheet names in workbookManager and then
' saves the workbook. PreTest compares the open workbook with what InitComplete recorded, so
' InitComplete must run first on the same instance. Test scores 0 or 100 from the active
' workbook's MultiUserEditing flag, and TestComplete closes files and restores the settings
' PreInit saved.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports XL = Microsoft.Office.Interop.Excel
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools


Friend Class AU4x8812
    Inherits AssignedUnitModel

#Region "Tools"

    ''' <summary>
    ''' One error number per lifecycle phase, running from 64510804 for PreInit to 64510809 for
    ''' TestComplete. A phase sets its number on the WindowsApplicationException it builds when it
    ''' wraps an unexpected exception.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8812_PreInit_Error = 64510804
        AU4x8812_Init_Error = 64510805
        AU4x8812_InitComplete_Error = 64510806
        AU4x8812_PreTest_Error = 64510807
        AU4x8812_Test_Error = 64510808
        AU4x8812_TestComplete_Error = 64510809
    End Enum

#End Region

#Region "Attributes"

    ''' <summary>
    ''' PreInit fills this from SaveUserParameters, and TestComplete hands it back to
    ''' RestoreUserParameters. It stays Nothing if PreInit failed or returned early before the save.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created once with the instance. TestComplete sets it to Nothing once it has got through, so
    ''' InitComplete and PreTest cannot run again on the same instance.
    ''' </summary>
    Private workbookManager As New WorkbookManager

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Exposes the base field pioPaths as Component.Paths. DirectCast throws if that field holds
    ''' some other type, and Nothing passes through unchanged.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " PreInit "

    ''' <summary>
    ''' When the application check is not Ok, its state is returned as it is, and the common tasks,
    ''' the settings save and the base PreInit are all skipped. Otherwise the caller gets whatever
    ''' MyBase.PreInit returns.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "PreInit")
        Try

            Dim isValidApp As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If isValidApp.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
                Return isValidApp
            End If

            Dim processName As String = Resources.ApplicationProcessName

            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(processName, au101)

            ' The saved settings are only put back near the end of TestComplete, after the working
            ' and other files have been closed.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' The original becomes the inner exception, and the wrapper is logged through
            ' Trace.TraceError. The trace is closed before throwing, so each DebutTrace is matched
            ' by one FinTrace on every exit path.
            Dim o1 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyBase.GetType.ToString, ex)
            With o1
                .ErrorNumber = enuExceptionNumber.AU4x8812_PreInit_Error
            End With
            Trace.TraceError("Error : " & o1.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw o1
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Copies the task file from the source folder to the working folder, opens the copy in Excel
    ''' and maximises its window. The name under the File_DestinationName_1 key is the one PreTest
    ''' later uses to find the same workbook.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "Init")
        Try

            'Copie des fichiers
            Dim folderInfos As New FolderInfos()
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths(Resources)


            ' The FileInfos entry pairs the source name with the name the copy takes in the
            ' destination folder. FileCopy then works through the whole FileInfosList.
            Dim o1 As New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(o1)

            FileSystem.FileCopy(folderInfos)

            'ouverture du fichier dans Excel
            Dim WorkBook As XL.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            WorkBook.Activate()

            ' The window is maximised only when Open gave back a workbook.
            If WorkBook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XL.XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim o1 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, ex)
            With o1
                .ErrorNumber = enuExceptionNumber.AU4x8812_Init_Error
            End With
            Trace.TraceError("Error : " & o1.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw o1
        Finally
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region " InitComplete "

    ''' <summary>
    ''' Records the state of the freshly opened workbook in workbookManager for PreTest to compare
    ''' against. It then saves the workbook so that the comments and active cells written here are
    ''' stored in the working file.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        Dim workBook As XL.Workbook = Nothing
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "InitComplete")
        Try

            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Récupération du nom des commentaires
            With workbookManager.CommentCells
                ' Each entry pairs an integer key with a cell address, here 1 with L13 and 2 with
                ' J16. CreateComment receives the whole list, and PreTest later passes the same
                ' list to IsCommentOK.
                .Add(New KeyValuePair(Of Integer, String)(1, "L13"))
                .Add(New KeyValuePair(Of Integer, String)(2, "J16"))
            End With
            My.Component.InitComplete.CreateComment(Resources, workBook, workbookManager.CommentCells)

            'Récupération des cellules actives
            With workbookManager.ActiveCells
                ' Both keys point to A1, and ActiveCell receives the list right after the comments
                ' are written.
                .Add(New KeyValuePair(Of Integer, String)(1, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            End With

            My.Component.InitComplete.ActiveCell(Resources, workBook, workbookManager.ActiveCells)

            'Récupération du nombre de feuilles
            workbookManager.SheetsCount = workBook.Sheets.Count

            'Récupération du nom des feuilles
            Dim count As Integer = workBook.Sheets.Count
            ' Excel's Sheets collection is 1-based, hence 1 To count; a workbook with three sheets
            ' gives SheetsCount 3 and three names in tab order. DirectCast to Worksheet throws
            ' InvalidCastException on a chart sheet, and that exception ends up wrapped with the
            ' InitComplete error number.
            For i As Integer = 1 To count
                workbookManager.SheetsNames.Add(DirectCast(DirectCast(workBook.Sheets(i), XL.Worksheet), XL.Worksheet).Name)
            Next

            workBook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim o1 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, ex)
            With o1
                .ErrorNumber = enuExceptionNumber.AU4x8812_InitComplete_Error
            End With
            Trace.TraceError("Error : " & o1.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw o1
        Finally
            ' Only the local reference is dropped here. The workbook stays open in Excel for the
            ' later phases.
            workBook = Nothing
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region " PreTest "

    ''' <summary>
    ''' Runs the checks one after another and returns the first state that is not Ok, so later
    ''' checks never see a workbook that failed an earlier one. Only when all checks pass does the
    ''' caller get MyBase.PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim state As ReadyState
        Dim workBook As XL.Workbook = Nothing
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "PreTest")
        Try
            'Appel des taches PreTest Communes
            state = My.Component.PreTest.CommonTasks(Resources)

            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return state
            End If

            'Mise au premier plan de l'application
            My.Component.ApplicationManager.Activate()

            'Tests spécifiques
            state = My.Component.PreTest.IsInEditMode(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return state
            End If


            ' workBook is still Nothing before this call and is passed to every check after it, so
            ' GetWorkBook has to come first among the workbook checks.
            state = My.Component.PreTest.GetWorkBook(Resources, workBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsWorkBookActive(Resources, workBook)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return state
            End If

            ' These three checks compare the open workbook with the sheet count, sheet names and
            ' comment cells that InitComplete stored in workbookManager.
            state = My.Component.PreTest.IsSheetNumberOK(Resources, workBook, workbookManager.SheetsCount)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsSheetsNameOK(Resources, workBook, workbookManager.SheetsNames)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsCommentOK(Resources, workBook, workbookManager.CommentCells)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim o1 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyBase.GetType.ToString, ex)
            With o1
                .ErrorNumber = enuExceptionNumber.AU4x8812_PreTest_Error
            End With
            Trace.TraceError("Error : " & o1.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw o1
        Finally
            workBook = Nothing
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' result is replaced with a new object on every call, and both outcomes return Ok. The
    ''' ReadyState only says the test ran, while the score carries the verdict.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState
        result = New Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "Test")
        Try

            ' MultiUserEditing is True when the active workbook is open as a shared workbook. A
            ' workbook that is not shared gives score 0 with the Html_Response_SRF message, and a
            ' shared one gives 100 with HtmlWellDone. With no active workbook the property access
            ' throws, and the exception is wrapped with the Test error number.
            If My.Component.ApplicationManager.Application.ActiveWorkbook.MultiUserEditing = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim o1 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyBase.GetType.ToString, ex)
            With o1
                .ErrorNumber = enuExceptionNumber.AU4x8812_Test_Error
            End With
            Trace.TraceError("Error : " & o1.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw o1
        Finally
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function


#End Region

#Region " TestComplete "

    ''' <summary>
    ''' Closes the working file and any other open files, puts back the settings PreInit saved, and
    ''' closes everything in the working and template folders. Any non-Ok step returns its state at
    ''' once and leaves workbookManager in place.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "TestComplete")
        Try

            Dim state As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' When the common tasks return None, the folders are still cleaned up before
                ' returning, and a failed cleanup returns its own state instead of None. Any other
                ' non-Ok state is returned with no cleanup.
                If state.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim rsAfterAction As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If rsAfterAction.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                        Return rsAfterAction
                    End If
                End If
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return state
            End If

            state = My.Component.PreTest.IsInEditMode(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return state
            End If

            ' The ReadyState from CloseWorkingFile is not checked, so the sequence goes on to
            ' CloseOtherFiles whatever it returns.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            state = My.Component.TestComplete.CloseOtherFiles(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Runs only after the files are closed. If PreInit never reached the save,
            ' userParameters is still Nothing here.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim o1 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyBase.GetType.ToString, ex)
            With o1
                .ErrorNumber = enuExceptionNumber.AU4x8812_TestComplete_Error
            End With
            Trace.TraceError("Error : " & o1.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw o1
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
