' Runs one Excel exercise through the plugin's phases: it checks Excel, saves the user's settings,
' copies a template workbook into the working folder and opens it, then records its sheets and a
' cell comment before saving it. Before grading it checks that Excel, the working file, its sheets
' and that comment still match what was recorded. It grades the first sheet's print area, then
' closes files and restores the saved settings. The userParameters and workbookManager fields
' carry state from the early phases to the later ones, so the phases must run in order on the same
' instance.
Imports MSWORD = Microsoft.Office.Interop.Word
Imports MSExcel = Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports System.ComponentModel
Imports System.IO

Friend Class AU4x8313
    Inherits AssignedUnitModel

#Region "Members"
    ''' <summary>
    ''' Captured by PreInit and passed back to RestoreUserParameters in TestComplete; if PreInit
    ''' returns early on an invalid application it is never set.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Shared between phases: InitComplete fills its comment cells, active cells, sheet count and
    ''' sheet names, and PreTest compares the open workbook against those values, so InitComplete
    ''' must have run on this instance before PreTest.
    ''' </summary>
    Private workbookManager As New WorkbookManager()
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the pioPaths field; Init, PreTest and TestComplete derive the source path,
    ''' working folder, working file and template folder from it, so it has to be set before Init
    ''' runs.
    ''' </summary>
    Protected Property Paths As V2016.Excel.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As V2016.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Enum"
    ''' <summary>
    ''' One number per phase, consecutive from PreInit to TestComplete; each goes into ErrorNumber
    ''' on the exception a phase throws when it wraps an unexpected error, so the number identifies
    ''' the failing phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8313_PreInit_Error = 64510038
        AU4x8313_Init_Error = 64510039
        AU4x8313_InitComplete_Error = 64510040
        AU4x8313_PreTest_Error = 64510041
        AU4x8313_Test_Error = 64510042
        AU4x8313_TestComplete_Error = 64510043
    End Enum
#End Region

#Region "Methods"
    '<summary>
    'Before initialization
    '</summary>
    '<returns></returns>
    '<remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            Dim rsRetour As AssignedUnit.ReadyState

            'Check Excel installation
            rsRetour = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok state from the Excel check returns at once, so CommonTasks and
            ' SaveUserParameters do not run and MyBase.PreInit is not called.
            If rsRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return rsRetour
            End If

            Dim ProcessName As String = Resources.ApplicationProcessName
            Dim AU101 As My.Component.PreInit.AU101 = Nothing

            'Kill all running Excel.exe process 
            My.Component.PreInit.CommonTasks(ProcessName, AU101)

            'Save user parameters
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' Throw with no argument rethrows the caught exception unchanged, keeping its own
            ' error number; only exceptions of other types are wrapped below.
            Throw
        Catch exp As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, exp)
            ' The wrapped exception keeps the original as its inner exception and takes this
            ' phase's number, and it is written to the trace before being thrown.
            err.ErrorNumber = CInt(enuExceptionNumber.AU4x8313_PreInit_Error)
            Trace.TraceError("Error : " + err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw err
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' The base result is returned only when every step above succeeded without an early
        ' return.
        Return MyBase.PreInit()
    End Function

    '<summary>
    'Initialization
    '</summary>
    '<returns></returns>
    '<remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        'Declarations
        Dim ffiDestinationTemplate As FileInfos

        Try
            ' Describes a copy from the source folder into the working folder; the single
            ' FileInfos entry added below names the template and the name it gets in the working
            ' folder.
            Dim fosDestinationTemplate As New FolderInfos With {
                .SourceFolder = Paths.SourceFilePath,
                .DestinationFolder = Paths(Resources)
                }
            Dim wksDestinationTemplate As MSExcel.Workbook

            'get the source file to copy in the working folder
            ffiDestinationTemplate = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fosDestinationTemplate.FileInfosList.Add(ffiDestinationTemplate)

            ' copy the file
            Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(fosDestinationTemplate)

            ' Opens the copy using the same File_DestinationName_1 value given to the copy as its
            ' destination name, so the file opened is the one just copied; Activate makes it the
            ' ActiveWorkbook that InitComplete and Test later read.
            wksDestinationTemplate = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            wksDestinationTemplate.Activate()

            'Set window state
            If Not wksDestinationTemplate Is Nothing Then
                ' Puts the Excel window in its normal state, neither minimized nor maximized.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MSExcel.XlWindowState.xlNormal
            End If

            'Kill all running Excel.Exe not in the original list
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch exp As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, exp)
            err.ErrorNumber = CInt(enuExceptionNumber.AU4x8313_Init_Error)
            Trace.TraceError("Error : " + err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw err
        Finally
            ' Runs on success and on failure, dropping the reference to the file description.
            ffiDestinationTemplate = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        ' Returned only if the copy, the open and FinalTasks all completed.
        Return MyBase.Init()
    End Function

#Region "Init complete"
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        'define objects
        Dim Workbook As MSExcel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            'set objects
            Workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'create comment
            Me.workbookManager.CommentCells.Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(1, "N22"))
            ' Relies on Init having left the copied workbook active, since the workbook is taken
            ' from ActiveWorkbook; the N22 entry recorded here is what PreTest's IsCommentOK later
            ' checks.
            My.Component.InitComplete.CreateComment(Resources, Workbook, Me.workbookManager.CommentCells)

            'position active cell
            Me.workbookManager.ActiveCells.Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(1, "C1"))
            My.Component.InitComplete.ActiveCell(Resources, Workbook, Me.workbookManager.ActiveCells)

            ' Excel freezes panes at the active window's current selection, so the result depends
            ' on what the preceding ActiveCell call selected.
            My.Component.ApplicationManager.Application.ActiveWindow.FreezePanes = True

            ' Columns A and B of the first sheet are repeated on every printed page.
            CType(Workbook.Sheets(1), MSExcel.Worksheet).PageSetup.PrintTitleColumns = "$A:$B"

            'get workbook objects
            workbookManager.SheetsCount = Workbook.Sheets.Count
            ' Excel sheet indexes start at 1, so the loop covers every sheet; the count and names
            ' stored here are what IsSheetNumberOK and IsSheetsNameOK compare against in PreTest.
            For i As Integer = 1 To Workbook.Sheets.Count
                Me.workbookManager.SheetsNames.Add(CType(Workbook.Sheets(i), MSExcel.Worksheet).Name)
            Next

            'position active cell
            Me.workbookManager.ActiveCells.Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(1, "M1"))
            ' ActiveCells is never cleared, so this call receives both the C1 entry added earlier
            ' and the M1 entry; the save that follows writes the comment and settings above to the
            ' working file.
            My.Component.InitComplete.ActiveCell(Resources, Workbook, Me.workbookManager.ActiveCells)

            'save workbook
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch exp As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, exp)
            err.ErrorNumber = CInt(enuExceptionNumber.AU4x8313_InitComplete_Error)
            Trace.TraceError("Error : " + err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw err
        Finally

            'release objects
            Workbook = Nothing


        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

    '<summary>
    'Before test
    '</summary>
    '<returns></returns>
    '<remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim rsRetour As AssignedUnit.ReadyState
        Dim Workbook As MSExcel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        ' Each check below runs only if every earlier one returned Ok; the first non-Ok state is
        ' returned as it is and the base PreTest is not called.
        Try
            'Check background 	process 
            rsRetour = My.Component.PreTest.CommonTasks(Resources)
            If rsRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsRetour
            End If

            'Set focus to Excel
            My.Component.ApplicationManager.Activate()

            'Does the file open ? 
            rsRetour = My.Component.PreTest.IsInEditMode(Resources)
            If rsRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsRetour
            End If

            'Is the Default jalralor template present ? 
            rsRetour = My.Component.PreTest.GetWorkBook(Resources, Workbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' GetWorkBook is given the Workbook variable and the working file path;
            ' IsWorkBookActive and the sheet and comment checks below receive that same variable.
            If rsRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsRetour
            End If

            'if the message box is still here press enter
            rsRetour = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If rsRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsRetour
            End If

            'check if the intervention file is active
            rsRetour = My.Component.PreTest.IsWorkBookActive(Resources, Workbook)
            If rsRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsRetour
            End If

            'check if the sheets have the expected number
            rsRetour = My.Component.PreTest.IsSheetNumberOK(Resources, Workbook, workbookManager.SheetsCount)
            If rsRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsRetour
            End If

            'check if the sheets have the expected name
            rsRetour = My.Component.PreTest.IsSheetsNameOK(Resources, Workbook, workbookManager.SheetsNames)
            If rsRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsRetour
            End If

            'check the comment in N22
            rsRetour = My.Component.PreTest.IsCommentOK(Resources, Workbook, workbookManager.CommentCells)
            If rsRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsRetour
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch exp As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, exp)
            err.ErrorNumber = CInt(enuExceptionNumber.AU4x8313_PreTest_Error)
            Trace.TraceError("Error : " + err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw err
        Finally

            'Release Objects
            Workbook = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        ' Reached only when all eight checks above returned Ok.
        Return MyBase.PreTest()
    End Function

    '<summary>
    'Test
    '</summary>
    '<remarks></remarks>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        'define object
        Dim Workbook As MSExcel.Workbook = Nothing
        Dim Worksheet As MSExcel.Worksheet = Nothing

        ' The caller's result is replaced with a new one before any grading; the active workbook
        ' is then read outside the Try, so an error there reaches the caller without the Test
        ' error number.
        result = New AssignedUnit.Result

        'set objects
        Workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try
            Worksheet = CType(Workbook.Sheets(1), MSExcel.Worksheet)
            ' An empty print area means none was set, which scores 0 with the Html_Response_SRF
            ' message.
            If Worksheet.PageSetup.PrintArea = String.Empty Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Any other area scores 0 with Html_Response_B; for example $A$1:$G$20 fails here, and
            ' only exactly $A$1:$G$18 goes on to score 100.
            If Not Worksheet.PageSetup.PrintArea = "$A$1:$G$18" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch exp As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, exp)
            err.ErrorNumber = CInt(enuExceptionNumber.AU4x8313_Test_Error)
            Trace.TraceError("Error : " + err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw err
        Finally
            Workbook = Nothing
            Worksheet = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' Every graded outcome returns Ok; pass or fail is reported only through result.Score and
        ' result.Message, and unlike the other phases the base Test is not called.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            Dim rsRetour As AssignedUnit.ReadyState

            'Are there others files open apart from those in templates and output ?  
            rsRetour = My.Component.TestComplete.CommonTasks(Resources)
            ' A non-Ok state from CommonTasks ends the phase in this block, so the working file is
            ' not closed and the user parameters are not restored.
            If rsRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On NotOk the files in the Jalralor folders are closed, but the original NotOk
                ' state is still returned unless the close itself fails, in which case its state
                ' is returned instead. Any other non-Ok state returns directly without closing
                ' anything.
                If rsRetour.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Close the other files open in jalralor folders
                    Dim rsRetourCloseFile As AssignedUnit.ReadyState
                    ' Closes files under the working folder and the template folder, both derived
                    ' from Paths.
                    rsRetourCloseFile = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If rsRetourCloseFile.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return rsRetourCloseFile
                    End If
                End If
                ' Reached for any non-Ok state from CommonTasks, whether or not the close ran,
                ' unless that close itself failed.
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rsRetour
            End If

            'Does the file open ? 
            rsRetour = My.Component.PreTest.IsInEditMode(Resources)
            If rsRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rsRetour
            End If

            'Set document to before edit
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'Are there others files open apart from those in templates and output ? 
            rsRetour = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A non-Ok result here returns before the user parameters are restored and before the
            ' Jalralor folders are closed.
            If rsRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rsRetour
            End If

            'Restore User Parameters
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Close the other files open in jalralor folders
            rsRetour = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The Jalralor folders are closed only after the user parameters from PreInit are
            ' restored; a non-Ok state here still skips the base TestComplete and the release of
            ' workbookManager.
            If rsRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rsRetour
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch exp As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, exp)
            err.ErrorNumber = CInt(enuExceptionNumber.AU4x8313_TestComplete_Error)
            Trace.TraceError("Error : " + err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw err
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' The base TestComplete runs only when every step above returned Ok.
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
