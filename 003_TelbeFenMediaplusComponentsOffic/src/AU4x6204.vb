' Grades an Excel exercise by rewarding the state that results from deleting A5:E5 on the first
' sheet with the cells below shifted up. PreInit saves user settings, and Init copies the source
' workbook into the working folder and opens the copy. InitComplete places comments at fixed
' cells, records the sheet count and names, adds a hidden name over A5:E5 and saves. PreTest
' checks that the open workbook is still the prepared one, and Test reads where the comments ended
' up to pick a response with a score of 0 or 100. TestComplete closes the files and restores the
' saved settings. The userParameters and workbookManager fields carry state from the early phases
' to the later ones, so a single instance must run the phases in this order.
Imports System
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports CommonComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports commonForms = TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

''' <summary>
''' Every method here follows one pattern. It opens and closes a trace pair, lets a
''' WindowsApplicationException pass through unchanged, and wraps any other exception in a new one
''' that carries a French message and the method's number from enuExceptionNumber. The new exception
''' is logged with Trace.TraceError before it is thrown.
''' </summary>
Friend Class AU4x6204
    Inherits AssignedUnitModel

#Region "Enumarations"


  ''' <summary>
  ''' Enumeration of the exception numbers of the class.
  ''' </summary>
  ''' <remarks></remarks>
  Private Enum enuExceptionNumber

    ''' <summary>
    ''' The numbers are consecutive, one per method of this class, and are set only on exceptions
    ''' created in the catch blocks, so a logged number tells which method failed.
    ''' </summary>
    AU4x6204_PreInit_Error = 12370399

    AU4x6204_Init_Error = 12370400

    AU4x6204_InitComplete_Error = 12370401

    AU4x6204_PreTest_Error = 12370402

    AU4x6204_Test_Error = 12370403

    AU4x6204_TestComplete_Error = 12370404

    AU4x6204_HasComment_Error = 12370405

    AU4x6204_NoDeletedCells_Error = 12370406

    AU4x6204_NoDeletedAllCells_Error = 12370407

    AU4x6204_CheckRangeName_Error = 12370408

    AU4x6204_OnlyDeletedCells_Error = 12370409

    AU4x6204_OffsetCells_Error = 12370410


  End Enum

#End Region

#Region "Variables and Properties"

  ''' <summary>
  ''' Filled by PreInit from SaveUserParameters and passed to RestoreUserParameters in TestComplete;
  ''' it stays Nothing if PreInit returned before the save.
  ''' </summary>
  Private userParameters As Tools.UserParameters

  ''' <summary>
  ''' Carries the commented cells, active cells, sheet count and sheet names from InitComplete to
  ''' PreTest. TestComplete sets it to Nothing once it has got through, so the earlier phases cannot run again
  ''' on this instance.
  ''' </summary>
  Private workbookManager As Tools.WorkbookManager = New Tools.WorkbookManager()


#Region "Paths"


  Public Overrides ReadOnly Property Guid() As Guid
    Get

    End Get
  End Property
  ''' <summary>
  ''' Property which represent all the paths of the assigned unit
  ''' </summary>
  ''' <value></value>
  ''' <returns>The paths of the assigned unit.</returns>
  ''' <remarks></remarks>
  Protected Property Paths() As Component.Paths
    Get

      ' Assigning to the property name sets the value the getter returns.
      Paths = pioPaths

    End Get
    Set(ByVal value As Component.Paths)

      pioPaths = value

    End Set
  End Property

#End Region

#End Region

#Region "AssignedUnitModel Members"

#Region "PreInit"


  ''' <summary>
  ''' Hosting class override the PreInit method substituting its own method.
  ''' </summary>
  ''' <returns>A ReadyState instance specifying the pre-init status.</returns>
  ''' <remarks></remarks>
  Public Overrides Function PreInit() As ReadyState

    Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

    Try

      Dim preInitResult As ReadyState = My.Component.PreInit.IsValidApplication(Resources)

      ' A failed validity check returns its own state at once, so CommonTasks, the parameter save
      ' and MyBase.PreInit are all skipped.
      If Not (preInitResult.ReadyState = ReadyState.EnuReadyState.Ok) Then

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        Return preInitResult

      End If

      ' Runs only for a valid application, and before the settings are saved, so the saved
      ' settings reflect whatever CommonTasks has done.
      My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Nothing)

      userParameters = My.Component.PreInit.SaveUserParameters()

    Catch ex As WindowsApplicationException

      Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
      ' A bare Throw keeps the original stack trace of an exception that is already of the
      ' application's own type.
      Throw

    Catch ex As Exception

      ''' Trace the exception in the release version.

      Dim wWindowsApplicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString()), ex)
      ' Any other failure is wrapped so the caller always receives a WindowsApplicationException,
      ' with the original exception kept as the inner one.
      wWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x6204_PreInit_Error

      Trace.TraceError(String.Concat("Error : ", wWindowsApplicationException.ToString()))
      Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

      Throw wWindowsApplicationException

    End Try

    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

    ' The base PreInit is reached only when every step above succeeded without an early return or
    ' an exception.
    Return MyBase.PreInit()

  End Function

#End Region

#Region "Init"


  ''' <summary>
  ''' Hosting class override the Init method substituting its own method.
  ''' </summary>
  ''' <returns>A ReadyState instance specifying the init status.</returns>
  ''' <remarks></remarks>
  Public Overrides Function Init() As ReadyState

    Dim filesInfos As CommonComponent.FileInfos
    Dim infosListToAdd As CommonComponent.FolderInfos
    Dim workbook As Workbook = Nothing

    Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

    Try

      ' One folder entry describes the copy: from the source file path into the folder that Paths
      ' computes from Resources.
      infosListToAdd = New CommonComponent.FolderInfos()
      infosListToAdd.SourceFolder = Paths.SourceFilePath
      infosListToAdd.DestinationFolder = Paths(Resources)

      ' Only one file pair is listed, so only this workbook is copied, renamed from
      ' File_SourceName_1 to File_DestinationName_1.
      filesInfos = New CommonComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
      infosListToAdd.FileInfosList.Add(filesInfos)

      ' The copy has to come first, because the workbook opened on the next line is the copy in
      ' the destination folder and not the source file.
      CommonComponent.FileSystem.FileCopy(infosListToAdd)

      ' PreTest rebuilds this same path from File_DestinationName_1 in GetWorkBook, so both places
      ' must keep using that resource key.
      workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
      workbook.Activate()

      If Not (workbook Is Nothing) Then

        ' The window is maximized only when Open gave back a workbook.
        My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized

      End If

      ' Takes the same destination folder that the copy wrote into.
      My.Component.Init.FinalTasks(Paths(Resources))

    Catch ex As WindowsApplicationException

      Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
      Throw

    Catch ex As Exception

      ''' Trace the exception in the release version.

      Dim wWindowsApplicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), ex)
      wWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x6204_Init_Error

      Trace.TraceError(String.Concat("Error : ", wWindowsApplicationException.ToString()))
      Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

      Throw wWindowsApplicationException

    Finally

      ' Dropping the local references to the COM workbook and the copy descriptors runs on success
      ' and on failure alike.
      workbook = Nothing
      filesInfos = Nothing
      infosListToAdd = Nothing

    End Try

    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

    ' The base Init runs only after the copy, the open and FinalTasks have all succeeded.
    Return MyBase.Init()

  End Function

#End Region

#Region "InitComplete"


  ''' <summary>
  ''' Hosting class override the InitComplete method substituting its own method.
  ''' </summary>
  ''' <returns>A ReadyState instance specifying the init status.</returns>
  ''' <remarks></remarks>
  Public Overrides Function InitComplete() As ReadyState

    Dim sheet As Worksheet = Nothing
    Dim cell As Range = Nothing
    Dim workBook As Workbook = Nothing

    Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

    Try

      ' Uses ActiveWorkbook, so this depends on Init having opened and activated the working copy.
      workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

      ' Each key is a 1-based sheet index and each value is a cell address. On sheet 1, E13 and
      ' A45 to D45 lie below A5:E5 in columns A to E, so a shift-up deletion moves them. F5, Z1,
      ' Z5, Z45 and L11 lie outside those columns and must stay where they are.
      workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "Z1"))
      workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "F5"))
      workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "Z5"))
      workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "A45"))
      workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "B45"))
      workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "C45"))
      workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D45"))
      workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "Z45"))
      workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "L11"))
      workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "E13"))

      ' Sheets 2 to 4 get one comment each at D11; PreTest checks each of them so that a change on
      ' another sheet is caught.
      workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "D11"))

      workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(3, "D11"))

      workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(4, "D11"))


      ' Later checks compare these cells' notes with the Comment_General resource text, so the
      ' wording written here has to match that text.
      My.Component.InitComplete.CreateComment(Resources, workBook, workbookManager.CommentCells)


      ' A cell is given for each of the four sheets, with sheet 1 listed last.
      workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(4, "A1"))
      workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(3, "A1"))
      workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
      workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))

      My.Component.InitComplete.ActiveCell(Resources, workBook, workbookManager.ActiveCells)

      ' The count and the names are recorded after the comments exist; PreTest's IsSheetNumberOK
      ' and IsSheetsNameOK compare the open workbook against them.
      workbookManager.SheetsCount = workBook.Sheets.Count

      ' The Sheets collection starts at 1. The cast to Worksheet throws if any sheet is a chart
      ' sheet, and that exception ends up as InitComplete_Error.
      For i As Integer = 1 To workBook.Sheets.Count
        workbookManager.SheetsNames.Add(CType(workBook.Sheets(i), Worksheet).Name)
      Next

      sheet = My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1)

      ' A5:E5 is the block the learner is expected to delete, and it is the range the hidden name
      ' is tied to.
      cell = sheet.Range("A5:E5")
      ' Passing Visible False adds JALRALOR as a hidden name over A5:E5. CheckRangeName in Test
      ' reads it back to see whether those cells were deleted.
      My.Component.ApplicationManager.Application.ActiveWorkbook.Names.Add("JALRALOR", cell, False)

      ' Saving keeps the comments and the hidden name in the working file on disk, so they survive
      ' if the workbook is reopened before testing.
      My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

    Catch ex As WindowsApplicationException

      Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
      Throw

    Catch ex As Exception

      ''' Trace the exception in the release version.

      Dim wWindowsApplicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), ex)
      wWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x6204_InitComplete_Error

      Trace.TraceError(String.Concat("Error : ", wWindowsApplicationException.ToString()))
      Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

      Throw wWindowsApplicationException

    Finally

      sheet = Nothing
      cell = Nothing
      workBook = Nothing

    End Try

    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

    Return MyBase.InitComplete()

  End Function

#End Region

#Region "PreTest"


  ''' <summary>
  ''' Hosting class override the PreTest method substituting its own method.
  ''' </summary>
  ''' <returns>A ReadyState instance specifying the pre-test status.</returns>
  ''' <remarks></remarks>
  Public Overrides Function PreTest() As ReadyState

    Dim workBook As Workbook = Nothing

    Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

    Try

      Dim preTestResult As ReadyState

      ' Each check runs in turn and the first state that is not Ok is returned as it is, so the
      ' order of these calls decides which message the learner sees.
      preTestResult = My.Component.PreTest.CommonTasks(Resources)
      If (preTestResult.ReadyState <> ReadyState.EnuReadyState.Ok) Then

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return preTestResult

      End If

      ' The application is brought forward before the edit-mode check and the workbook lookups
      ' that follow.
      My.Component.ApplicationManager.Activate()

      preTestResult = My.Component.PreTest.IsInEditMode(Resources)
      If (preTestResult.ReadyState <> ReadyState.EnuReadyState.Ok) Then

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return preTestResult

      End If

      ' workBook is still Nothing before this call and is used by every check after it, so
      ' GetWorkBook is the call that supplies it.
      preTestResult = My.Component.PreTest.GetWorkBook(Resources, workBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
      If (preTestResult.ReadyState <> ReadyState.EnuReadyState.Ok) Then

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return preTestResult

      End If

      preTestResult = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
      If (preTestResult.ReadyState <> ReadyState.EnuReadyState.Ok) Then

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return preTestResult

      End If

      preTestResult = My.Component.PreTest.IsWorkBookActive(Resources, workBook)
      If (preTestResult.ReadyState <> ReadyState.EnuReadyState.Ok) Then

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return preTestResult

      End If

      ' Compares against the count recorded in InitComplete; a learner who adds or removes a sheet
      ' gets stopped here.
      preTestResult = My.Component.PreTest.IsSheetNumberOK(Resources, workBook, workbookManager.SheetsCount)
      If (preTestResult.ReadyState <> ReadyState.EnuReadyState.Ok) Then

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return preTestResult

      End If

      preTestResult = My.Component.PreTest.IsSheetsNameOK(Resources, workBook, workbookManager.SheetsNames)
      If (preTestResult.ReadyState <> ReadyState.EnuReadyState.Ok) Then

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return preTestResult

      End If

      ' Requires sheet 1, the graded sheet, to be the active one.
      preTestResult = My.Component.PreTest.IsSheetActive(Resources, CType(workBook.Sheets(1), Worksheet))
      If (preTestResult.ReadyState <> ReadyState.EnuReadyState.Ok) Then

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return preTestResult

      End If

      ' All eight checks are made before any of them is tested; Z1 and Z5 are not among them.
      Dim isCommentE13OK As ReadyState = My.Component.PreTest.IsCommentOK(Resources, workBook, 1, "E13")
      Dim isCommentL11OK As ReadyState = My.Component.PreTest.IsCommentOK(Resources, workBook, 1, "L11")
      Dim isCommentF5OK As ReadyState = My.Component.PreTest.IsCommentOK(Resources, workBook, 1, "F5")
      Dim isCommentZ45OK As ReadyState = My.Component.PreTest.IsCommentOK(Resources, workBook, 1, "Z45")
      Dim isCommentA45OK As ReadyState = My.Component.PreTest.IsCommentOK(Resources, workBook, 1, "A45")
      Dim isCommentB45OK As ReadyState = My.Component.PreTest.IsCommentOK(Resources, workBook, 1, "B45")
      Dim isCommentC45OK As ReadyState = My.Component.PreTest.IsCommentOK(Resources, workBook, 1, "C45")
      Dim isCommentD45OK As ReadyState = My.Component.PreTest.IsCommentOK(Resources, workBook, 1, "D45")

      ' The chained And is True only when all eight cells fail, so Ko with General_Message_D comes
      ' back only when none of them still carries a valid comment. For example, if just E13 still
      ' passes, the code falls through to the sheet 2 to 4 checks.
      If (Not isCommentE13OK.ReadyState = ReadyState.EnuReadyState.Ok) And
      (Not isCommentL11OK.ReadyState = ReadyState.EnuReadyState.Ok) And
      (Not isCommentF5OK.ReadyState = ReadyState.EnuReadyState.Ok) And
      (Not isCommentZ45OK.ReadyState = ReadyState.EnuReadyState.Ok) And
      (Not isCommentA45OK.ReadyState = ReadyState.EnuReadyState.Ok) And
      (Not isCommentB45OK.ReadyState = ReadyState.EnuReadyState.Ok) And
      (Not isCommentC45OK.ReadyState = ReadyState.EnuReadyState.Ok) And
      (Not isCommentD45OK.ReadyState = ReadyState.EnuReadyState.Ok) Then

        Dim messageBoxContent As New commonForms.MessageBoxContent()
        With messageBoxContent
          .Message = Resources.GetStringValue("General_Message_D")
          .Title = Resources.GetStringValue("MessageBox_Title_Warning")
          .Buttons = MessageBoxButtons.OK
          .Icon = MessageBoxIcon.Exclamation
        End With

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest", "General_Message_D")

        Return New ReadyState(ReadyState.EnuReadyState.Ko, messageBoxContent)

      End If

      ' Unlike the group above, each D11 on sheets 2, 3 and 4 must pass on its own, and the first
      ' failure is returned.
      preTestResult = My.Component.PreTest.IsCommentOK(Resources, workBook, 2, "D11")
      If (preTestResult.ReadyState <> ReadyState.EnuReadyState.Ok) Then

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return preTestResult

      End If

      preTestResult = My.Component.PreTest.IsCommentOK(Resources, workBook, 3, "D11")
      If (preTestResult.ReadyState <> ReadyState.EnuReadyState.Ok) Then

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return preTestResult

      End If

      preTestResult = My.Component.PreTest.IsCommentOK(Resources, workBook, 4, "D11")
      If (preTestResult.ReadyState <> ReadyState.EnuReadyState.Ok) Then

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return preTestResult

      End If

    Catch ex As WindowsApplicationException

      Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
      Throw

    Catch ex As Exception

      ''' Trace the exception in the release version.

      Dim wWindowsApplicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType().ToString()), ex)
      wWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x6204_PreTest_Error

      Trace.TraceError(String.Concat("Error : ", wWindowsApplicationException.ToString()))
      Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

      Throw wWindowsApplicationException

    Finally

      workBook = Nothing

    End Try

    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

    ' The base PreTest is reached only when every check above passed.
    Return MyBase.PreTest()

  End Function

#End Region

#Region "Test"


  ''' <summary>
  ''' Hosting class override the Test method substituting its own method.
  ''' </summary>
  ''' <param name="result">Instance of Result which returns the score and the message of the score, used to instantiate a ReadyState instance.</param>
  ''' <returns>A ReadyState instance specifying the test status.</returns>
  ''' <remarks></remarks>
  Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState

    ' The ByRef result is replaced at the start, so the caller never sees values left over from an
    ' earlier call.
    result = New Interfaces.AssignedUnit.Result()

    ' Read before the Try, so an exception on this line is not wrapped as Test_Error.
    Dim workBook As Workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
    Dim sheet As Worksheet = Nothing
    Dim cell As Range = Nothing

    Dim cellDest As Range = Nothing

    Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

    Try

      ' Grading looks only at the first sheet of the active workbook.
      sheet = My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1)

      ' The rules run in a fixed order and the first match decides the response. Each match sets a
      ' score of 0 and returns Ok, so a wrong answer is reported through result and not through
      ' the ready state.
      If NoDeletedCells(sheet) Then

        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_A")

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

      End If

      ' Column Z rows 1 to 500 hold the Z1, Z5 and Z45 comments; response B is chosen when no cell
      ' in that span still has a comment matching Comment_General.
      cell = sheet.Range("Z1:Z500")

      If Not (HasComment(cell)) Then

        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_B")

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

      End If

      ' Catches deletions that shifted cells left. Deleting A5:E5 to the left moves the F5 comment
      ' to A5 while E13 stays put, and it moves the Z5 comment to U5.
      If OffsetCells(sheet) Then

        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_C")

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

      End If


      ' Reached after the shift-left check. This catches a shift-up deletion that missed some of
      ' the columns A to E, leaving at least one of E13 or A45 to D45 in its original place.
      If NoDeletedAllCells(sheet) Then

        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_A")

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

      End If

      ' The learner's deletion must have broken the JALRALOR name; a name that still resolves
      ' gives response A.
      If (Not CheckRangeName(workBook)) Then

        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_A")

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

      End If

      ' Catches deletions that went beyond A5:E5. For example, deleting the whole of row 5 passes
      ' every earlier rule, but it removes the F5 comment, so this returns False and response D is
      ' chosen.
      If Not (OnlyDeletedCells(sheet)) Then

        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_D")

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

      End If


      ' Reached only when every rule above let the answer through, which is the state after
      ' deleting exactly A5:E5 with the cells below shifted up.
      result.Score = 100
      result.Message = Resources.HtmlWellDone

    Catch ex As WindowsApplicationException

      Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
      Throw

    Catch ex As Exception

      ''' Trace the exception in the release version.

      Dim wWindowsApplicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de test de la classe : ", Me.GetType().ToString()), ex)
      wWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x6204_Test_Error

      Trace.TraceError(String.Concat("Error : ", wWindowsApplicationException.ToString()))
      Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

      Throw wWindowsApplicationException

    Finally

      workBook = Nothing
      sheet = Nothing
      cell = Nothing
      cellDest = Nothing

    End Try

    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

    ' The Finally above has already cleared the local references; the score is carried in result.
    Return New ReadyState(ReadyState.EnuReadyState.Ok)

  End Function

#End Region

#Region "TestComplete"


  ''' <summary>
  ''' Hosting class override the TestComplete method substituting its own method.
  ''' </summary>
  ''' <returns>A ReadyState instance specifying the test complete status.</returns>
  ''' <remarks></remarks>
  Public Overrides Function TestComplete() As ReadyState

    Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

    Try

      ' The shared tasks run first; a state other than Ok ends the method before the working file
      ' is closed or the settings are restored.
      Dim testCompleteResult As ReadyState = My.Component.TestComplete.CommonTasks(Resources)

      If Not (testCompleteResult.ReadyState = ReadyState.EnuReadyState.Ok) Then

        ' Only the None state also closes every file in the working and template folders; any
        ' other state that is not Ok is returned without that cleanup.
        If (testCompleteResult.ReadyState = ReadyState.EnuReadyState.None) Then

          Dim autoTestCompleteResult As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

          If Not (autoTestCompleteResult.ReadyState = ReadyState.EnuReadyState.Ok) Then

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Return autoTestCompleteResult

          End If

        End If

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return testCompleteResult

      End If

      ' The edit-mode check from PreTest is reused, so nothing gets closed while a cell is being
      ' edited.
      testCompleteResult = My.Component.PreTest.IsInEditMode(Resources)
      If (testCompleteResult.ReadyState <> ReadyState.EnuReadyState.Ok) Then

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return testCompleteResult

      End If

      ' The working file is closed before the other files, and only then are the saved settings
      ' restored.
      My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

      testCompleteResult = My.Component.TestComplete.CloseOtherFiles(Resources)

      If Not (testCompleteResult.ReadyState = ReadyState.EnuReadyState.Ok) Then

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return testCompleteResult

      End If

      ' Gives back the settings saved in PreInit, so PreInit must have run on this instance.
      My.Component.TestComplete.RestoreUserParameters(userParameters)

      ' The same folder cleanup as in the None branch, now run on the normal path after the
      ' settings have been restored.
      testCompleteResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

      If Not (testCompleteResult.ReadyState = ReadyState.EnuReadyState.Ok) Then

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return testCompleteResult

      End If

    Catch ex As WindowsApplicationException

      Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
      Throw

    Catch ex As Exception

      ''' Trace the exception in the release version.

      Dim wWindowsApplicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType().ToString()), ex)
      wWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x6204_TestComplete_Error

      Trace.TraceError(String.Concat("Error : ", wWindowsApplicationException.ToString()))
      Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

      Throw wWindowsApplicationException

    End Try
    ' Released once TestComplete has got through: after an early return the next test still needs them.
    workbookManager = Nothing

    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

    ' The base TestComplete runs only after every close and the restore have succeeded.
    Return MyBase.TestComplete()

  End Function

#End Region

#End Region

#Region "Custom Members"


#Region "HasComment"

  ''' <summary>
  ''' This function is used to check the comment.
  ''' </summary>
  ''' <param name="oRange">Range to evaluate.</param>
  ''' <returns>True or False</returns>
  ''' <remarks></remarks>
  Private Function HasComment(oRange As Range) As Boolean

    Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "HasComment")

    Try

      ' Range.Find searches the comments of the range for the Comment_General text and returns
      ' Nothing when no cell matches; any match makes the function return True.
      Dim oComment As Range = oRange.Find(Resources.GetStringValue("Comment_General"), , XlFindLookIn.xlComments)

      If (oComment Is Nothing) Then

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "HasComment", "False")

        ' An empty result covers both a range with no comments and a range whose comments hold
        ' some other text.
        Return False

      End If

    Catch ex As WindowsApplicationException

      Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "HasComment")
      Throw

    Catch ex As Exception

      ''' Trace the exception in the release version.

      Dim wWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction HasComment de la classe : " + Me.GetType().ToString(), ex)
      wWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x6204_HasComment_Error

      Trace.TraceError("Error : " + wWindowsApplicationException.ToString())
      Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "HasComment")

      Throw wWindowsApplicationException

    End Try

    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "HasComment", "True")

    Return True

  End Function

#End Region

#Region "constraint"


  ''' <summary>
  ''' Function to check if some cells have been deleted.
  ''' </summary>
  ''' <param name="oSheet">Sheet to test.</param>
  ''' <returns>True or False</returns>
  ''' <remarks></remarks>
  Private Function NoDeletedCells(ByVal oSheet As Worksheet) As Boolean

    ' Nine cells are read; Z5 is not among them.
    Dim rngE13 As Range = Nothing
    Dim rngL11 As Range = Nothing
    Dim rngF5 As Range = Nothing
    Dim rngZ45 As Range = Nothing
    Dim rngA45 As Range = Nothing
    Dim rngB45 As Range = Nothing
    Dim rngC45 As Range = Nothing
    Dim rngD45 As Range = Nothing
    Dim rngZ1 As Range = Nothing


    Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "NoDeletedCells")

    Try

      rngE13 = oSheet.Range("E13")
      rngL11 = oSheet.Range("L11")
      rngF5 = oSheet.Range("F5")
      rngZ45 = oSheet.Range("Z45")
      rngA45 = oSheet.Range("A45")
      rngB45 = oSheet.Range("B45")
      rngC45 = oSheet.Range("C45")
      rngD45 = oSheet.Range("D45")
      rngZ1 = oSheet.Range("Z1")

      ' True only when all nine cells still carry the exact Comment_General note, meaning nothing
      ' was deleted or moved; a True result here is a failure in Test. For example, after deleting
      ' A5:E5 with a shift up, E13 has no note, so the result is False.
      If (rngE13.NoteText = Resources.GetStringValue("Comment_General")) And
      (rngL11.NoteText = Resources.GetStringValue("Comment_General")) And
      (rngF5.NoteText = Resources.GetStringValue("Comment_General")) And
      (rngZ45.NoteText = Resources.GetStringValue("Comment_General")) And
      (rngA45.NoteText = Resources.GetStringValue("Comment_General")) And
      (rngB45.NoteText = Resources.GetStringValue("Comment_General")) And
      (rngC45.NoteText = Resources.GetStringValue("Comment_General")) And
      (rngD45.NoteText = Resources.GetStringValue("Comment_General")) And
      (rngZ1.NoteText = Resources.GetStringValue("Comment_General")) Then

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "NoDeletedCells", "True")

        ' Returning True means the sheet still looks as InitComplete left it.
        Return True

      End If

    Catch ex As WindowsApplicationException

      Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "NoDeletedCells")
      Throw

    Catch ex As Exception

      ''' Trace the exception in the release version.

      Dim wWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction NoDeletedCells de la classe : " + Me.GetType().ToString(), ex)
      wWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x6204_NoDeletedCells_Error

      Trace.TraceError("Error : " + wWindowsApplicationException.ToString())
      Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "NoDeletedCells")

      Throw wWindowsApplicationException

    Finally

      rngE13 = Nothing
      rngL11 = Nothing
      rngF5 = Nothing
      rngZ45 = Nothing
      rngA45 = Nothing
      rngB45 = Nothing
      rngC45 = Nothing
      rngD45 = Nothing
      rngZ1 = Nothing

    End Try

    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "NoDeletedCells", "False")

    ' False as soon as any one of the nine cells has lost or changed its note.
    Return False

  End Function

#End Region

#Region "NoDeletedAllCell"


  ''' <summary>
  ''' Function to check if some cells have been deleted.
  ''' </summary>
  ''' <param name="oSheet">Sheet to test.</param>
  ''' <returns>True or False</returns>
  ''' <remarks></remarks>
  Private Function NoDeletedAllCells(ByVal oSheet As Worksheet) As Boolean

    ' Only the five cells that a shift-up deletion of A5:E5 should move are checked here.
    Dim rngE13 As Range = Nothing
    Dim rngA45 As Range = Nothing
    Dim rngB45 As Range = Nothing
    Dim rngC45 As Range = Nothing
    Dim rngD45 As Range = Nothing


    Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "NoDeletedAllCells")

    Try

      rngE13 = oSheet.Range("E13")
      rngA45 = oSheet.Range("A45")
      rngB45 = oSheet.Range("B45")
      rngC45 = oSheet.Range("C45")
      rngD45 = oSheet.Range("D45")

      ' The chained Or gives True if any one of the five cells still has the comment at its
      ' original address. For example, deleting only A5:D5 with a shift up leaves E13 in place, so
      ' this returns True and Test gives response A.
      If (rngE13.NoteText = Resources.GetStringValue("Comment_General")) Or
      (rngA45.NoteText = Resources.GetStringValue("Comment_General")) Or
      (rngB45.NoteText = Resources.GetStringValue("Comment_General")) Or
      (rngC45.NoteText = Resources.GetStringValue("Comment_General")) Or
      (rngD45.NoteText = Resources.GetStringValue("Comment_General")) Then

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "NoDeletedAllCells", "True")

        ' True here means the deletion did not cover all of columns A to E.
        Return True

      End If

    Catch ex As WindowsApplicationException

      Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "NoDeletedAllCells")
      Throw

    Catch ex As Exception

      ''' Trace the exception in the release version.

      Dim wWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction NoDeletedAllCells de la classe : " + Me.GetType().ToString(), ex)
      wWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x6204_NoDeletedAllCells_Error

      Trace.TraceError("Error : " + wWindowsApplicationException.ToString())
      Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "NoDeletedAllCells")

      Throw wWindowsApplicationException

    Finally

      rngE13 = Nothing
      rngA45 = Nothing
      rngB45 = Nothing
      rngC45 = Nothing
      rngD45 = Nothing

    End Try

    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "NoDeletedAllCells", "False")

    Return False

  End Function

#End Region

#Region "checkRangeName"


  ''' <summary>
  ''' Function to check the name of the range.
  ''' </summary>
  ''' <param name="workbook">Workbook.</param>
  ''' <returns>True or False</returns>
  ''' <remarks></remarks>
  Private Function CheckRangeName(ByVal workbook As Workbook) As Boolean

    Dim name As Name = Nothing

    Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "CheckRangeName")

    Try

      ' With no names in the workbook the loop is skipped and the result is False.
      If workbook.Names.Count > 0 Then

        ' Workbook.Names includes hidden names, so JALRALOR is found even though it was added with
        ' Visible set to False.
        For Each name In workbook.Names

          If name.Name = "JALRALOR" Then

            ' Once every cell a name refers to has been deleted, its RefersTo holds a reference
            ' error. Finding the text from GetRefError here therefore shows that A5:E5 was
            ' deleted. The text is fetched for the current thread language. A missing JALRALOR
            ' name, or one that still resolves, gives False.
            If name.RefersTo.ToString.Contains(Tools.ResourceManager.GetRefError(My.Component.ApplicationManager.GetThreadLanguage)) Then

              Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "CheckRangeName", "True")

              Return True

            End If

          End If

        Next

      End If

    Catch ex As WindowsApplicationException

      Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkRangeName")
      Throw

    Catch ex As Exception

      ''' Trace the exception in the release version.

      Dim wWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction CheckRangeName de la classe : " + Me.GetType().ToString(), ex)
      wWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x6204_CheckRangeName_Error

      Trace.TraceError("Error : " + wWindowsApplicationException.ToString())
      Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "CheckRangeName")

      Throw wWindowsApplicationException

    Finally

      name = Nothing

    End Try

    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "CheckRangeName", "False")

    ' A JALRALOR name that still points to live cells leaves the loop without a match and ends
    ' here.
    Return False

  End Function

#End Region

#Region "onlyDeletedCells"


  ''' <summary>
  ''' Function to check if only some cells have been deleted.
  ''' </summary>
  ''' <param name="sheet">Sheet to test.</param>
  ''' <returns>True or False</returns>
  ''' <remarks></remarks>
  Private Function OnlyDeletedCells(ByVal sheet As Worksheet) As Boolean

    Dim rngE13 As Range = Nothing
    Dim rngA45 As Range = Nothing
    Dim rngB45 As Range = Nothing
    Dim rngC45 As Range = Nothing
    Dim rngD45 As Range = Nothing
    Dim rngF5 As Range = Nothing

    Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "OnlyDeletedCells")

    Try

      ' These are the original addresses. The checks below look one row above each of the five
      ' cells that should have moved, and at F5 where it stands.
      rngE13 = sheet.Range("E13")
      rngA45 = sheet.Range("A45")
      rngB45 = sheet.Range("B45")
      rngC45 = sheet.Range("C45")
      rngD45 = sheet.Range("D45")
      rngF5 = sheet.Range("F5")

      ' Offset(-1, 0) gives the cell one row up: E13 gives E12 and A45 to D45 give A44 to D44. A
      ' shift-up deletion of exactly one row puts each comment there, and any one missing returns
      ' False.
      If (rngE13.Offset(-1, 0).NoteText <> Resources.GetStringValue("Comment_General")) Or _
      (rngA45.Offset(-1, 0).NoteText <> Resources.GetStringValue("Comment_General")) Or _
      (rngB45.Offset(-1, 0).NoteText <> Resources.GetStringValue("Comment_General")) Or _
      (rngC45.Offset(-1, 0).NoteText <> Resources.GetStringValue("Comment_General")) Or _
      (rngD45.Offset(-1, 0).NoteText <> Resources.GetStringValue("Comment_General")) Then

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "OnlyDeletedCells", "False")
        Return False

      Else

        ' F5 is next to the deleted block and must keep its comment; deleting whole rows or
        ' deleting with a shift left would remove or move it.
        If (rngF5.NoteText <> Resources.GetStringValue("Comment_General")) Then
          Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "OnlyDeletedCells", "False")
          Return False
        End If

      End If

    Catch ex As WindowsApplicationException

      Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "OnlyDeletedCells")
      Throw

    Catch ex As Exception

      ''' Trace the exception in the release version.

      Dim wWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction OnlyDeletedCells de la classe : " + Me.GetType().ToString(), ex)
      wWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x6204_OnlyDeletedCells_Error

      Trace.TraceError("Error : " + wWindowsApplicationException.ToString())
      Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "OnlyDeletedCells")

      Throw wWindowsApplicationException

    Finally

      rngE13 = Nothing
      rngA45 = Nothing
      rngB45 = Nothing
      rngC45 = Nothing
      rngD45 = Nothing
      rngF5 = Nothing

    End Try

    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "OnlyDeletedCells", "True")

    ' True only when all five comments sit one row higher and F5 is unchanged.
    Return True

  End Function

#End Region

#Region "Offset Cells"


  ''' <summary>
  ''' Function to check the offset cells.
  ''' </summary>
  ''' <param name="sheet">Sheet to test.</param>
  ''' <returns>True or False</returns>
  ''' <remarks></remarks>
  Private Function OffsetCells(ByVal sheet As Worksheet) As Boolean

    Dim rngA5E5 As Range = Nothing
    Dim rngG5Y5 As Range = Nothing

    Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "offsetCells")

    Try

      ' No comment is placed in A5:E5 during setup, so a comment found here must have come from
      ' the right.
      rngA5E5 = sheet.Range("A5:E5")

      ' Both conditions must hold: a comment now in A5:E5, as when F5 has been shifted left by one
      ' to five columns, and E13 still in place, which shows the cells below were not shifted up.
      If (HasComment(rngA5E5)) And (sheet.Range("E13").NoteText = Resources.GetStringValue("Comment_General")) Then

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "OffsetCells", "True")

        Return True

      End If

      ' Shifting Z5 left by 1 to 19 columns lands it in G5:Y5; deleting five cells to the left
      ' moves it to U5.
      rngG5Y5 = sheet.Range("G5:Y5")

      If (HasComment(rngG5Y5)) Then

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "OffsetCells", "True")

        Return True

      End If

    Catch ex As WindowsApplicationException

      Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "OffsetCells")
      Throw

    Catch ex As Exception

      ''' Trace the exception in the release version.

      Dim wWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction OffsetCells de la classe : " + Me.GetType().ToString(), ex)
      wWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x6204_OffsetCells_Error

      Trace.TraceError("Error : " + wWindowsApplicationException.ToString())
      Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "OffsetCells")

      Throw wWindowsApplicationException

    Finally

      rngA5E5 = Nothing
      rngG5Y5 = Nothing

    End Try

    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "OffsetCells", "False")

    ' False when neither span has gained a comment, which means nothing was shifted left on row 5.
    Return False

  End Function

#End Region

#End Region

End Class
