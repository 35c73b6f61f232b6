' Runs one Excel exercise through the plugin lifecycle. PreInit checks the application and saves
' user settings, and Init copies the source workbook into the working folder and opens it.
' InitComplete records a baseline from the opened file: sheet count and names, the comment cell,
' and the sparkline series and low-point colors. PreTest checks that the workbook still has a
' gradable shape, Test grades the sparkline in L4:L7 of the first sheet, and TestComplete closes
' files and restores the settings. The baseline lives in instance fields, so InitComplete must run
' before PreTest and Test on the same object. Each phase rethrows WindowsApplicationException
' unchanged and wraps any other exception with its own error number.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Linq
Imports Microsoft.Office.Interop.Excel
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

''' <summary>
''' The phase overrides are the entry points; the base versions are called only on the success path,
''' and their ready state is the one returned.
''' </summary>
Friend Class AU4x8415
    Inherits AssignedUnitModel

#Region "Fields"

    'declare  your variables
    Private userParameters As UserParameters
    ''' <summary>
    ''' Holds the baseline that InitComplete writes and PreTest compares against. InitComplete adds
    ''' entries to its collections without clearing them, so a second InitComplete call on the same
    ''' instance would stack duplicates.
    ''' </summary>
    Dim workbookManager As New WorkbookManager
    ''' <summary>
    ''' Series color of the first sparkline group as recorded in InitComplete. Test fails the user
    ''' if the current color differs from it.
    ''' </summary>
    Dim colorSparkline As Integer
    ''' <summary>
    ''' Low-point marker color as recorded in InitComplete. Test requires the current color to be
    ''' different, so the user is expected to change it.
    ''' </summary>
    Dim colorLowPoint As Integer

#End Region

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base field pioPaths. DirectCast throws if that field holds an object of
    ''' another type, and the setter writes straight to the base field so both sides share one
    ''' object.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per phase plus one for the sparkline
    ''' check, so traces show where a failure arose.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8415_PreInit_Error = 64510235
        AU4x8415_Init_Error = 64510236
        AU4x8415_InitComplete_Error = 64510237
        AU4x8415_PreTest_Error = 64510239
        AU4x8415_Test_Error = 64510240
        AU4x8415_TestComplete_Error = 64510241
        AU4x8415_IsSparklineOk_Error = 64510243
    End Enum

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' If the application is not valid, that state is returned at once, skipping the common
            ' tasks and the saving of userParameters, which then stays Nothing.
            Dim tmpReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If Not (tmpReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return tmpReadyState
            End If
            'done auto
            Dim iAU101 As My.Component.PreInit.AU101 = Nothing
            ' iAU101 goes in as Nothing and is not read again after this call.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, iAU101)

            'save UserParameters
            userParameters = My.Component.PreInit.SaveUserParameters()
        Catch wae As WindowsApplicationException
            ' Exceptions already of the plugin's own type keep their error number; only the trace
            ' is closed before rethrowing.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit error number and logged before being
            ' thrown; the same pattern repeats in every phase below.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8415_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the outcome comes from the base class, not from the checks above, which only
        ' return early on failure.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim iFileInfos As Base.Component.FileInfos

        Try
            ' Source is the component's source folder; destination is the folder returned by the
            ' default Paths property for these resources, the same folder later given to
            ' FinalTasks and TestComplete.
            Dim iFolderInfos As New Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Resources)}
            ' A single source/destination pair is copied. The File_DestinationName_1 key is reused
            ' to open the copy here and in PreTest, so all uses resolve to the same working file
            ' name.
            iFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            iFolderInfos.FileInfosList.Add(iFileInfos)
            Base.Component.FileSystem.FileCopy(iFolderInfos)

            'open workbook
            Dim iWorkbook As Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activation makes this the ActiveWorkbook that InitComplete and Test later read
            ' through the application, without holding a reference to it.
            iWorkbook.Activate()
            If iWorkbook IsNot Nothing Then
                ' Maximizes the active window so the user sees the opened exercise workbook full
                ' size.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' Receives the destination folder, the one the working file was copied into.
            My.Component.Init.FinalTasks(Paths(Resources))
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8415_Init_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            ' Only the local reference is dropped; the workbook stays open for the later phases.
            iFileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim tmpWorkbook As Workbook = Nothing
        Dim tmpRange As Microsoft.Office.Interop.Excel.Range = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Relies on Init having activated the working copy; if the user switched workbooks in
            ' between, the baseline would be read from the wrong file.
            tmpWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'add comment
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            ' Registers the pair (1, "K9") and passes the whole collection to CreateComment.
            ' PreTest later hands the same collection to IsCommentOK.
            My.Component.InitComplete.CreateComment(Resources, tmpWorkbook, workbookManager.CommentCells)

            'activate cell
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "L4:L7"))
            ' The range L4:L7 is also where the graded sparkline group lives.
            My.Component.InitComplete.ActiveCell(Resources, tmpWorkbook, workbookManager.ActiveCells)

            ' Baseline for IsSheetNumberOK in PreTest; adding or removing sheets afterward blocks
            ' grading.
            workbookManager.SheetsCount = tmpWorkbook.Sheets.Count

            'record current name
            For i As Integer = 1 To tmpWorkbook.Sheets.Count
                ' Sheets is 1-based, so the loop runs 1..Count. Any sheet that is not a Worksheet
                ' makes the cast fail, and the failure surfaces as the InitComplete error.
                workbookManager.SheetsNames.Add(CType(tmpWorkbook.Sheets(i), Worksheet).Name)
            Next

            ' Reads the first sparkline group of L4:L7 on sheet 1. If the range has no sparkline
            ' group, the indexer throws and InitComplete fails with its wrapped error.
            tmpRange = CType(tmpWorkbook.Sheets(1), Worksheet).Range("L4:L7")
            ' Colors are read back as numbers and converted with CInt so Test can compare them as
            ' plain integers.
            colorSparkline = CInt(tmpRange.SparklineGroups(1).SeriesColor.Color)
            colorLowPoint = CInt(tmpRange.SparklineGroups(1).Points.Lowpoint.Color.Color)

            ' Saving stores the comment and active-cell changes in the working file before the
            ' user starts.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8415_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        Finally
            tmpWorkbook = Nothing
            tmpRange = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim tmpReadyState As AssignedUnit.ReadyState
        Dim tmpWorkbook As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try


            ' Each check below returns its non-Ok state immediately, so the first failing check
            ' decides what the user is told and later checks do not run.
            tmpReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not (tmpReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            'done auto
            My.Component.ApplicationManager.Activate()
            ' Excel rejects most automation while a cell is being edited, so this check comes
            ' before any workbook access.
            tmpReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If Not (tmpReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            'optional
            tmpReadyState = My.Component.PreTest.GetWorkBook(Resources, tmpWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' GetWorkBook fills tmpWorkbook by reference; every following check uses that object,
            ' so this call must come first.
            If Not (tmpReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If
            ' Checked by file name rather than by the workbook object.
            tmpReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Not (tmpReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If
            ' Confirms the workbook found above is the active one, since Test reads ActiveWorkbook
            ' rather than tmpWorkbook.
            tmpReadyState = My.Component.PreTest.IsWorkBookActive(Resources, tmpWorkbook)
            If Not (tmpReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' Compared against the count recorded in InitComplete.
            tmpReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, tmpWorkbook, workbookManager.SheetsCount)
            If Not (tmpReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If
            ' Compared against the names recorded in InitComplete, in sheet order.
            tmpReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, tmpWorkbook, workbookManager.SheetsNames)
            If Not (tmpReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' Checks the comment cells registered in InitComplete, i.e. K9.
            tmpReadyState = My.Component.PreTest.IsCommentOK(Resources, tmpWorkbook, workbookManager.CommentCells)
            If Not (tmpReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' Inspects H4:K7 on sheet 1, the same address IsSparklineOk requires as the sparkline
            ' source.
            tmpReadyState = My.Component.PreTest.IsEmptyCell(Resources, CType(tmpWorkbook.Sheets(1), Worksheet), New String() {"H4:K7"})
            If Not (tmpReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' Structural sparkline check; it runs last so that Test can index SparklineGroups(1)
            ' without failing.
            tmpReadyState = IsSparklineOk(Resources, tmpWorkbook)
            If Not (tmpReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8415_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        Finally
            tmpWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every check returned Ok.
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        'declare result
        Dim tmpRange As Microsoft.Office.Interop.Excel.Range = Nothing
        ' result is replaced before the Try, so the caller gets a fresh object even if an
        ' exception is thrown.
        result = New Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' Same first sheet and range that the baseline was read from in InitComplete.
            tmpRange = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Worksheet).Range("L4:L7")
            ' The checks run in order and the first failure sets the message. For example, with
            ' markers hidden and the color also changed, the message is Html_Response_SRF, not
            ' Html_Response_B.
            If Not tmpRange.SparklineGroups(1).Points.Markers.Visible Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The series color must match the baseline; any change scores 0.
            If CInt(tmpRange.SparklineGroups(1).SeriesColor.Color) <> colorSparkline Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Equal to the baseline means the low-point color was not changed, which scores 0. For
            ' example, baseline 255 and current 255 fails, while current 65280 passes this check.
            If CInt(tmpRange.SparklineGroups(1).Points.Lowpoint.Color.Color) = colorLowPoint Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only when all three checks pass; the score is all or nothing, 0 or 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8415_Test_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        Finally
            tmpRange = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' A grading failure still returns Ok; the outcome travels in result.Score, and the ready
        ' state only reports whether grading ran.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' A None state triggers cleanup of the working and template folders before returning.
            ' A failed cleanup returns its own state instead of None, and other non-Ok states
            ' return without cleanup.
            Dim tmpReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not (tmpReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                If (tmpReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim tmpCloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not (tmpCloseReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return tmpCloseReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tmpReadyState
            End If

            'done auto
            tmpReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If Not (tmpReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tmpReadyState
            End If

            'close working file and save
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'close others files
            tmpReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Stops before restoring user parameters, so settings stay changed if other files
            ' cannot be closed.
            If Not (tmpReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tmpReadyState
            End If

            ' Puts back what PreInit saved; userParameters is Nothing if PreInit returned early.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Final cleanup of any files still open from the destination and template folders.
            tmpReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If Not (tmpReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tmpReadyState
            End If
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8415_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function


#Region "Traitements"

    ''' <summary>
    ''' Returns ShowDialogAndStartAgain with a single shared warning (General_Message_D) whenever
    ''' the L4:L7 sparkline on sheet 1 is missing or wrong, and Ok otherwise. It is called from
    ''' PreTest, so a failure sends the user back before Test runs.
    ''' </summary>
    Private Function IsSparklineOk(ByVal resources As V1.ResourceManager, ByRef workbook As Workbook) As AssignedUnit.ReadyState
        Dim iMessageBoxContent As V1.Forms.MessageBoxContent = Nothing
        Dim tmpRange As Microsoft.Office.Interop.Excel.Range = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsSparklineOk")
        Try
            ' The message is built up front because all three failure branches return the same
            ' content.
            iMessageBoxContent = New V1.Forms.MessageBoxContent
            iMessageBoxContent.Message = resources.GetStringValue("General_Message_D")
            iMessageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
            iMessageBoxContent.Buttons = MessageBoxButtons.OK
            iMessageBoxContent.Icon = MessageBoxIcon.Warning


            ' workbook is the one located by GetWorkBook in PreTest, not ActiveWorkbook.
            tmpRange = CType(workbook.Sheets(1), Worksheet).Range("L4:L7")

            'verif sparkline
            If tmpRange.SparklineGroups.Count = 0 Or tmpRange.SparklineGroups.Count > 1 Then
                ' Exactly one group is required; zero groups or several groups over the range both
                ' fail. Or evaluates both Count reads, which is harmless here.
                TraceHelp.FinTrace(Me.GetType.ToString, "IsSparklineOk", "ShowDialogAndStartAgain#1")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, iMessageBoxContent)
            End If

            ' Plain string comparison, so the source must read exactly H4:K7; any other textual
            ' form of the address fails.
            If tmpRange.SparklineGroups(1).SourceData <> "H4:K7" Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsSparklineOk", "ShowDialogAndStartAgain#2")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, iMessageBoxContent)
            End If

            ' Only the line sparkline type passes; column and win/loss types fail.
            If tmpRange.SparklineGroups(1).Type <> XlSparkType.xlSparkLine Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsSparklineOk", "ShowDialogAndStartAgain#3")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, iMessageBoxContent)

            End If

            ' All structural checks passed; Test may now read markers and colors of group 1.
            TraceHelp.FinTrace(Me.GetType.ToString, "IsSparklineOk", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsSparklineOk")
            Throw
        Catch ex As Exception
            ' Wrapped with the IsSparklineOk error number, and then handled by PreTest's catch,
            ' which rethrows it unchanged because it is already a WindowsApplicationException.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode isValuesCorrect", ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8415_IsSparklineOk_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "IsSparklineOk")
            Throw wae
        Finally
            tmpRange = Nothing
        End Try
    End Function


#End Region

End Class
