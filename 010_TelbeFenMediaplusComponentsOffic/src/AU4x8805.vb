' Grades an Excel exercise through the AssignedUnitModel phases PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, which must run in that order because later phases read state
' that earlier ones set. Setup copies the exercise workbook into the working folder and opens it.
' It then records its sheet names in workbookManager, tags every sheet with a JALRALOR custom
' property, puts a hyperlink on Z100 of the first sheet and saves. Test looks for one of two
' result files, uses an already open copy or opens it from disk, and scores 0 or 100 by checking
' that the tag is gone, the hyperlink and first sheet name survived, and B3 and I10 show 1. User
' parameters saved in PreInit are restored in TestComplete.
Imports System.IO
Imports TelbeFen.Common.Exceptions
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

Friend Class AU4x8805
    Inherits AssignedUnitModel

    '------------------------------------------------------------------------------------------------------------------------
    '   DESCRIPTION DES ERREURS  :5x999999
    '------------------------------------------------------------------------------------------------------------------------
    Private Enum enuExceptionNumber

        ''' <summary>
        ''' Each phase and check wraps unexpected exceptions with its own number from this list, so
        ''' a logged ErrorNumber shows where the failure arose; a WindowsApplicationException raised
        ''' deeper keeps its own number because it is rethrown unchanged.
        ''' </summary>
        AU4x8805_PreInit_Error = 64510698
        AU4x8805_Init_Error = 64510700
        AU4x8805_InitComplete_Error = 64510702
        AU4x8805_PreTest_Error = 64510703
        AU4x8805_Test_Error = 64510708
        AU4x8805_TestComplete_Error = 64510710
        AU4x8805_IsEntireExport_Error = 64510712
        AU4x8805_IsExportSheet1_Error = 64510713
        AU4x8805_IsCorrectResultExport_Error = 64510714
        AU4x8805_IsPresentFile_Error = 64510715
    End Enum

    ''' <summary>
    ''' Filled by PreInit through SaveUserParameters and handed to RestoreUserParameters in
    ''' TestComplete; it stays Nothing if PreInit did not reach that call.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Shared between phases: InitComplete fills its ActiveCells and SheetsNames, and Test and
    ''' IsCorrectResultExport read SheetsNames(0) as the setup name of the first sheet. TestComplete
    ''' sets it to Nothing in its Finally, so nothing that reads it may run after TestComplete.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths and reads and writes the inherited pioPaths field directly; the code
    ''' uses it as an object (SourceFilePath, WorkingFile, TemplateFolder) and, with the resources
    ''' as argument, to get the working folder path.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' Every phase and check here uses the same pattern: WindowsApplicationException passes
        ' through unchanged, any other exception is wrapped with the method's own ErrorNumber and
        ' logged through Trace.TraceError, and FinTrace runs on each exit path so every DebutTrace
        ' gets its matching end trace.
        Try

            Dim objReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A validation state other than Ok is returned as is, so the common tasks and the
            ' parameter save run only for a valid application.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

            Dim ApplicationProcessName As String = Me.Resources.ApplicationProcessName
            Dim AU101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(ApplicationProcessName, AU101)

            ' Stored for TestComplete; only after this does PreInit defer to the base
            ' implementation.
            Me.userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU4x8805_PreInit_Error
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            ' The destination is the working folder from Paths(Resources), and a single file pair
            ' is queued, so FileCopy copies File_SourceName_1 from SourceFilePath to
            ' File_DestinationName_1 in the working folder.
            Dim listFolderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths(Me.Resources)}

            '------ Copie des fichiers
            fileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            listFolderInfos.FileInfosList.Add(fileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(listFolderInfos)


            ' Opens the copy rather than the source, so the edits and the save in InitComplete go
            ' to the working file; this workbook is the ActiveWorkbook that InitComplete reads.
            Dim workBook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            workBook.Activate()

            If Not workBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU4x8805_Init_Error
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exc
        Finally
            ' Cleared whether or not the copy succeeded.
            fileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function


    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Relies on the workbook opened in Init still being active, since the file is not
            ' opened again here.
            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' ActiveCells is a List, a reference type, so the two pairs added through this local
            ' land in the manager's own list that ActiveCell receives below; each pair holds an
            ' integer and the address A1.
            Dim activeCells As List(Of KeyValuePair(Of Integer, String)) = Me.workbookManager.ActiveCells

            activeCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            activeCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))

            My.Component.InitComplete.ActiveCell(Me.Resources, workBook, Me.workbookManager.ActiveCells)
            ' Names are added in sheet order starting at index 1, as Excel's Sheets collection is
            ' 1-based, so SheetsNames(0) is the first sheet's name at setup, which Test compares
            ' with the result file's first sheet.
            For i As Integer = 1 To workBook.Sheets.Count
                Me.workbookManager.SheetsNames.Add(DirectCast(workBook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next
            For i As Integer = 1 To workBook.Sheets.Count
                sheet = DirectCast(workBook.Sheets.Item(i), Microsoft.Office.Interop.Excel.Worksheet)
                ' Every sheet gets the JALRALOR custom property. IsEntireExport fails the export
                ' if any sheet of the reopened file still carries it, so this loop has to cover
                ' all sheets and the name must match the one searched there.
                sheet.CustomProperties.Add("JALRALOR", "")
            Next

            sheet = DirectCast(workBook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' Marker that the result checks look for: IsExportSheet1 and IsCorrectResultExport
            ' both need at least one hyperlink on Z100 of the first sheet. The address is empty;
            ' only the presence of the hyperlink is tested.
            sheet.Hyperlinks.Add(sheet.Range("Z100"), "")
            ' Saving writes the tags and the hyperlink into the working file the user starts from.
            workBook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU4x8805_InitComplete_Error
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exc
        Finally
            workBook = Nothing
            sheet = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Each check runs only if the previous one returned Ok, and the first non-Ok state is
            ' returned as is; the application is activated before the edit mode check.
            Dim objReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            My.Component.ApplicationManager.Activate()
            objReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Holds testing back while both result files exist, so Test, after a passing PreTest,
            ' is expected to find at most one.
            objReadyState = IsPresentFile(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exc As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU4x8805_PreTest_Error
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exc
        Finally

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim isOpen As Boolean = False
        ' The caller's result is replaced on entry. Every normal exit returns Ok; the grade is in
        ' result.Score, 0 or 100, and result.Message holds the text for the first failed check.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()


        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Vérification existence du fichier
            If Not System.IO.File.Exists(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_2"))) And Not System.IO.File.Exists(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_3"))) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If True Then
                ' On regarde si il est ouvert
                For i As Integer = 1 To My.Component.ApplicationManager.Application.Workbooks.Count
                    ' A result file the user still has open is used in place. Each open workbook's
                    ' FullName is normalized through formatLocalSkyDrivePath and encodePath and
                    ' compared, ignoring case, with the working-file path of either result name.
                    ' isOpen stays False for such a workbook, so it is not closed here.
                    If (Me.Paths.encodePath(Me.Paths.formatLocalSkyDrivePath(My.Component.ApplicationManager.Application.Workbooks(i).FullName, Me.Resources, "")).ToLower = Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_2")).ToLower) Or (Me.Paths.encodePath(Me.Paths.formatLocalSkyDrivePath(My.Component.ApplicationManager.Application.Workbooks(i).FullName, Me.Resources, "")).ToLower = Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_3")).ToLower) Then
                        workBook = My.Component.ApplicationManager.Application.Workbooks(i)
                        Exit For
                    End If
                Next
            End If
            ' Otherwise the file is opened from disk, with name 2 taking precedence over name 3,
            ' and isOpen = True makes each exit below close it again.
            If workBook Is Nothing And System.IO.File.Exists(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_2"))) Then
                workBook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_2")))
                isOpen = True
            End If
            If workBook Is Nothing And System.IO.File.Exists(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_3"))) Then
                workBook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_3")))
                isOpen = True
            End If
            ' The checks run in a fixed order and the first failure picks the message: a surviving
            ' JALRALOR tag gives B, a wrong first sheet in a multi-sheet file or a missing Z100
            ' hyperlink gives D, and anything IsCorrectResultExport rejects gives C.
            If Me.IsEntireExport(workBook) Then
                If isOpen = True Then
                    workBook.Close()
                End If
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf workBook.Sheets.Count <> 1 Then
                If Not DirectCast(workBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Name.ToLower() = Me.workbookManager.SheetsNames(0).ToLower() Then
                    If isOpen = True Then
                        workBook.Close()
                    End If
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            If Not Me.IsExportSheet1(workBook) Then
                If isOpen = True Then
                    workBook.Close()
                End If

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If Not Me.IsCorrectResultExport(workBook) Then
                If isOpen = True Then
                    workBook.Close()
                End If

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If isOpen = True Then
                workBook.Close()
            End If

            ' Reached only when every check above passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU4x8805_Test_Error
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exc
        Finally
            ' Clears the local reference only; the workbook was closed above only when this method
            ' opened it.
            workBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim objReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' If CommonTasks reports None, CloseAllFilesInJalralorFolders is still attempted; a
            ' non-Ok close state is returned in place of None, otherwise None is returned. Any
            ' other non-Ok state returns at once without closing anything.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If objReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            ' Its result is not checked. The later calls that return a state stop the cleanup when
            ' it is not Ok, so user parameters are restored only after CloseOtherFiles returns Ok.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 3, True)

            objReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            My.Component.TestComplete.RestoreUserParameters(userParameters)

            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU4x8805_TestComplete_Error
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exc
        Finally
            ' Runs on every exit, early returns and exceptions included, so the sheet names
            ' collected in InitComplete are gone once TestComplete has run.
            Me.workbookManager = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Scans every custom property of every sheet and returns True at the first one whose name
    ''' equals JALRALOR; sheets with no custom properties give False. A Nothing workbook makes the
    ''' first access throw, and that exception is wrapped with IsEntireExport_Error.
    ''' </summary>
    Private Function IsEntireExport(ByVal workbookWeb As Microsoft.Office.Interop.Excel.Workbook) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsEntireExport")
        Try
            For i As Integer = 1 To workbookWeb.Sheets.Count
                For j As Integer = 1 To DirectCast(workbookWeb.Sheets.Item(i), Microsoft.Office.Interop.Excel.Worksheet).CustomProperties.Count
                    If DirectCast(workbookWeb.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).CustomProperties(j).Name = "JALRALOR" Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "IsEntireExport", "True")
                        Return True
                    End If
                Next
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsEntireExport")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsEntireExport du point : " + Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU4x8805_IsEntireExport_Error
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "IsEntireExport")
            Throw exc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "IsEntireExport", "False")
        Return False
    End Function

    ''' <summary>
    ''' Looks only at cell Z100 of the first sheet, and any hyperlink count above zero gives True.
    ''' If index 1 is not a worksheet, the DirectCast throws and the exception is wrapped with
    ''' IsExportSheet1_Error.
    ''' </summary>
    Private Function IsExportSheet1(ByVal workbookWeb As Microsoft.Office.Interop.Excel.Workbook) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsExportSheet1")
        Try
            If DirectCast(workbookWeb.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Range("Z100").Hyperlinks.Count = 0 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "sheetsCorrect", "False")
                Return False
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsExportSheet1")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsExportSheet1 du point : " + Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU4x8805_IsExportSheet1_Error
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "IsExportSheet1")
            Throw exc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "IsExportSheet1", "True")
        Return True
    End Function

    ''' <summary>
    ''' Needs exactly one sheet. On that sheet it needs a hyperlink on Z100, B3 and I10 both
    ''' displaying "1", and a name equal to SheetsNames(0) when case is ignored.
    ''' </summary>
    Private Function IsCorrectResultExport(ByVal workbookMht As Microsoft.Office.Interop.Excel.Workbook) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsCorrectResultExport")
        Try
            If workbookMht.Sheets.Count <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectResultExport", "False")
                Return False
            End If

            ' Range.Text is the formatted display rather than the value, so a cell holding 1 with
            ' format 0.00 shows 1.00 and fails; Or is not short-circuit, so all three cells are
            ' read every time.
            If DirectCast(workbookMht.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Range("Z100").Hyperlinks.Count = 0 _
               Or Not DirectCast(workbookMht.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Range("B3").Text.ToString() = "1" _
               Or Not DirectCast(workbookMht.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Range("I10").Text.ToString() = "1" Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectResultExport", "False")
                Return False
            End If


            If Not DirectCast(workbookMht.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Name.ToLower() = Me.workbookManager.SheetsNames(0).ToLower() Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectResultExport", "False")
                Return False
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectResultExport")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsCorrectResultExport du point : " + Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU4x8805_IsCorrectResultExport_Error
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectResultExport")
            Throw exc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectResultExport", "True")
        Return True


    End Function

    ''' <summary>
    ''' When both result files exist in the working folder, returns ShowDialogAndStartAgain with an
    ''' OK-only exclamation box built from General_Message_D and MessageBox_Title_Warning; with one
    ''' or no file present it returns Ok. The message text comes from resourceManager, while the
    ''' paths are built from Me.Resources.
    ''' </summary>
    Private Function IsPresentFile(ByVal resourceManager As V1.ResourceManager) As AssignedUnit.ReadyState
        Dim mbc As New MessageBoxContent

        TraceHelp.DebutTrace(Me.GetType.ToString, "IsPresentFile")
        Try
            If System.IO.File.Exists(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_2"))) And System.IO.File.Exists(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_3"))) Then

                mbc.Message = resourceManager.GetStringValue("General_Message_D")
                mbc.Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                mbc.Buttons = MessageBoxButtons.OK
                mbc.Icon = MessageBoxIcon.Exclamation
                TraceHelp.FinTrace(Me.GetType.ToString, "IsPresentFile", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mbc)

            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsPresentFile")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la vérification du nombre de listes dans une feuille", ex)
            exc.ErrorNumber = enuExceptionNumber.AU4x8805_IsPresentFile_Error
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "IsPresentFile")
            Throw exc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "IsPresentFile", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


End Class
