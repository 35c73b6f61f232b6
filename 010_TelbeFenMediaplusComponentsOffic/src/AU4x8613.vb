' Runs one Excel exercise through the life cycle that the base model drives. PreInit checks the
' application and saves the user's settings. Init copies a template workbook into the working
' folder and opens it. InitComplete adds a comment, sets active cells, turns pivot table selection
' off and records the workbook's shape; PreTest then checks that shape is unchanged. Test scores
' whether pivot table selection was turned back on, and TestComplete closes files and restores the
' settings. userParameters carries state from PreInit to TestComplete, and workbookManager from
' InitComplete to PreTest, so the phases depend on running in that order.
Option Explicit On
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' AU4x8613
''' </summary>
Class AU4x8613
    Inherits AssignedUnitModel

#Region "Properties"

#Region "Private Properties"

    ''' <summary>
    ''' Filled at the end of PreInit and read only in TestComplete, where it is handed to
    ''' RestoreUserParameters.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created in the constructor. InitComplete fills its CommentCells, ActiveCells, SheetsCount
    ''' and SheetsNames, and PreTest compares the open workbook against those values.
    ''' </summary>
    Private workbookManager As Tools.WorkbookManager

    ''' <summary>
    ''' Each phase's catch-all handler stamps its wrapper exception with one of these values. Init
    ''' and InitComplete use the same message text, so this number is what tells their failures
    ''' apart.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8613_PreInit_Error = 64510549
        AU4x8613_Init_Error = 64510550
        AU4x8613_InitComplete_Error = 64510552
        AU4x8613_PreTest_Error = 64510554
        AU4x8613_Test_Error = 64510557
        AU4x8613_TestComplete_Error = 64510559
    End Enum

#End Region

#Region "Public Properties"

#Region "Overrides Properties"

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property

#End Region

#End Region

#Region "Protected Properties"

    ''' <summary>
    ''' Shadows the base property to expose the stored pioPaths as Component.Paths. DirectCast
    ''' throws InvalidCastException if the base holds a paths object of another type, and every
    ''' Me.Paths call below depends on that cast.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#End Region

#Region "Public Constructors"

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()
        Me.workbookManager = New WorkbookManager()
    End Sub

#End Region

#Region "Overrides Methods"

    ''' <summary>
    ''' PreInit method : check process version and address prerequisites to the Init method
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        'Trace DEBUG
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "PreInit")

        ' A non-Ok version check returns at once. CommonTasks and SaveUserParameters are then
        ' skipped, so userParameters stays Nothing.
        Try
            'Check Application version
            Dim oResult As ReadyState
            oResult = My.Component.PreInit.IsValidApplication(Resources)
            If Not (oResult.ReadyState = ReadyState.EnuReadyState.Ok) Then
                'Trace DEBUG
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
                Return oResult
            End If

            'We create the exercice Microsoft office Excel
            Dim processName As String = Resources.ApplicationProcessName
            Dim au101 As My.Component.PreInit.AU101 = Nothing

            My.Component.PreInit.CommonTasks(processName, au101)

            ' Captured before Init and InitComplete change the Excel session, including the pivot
            ' table selection setting, so that TestComplete can put the user's settings back.
            Me.userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            ' Exceptions already of this type pass through untouched, which keeps the error number
            ' set where they were raised. FinTrace is called on this path too, so every DebutTrace
            ' still gets its matching end trace.
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw
        Catch ex2 As Exception
            ' Any other failure is wrapped with the PreInit number, with the original exception as
            ' the inner exception, and written with Trace.TraceError before it is thrown. The
            ' later phases repeat this pattern with their own numbers.
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyBase.GetType.ToString, ex2)
            excep.ErrorNumber = CInt(enuExceptionNumber.AU4x8613_PreInit_Error)
            Trace.TraceError("Error : " & excep.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw excep
        End Try

        'Trace DEBUG
        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")

        'call the MyBase.PreInit
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Init method : initialize exercice resources
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        'Trace DEBUG
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "Init")

        ' Declared outside the Try so that the Finally block can clear it on success and on both
        ' failure paths.
        Dim fileInfosList As Base.Component.FileInfos

        Try
            'Copy template file to user working directory
            Dim folderInfos As New Base.Component.FolderInfos

            ' The file named by File_SourceName_1 is copied from the source path into the folder
            ' Paths returns for these resources, under the name File_DestinationName_1. FileCopy
            ' takes the list of FileInfos, which here holds a single entry.
            With folderInfos
                .SourceFolder = Me.Paths.SourceFilePath
                .DestinationFolder = Me.Paths(Resources)
            End With
            fileInfosList = New Base.Component.FileInfos( _
                    Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfosList)
            Base.Component.FileSystem.FileCopy(folderInfos)

            'Open working file
            Dim oWb As Workbook
            ' Opens the copy rather than the template, so the user's edits never reach the source
            ' file. WorkingFile builds the path from the same destination name used for the copy,
            ' keeping the two in step.
            oWb = My.Component.ApplicationManager.Application.Workbooks.Open( _
                Me.Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' Activation makes this the ActiveWorkbook. InitComplete and Test read that property
            ' and do not reopen the file by path.
            oWb.Activate()

            'Set window state : maximized (for imaging aim only)
            If Not oWb Is Nothing Then
                ' Maximizes the active Excel window.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            'Final Common tasks
            My.Component.Init.FinalTasks(Me.Paths(Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw
        Catch ex2 As Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, ex2)
            excep.ErrorNumber = CInt(enuExceptionNumber.AU4x8613_Init_Error)
            Trace.TraceError("Error : " & excep.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw excep
        Finally
            fileInfosList = Nothing
        End Try

        'Trace DEBUG
        TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")

        'call the MyBase.Init
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' InitComplete : Last initialization task, or if no initialization task is needed, initialization reliability tests.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        ' Declared outside the Try so the Finally block can drop the reference whether the method
        ' returns or throws.
        Dim wb As Workbook = Nothing

        'Trace DEBUG
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "InitComplete")

        Try
            'Get a workbook object
            wb = My.Component.ApplicationManager.Application.ActiveWorkbook

            'set comment
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K79"))
            ' K79 is recorded in CommentCells before the comment is created. PreTest passes the
            ' same list to IsCommentOK, so both steps check the same cell.
            My.Component.InitComplete.CreateComment(Resources, wb, Me.workbookManager.CommentCells)

            'set the active sheet and active cell
            With Me.workbookManager.ActiveCells
                ' Each entry pairs an integer with a cell address, and the list is passed to
                ' ActiveCell in the order it is built.
                .Add(New KeyValuePair(Of Integer, String)(1, "A29"))
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            End With
            ' Right after this, pivot table selection is switched off for the application. Test
            ' later awards the point only if it is back on.
            My.Component.InitComplete.ActiveCell(Resources, wb, Me.workbookManager.ActiveCells)

            'remove pivot table selection
            My.Component.ApplicationManager.Application.PivotTableSelection = False

            'get wb info
            Me.workbookManager.SheetsCount = wb.Sheets.Count
            ' These values are the baseline for IsSheetNumberOK and IsSheetsNameOK. Sheets is
            ' 1-based, so a workbook with 3 sheets is read at indexes 1 to 3. A chart sheet would
            ' fail the DirectCast and end up as the InitComplete error. The workbook is then saved
            ' so the new comment is in the working file on disk.
            For i As Integer = 1 To wb.Sheets.Count Step 1
                Me.workbookManager.SheetsNames.Add(DirectCast(wb.Sheets(i), Worksheet).Name)
            Next

            'Save working file (with comment)
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw
        Catch ex2 As Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, ex2)
            excep.ErrorNumber = CInt(enuExceptionNumber.AU4x8613_InitComplete_Error)
            Trace.TraceError("Error : " & excep.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw excep
        Finally
            ' Only the local reference is cleared; the workbook stays open in Excel.
            wb = Nothing
        End Try

        'Trace DEBUG
        TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")

        'Call myBase.InitComplete()
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' PreTest method : Check tests prerequisites
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        Dim oRes As ReadyState
        Dim wb As Workbook = Nothing

        'Trace DEBUG
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "PreTest")

        ' The checks run in a fixed order, and the first non-Ok state is returned unchanged, so
        ' each later check can assume the earlier ones passed. For example, if the user deleted
        ' one of four sheets, IsSheetNumberOK fails against the recorded 4, and the name, comment
        ' and pivot table checks never run.
        Try

            oRes = My.Component.PreTest.CommonTasks(Resources)
            If Not (oRes.ReadyState = ReadyState.EnuReadyState.Ok) Then
                'Trace DEBUG
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return oRes
            End If

            'Activate Excel exercice
            My.Component.ApplicationManager.Activate()

            oRes = My.Component.PreTest.IsInEditMode(Resources)
            If Not (oRes.ReadyState = ReadyState.EnuReadyState.Ok) Then
                'Trace DEBUG
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return oRes
            End If

            'Get Workbook object
            oRes = My.Component.PreTest.GetWorkBook(Resources, wb, Me.Paths.WorkingFile( _
                    Resources, Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' The wb given to GetWorkBook, together with the working file path and Paths, is the
            ' variable every later check in this method receives.
            If Not (oRes.ReadyState = ReadyState.EnuReadyState.Ok) Then
                'Trace DEBUG
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return oRes
            End If

            'Is user file opened and working file hided?
            oRes = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Not (oRes.ReadyState = ReadyState.EnuReadyState.Ok) Then
                'Trace DEBUG
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return oRes
            End If

            oRes = My.Component.PreTest.IsWorkBookActive(Resources, wb)
            If Not (oRes.ReadyState = ReadyState.EnuReadyState.Ok) Then
                'Trace DEBUG
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return oRes
            End If

            'Is the number of worksheets unchanged?
            oRes = My.Component.PreTest.IsSheetNumberOK(Resources, wb, Me.workbookManager.SheetsCount)
            If Not (oRes.ReadyState = ReadyState.EnuReadyState.Ok) Then
                'Trace DEBUG
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return oRes
            End If

            'Are the sheet names unchanged?
            oRes = My.Component.PreTest.IsSheetsNameOK(Resources, wb, Me.workbookManager.SheetsNames)
            If Not (oRes.ReadyState = ReadyState.EnuReadyState.Ok) Then
                'Trace DEBUG
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return oRes
            End If

            'Is the comment ok ?
            oRes = My.Component.PreTest.IsCommentOK(Resources, wb, Me.workbookManager.CommentCells)
            If Not (oRes.ReadyState = ReadyState.EnuReadyState.Ok) Then
                'Trace DEBUG
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return oRes
            End If

            'Is the number of PivotTable on the second sheet ok ?
            oRes = My.Component.PreTest.IsPivotTableNumberOK(Resources, DirectCast(wb.Sheets(2), Worksheet))
            ' wb.Sheets(2) needs a second sheet to exist. The earlier count check against the
            ' InitComplete baseline is what stands in front of this index.
            If Not (oRes.ReadyState = ReadyState.EnuReadyState.Ok) Then
                'Trace DEBUG
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return oRes
            End If

        Catch ex As WindowsApplicationException
            'Trace DEBUG
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw
        Catch ex2 As Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyBase.GetType.ToString, ex2)
            excep.ErrorNumber = CInt(enuExceptionNumber.AU4x8613_PreTest_Error)
            Trace.TraceError("Error : " & excep.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw excep
        Finally
            wb = Nothing
        End Try

        'Trace DEBUG
        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")

        ' Reached only when every check above returned Ok. The base class then has the final say
        ' on readiness.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Test : check result
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState

        ' result is replaced with a new object on entry, so nothing from an earlier run carries
        ' into this score.
        result = New Interfaces.AssignedUnit.Result()

        Dim workBook As Workbook
        workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        'Trace DEBUG
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "Test")

        Try

            ' False means the user left pivot table selection off, which gives score 0 and the
            ' Html_Response_SRF message. True gives 100 and HtmlWellDone. Both outcomes return Ok,
            ' so callers must read result.Score, not the ReadyState, to learn the verdict.
            If Not My.Component.ApplicationManager.Application.PivotTableSelection Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                'Trace DEBUG
                TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            'Trace DEBUG
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw
        Catch ex2 As Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyBase.GetType.ToString, ex2)
            excep.ErrorNumber = CInt(enuExceptionNumber.AU4x8613_Test_Error)
            Trace.TraceError("Error : " & excep.ToString)
            'Trace DEBUG
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw excep
        Finally
        End Try

        'Trace DEBUG
        TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' TestComplete : Action to realize once Test is done
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        'Trace DEBUG
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "TestComplete")

        Try

            Dim oRes As ReadyState
            ' A non-Ok result from the common tasks ends the method early, skipping file closing,
            ' parameter restore and the release of workbookManager.
            oRes = My.Component.TestComplete.CommonTasks(Resources)
            If Not (oRes.ReadyState = ReadyState.EnuReadyState.Ok) Then

                ' Only NotReady triggers cleanup of the Jalralor folders before returning. Any
                ' other non-Ready state returns with files left open. If the cleanup itself fails,
                ' its result is returned instead of oRes.
                If oRes.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeResult As ReadyState
                    ' The cleanup covers both the folder Paths returns for these resources and the
                    ' template folder.
                    closeResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Resources)
                    If Not (closeResult.ReadyState = ReadyState.EnuReadyState.Ok) Then
                        'Trace DEBUG
                        TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                        Return closeResult
                    End If
                End If

                'Trace DEBUG
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return oRes
            End If

            'opened user file ?
            oRes = My.Component.PreTest.IsInEditMode(Resources)
            ' If no user file is in the expected editing state, the method stops here before
            ' anything is closed.
            If Not (oRes.ReadyState = ReadyState.EnuReadyState.Ok) Then
                'Trace DEBUG
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return oRes
            End If

            'Close working file without saving
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'Close other files except from action file.
            oRes = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' CloseWorkingFile's outcome is not examined, so CloseOtherFiles is the first call at
            ' this stage that can stop the sequence. The user parameters are restored only after
            ' CloseOtherFiles returns Ok.
            If Not (oRes.ReadyState = ReadyState.EnuReadyState.Ok) Then
                'Trace DEBUG
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return oRes
            End If

            'Restore user parameters
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            'Close all files in Jalralor folder
            oRes = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Resources)
            ' This is the same folder cleanup used on the early None path. It runs after the
            ' user's settings have been restored, so a failure here does not undo that restore.
            If Not (oRes.ReadyState = ReadyState.EnuReadyState.Ok) Then
                'Trace DEBUG
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return oRes
            End If

        Catch ex As WindowsApplicationException
            'Trace DEBUG
            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw
        Catch ex2 As Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyBase.GetType.ToString, ex2)
            excep.ErrorNumber = CInt(enuExceptionNumber.AU4x8613_TestComplete_Error)
            Trace.TraceError("Error : " & excep.ToString)
            'Trace DEBUG
            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw excep
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        Me.workbookManager = Nothing

        'Trace DEBUG
        TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")

        ' Runs only after every closing step returned Ok and workbookManager has been released.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
