' Runs one graded Excel exercise through its life cycle. PreInit validates the application and
' saves the user's settings. Init copies a source workbook and opens the copy. InitComplete
' prepares the copy and records its sheet count, sheet names and comment cells in the shared
' workbookManager, and PreTest later compares the open workbook against that snapshot. Test scores
' the page breaks of the first sheet as 100 or 0 with a matching message, and TestComplete closes
' files and restores the settings that PreInit saved. Any exception that is not already a
' WindowsApplicationException is wrapped with the numbered error code of its phase, traced and
' rethrown.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports xls = Microsoft.Office.Interop.Excel
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

Friend Class AU4x8312
  Inherits AssignedUnitModel

#Region "Members & Properties"
  ''' <summary>
  ''' Set only by PreInit once validation passes, and handed back by TestComplete; if PreInit
  ''' returned early or threw before that point, TestComplete passes Nothing to
  ''' RestoreUserParameters.
  ''' </summary>
  Private userParameters As AssignedUnits.Tools.UserParameters
  ''' <summary>
  ''' Created with the instance and filled by InitComplete; PreTest reads the sheet count, sheet
  ''' names and comment cells from it, so InitComplete must run before PreTest on the same instance.
  ''' </summary>
  Private workbookManager As New AssignedUnits.Tools.WorkbookManager

  Public Overrides ReadOnly Property Guid As System.Guid
    Get
    End Get
  End Property

  ''' <summary>
  ''' Shadows the base Paths by casting the base pioPaths field to Component.Paths; if the base
  ''' holds an object of another type, the CType throws InvalidCastException, which the phase
  ''' methods then wrap with their own error codes.
  ''' </summary>
  Protected Shadows Property Paths() As Component.Paths
    Get
      Return CType(MyBase.pioPaths, Component.Paths)
    End Get
    Set(ByVal Value As Component.Paths)
      MyBase.pioPaths = Value
    End Set
  End Property

#End Region

#Region "Enums"

  ''' <summary>
  ''' Each life-cycle phase and the private counter has its own code, assigned to the wrapping
  ''' exception so a traced error shows which step failed.
  ''' </summary>
  Private Enum enuExceptionNumber
    AU4x8312_PreInit_Error = 64510030
    AU4x8312_Init_Error = 64510031
    AU4x8312_InitComplete_Error = 64510032
    AU4x8312_PreTest_Error = 64510033
    AU4x8312_Test_Error = 64510034
    AU4x8312_TestComplete_Error = 64510035
    AU4x8312_CountVBreaksManual_Error = 64510037
  End Enum

#End Region

#Region "Life & Death"

  Public Sub New()
    MyBase.New()
  End Sub

#End Region

#Region "Methods"

#Region "Life cycle"

#Region "PreInit"
  ''' <summary>
  ''' A non-Ok state from IsValidApplication is returned as it is, and the user parameters are then
  ''' never saved; only a fully successful run defers to the base PreInit.
  ''' </summary>
  Public Overrides Function PreInit() As AssignedUnit.ReadyState
    Dim State As AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
    Try
      State = My.Component.PreInit.IsValidApplication(Resources)
      If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return State
      End If
      Dim ProcessName As String
      ProcessName = Resources.ApplicationProcessName
      Dim au101Info As My.Component.PreInit.AU101
      au101Info = Nothing
      My.Component.PreInit.CommonTasks(ProcessName, au101Info)
      userParameters = My.Component.PreInit.SaveUserParameters()
    Catch wae As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw
    Catch ex As Exception
      Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
      wae.ErrorNumber = enuExceptionNumber.AU4x8312_PreInit_Error
      System.Diagnostics.Trace.TraceError("Error : " & wae.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw wae
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
    Return MyBase.PreInit()
  End Function
#End Region

#Region "Init"
  ''' <summary>
  ''' The file has to be copied before it is opened, because Open reads the destination path that
  ''' FileCopy writes to.
  ''' </summary>
  Public Overrides Function Init() As AssignedUnit.ReadyState

    TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
    Dim oFileInfos As Base.Component.FileInfos
    Try
      Dim oFiles As New Base.Component.FolderInfos

      With oFiles
        .SourceFolder = Paths.SourceFilePath
        .DestinationFolder = Paths(Resources)
      End With

      ' The same File_DestinationName_1 resource names the opened copy here and in PreTest's
      ' GetWorkBook and IsWorkBookHide, so changing it in one place would make PreTest look for a
      ' different file.
      oFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
      oFiles.FileInfosList.Add(oFileInfos)

      Base.Component.FileSystem.FileCopy(oFiles)

      Dim WorkingWorkbook As xls.Workbook
      WorkingWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
      WorkingWorkbook.Activate()

      If WorkingWorkbook IsNot Nothing Then
        My.Component.ApplicationManager.Application.ActiveWindow.WindowState = xls.XlWindowState.xlMaximized
      End If

      ' Runs only after the copy has been opened and maximised, with the same destination folder
      ' used for the copy.
      My.Component.Init.FinalTasks(Paths(Resources))

    Catch wae As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Throw
    Catch ex As Exception
      Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
      wae.ErrorNumber = enuExceptionNumber.AU4x8312_Init_Error
      System.Diagnostics.Trace.TraceError("Error : " & wae.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Throw wae
    Finally
      oFileInfos = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "Init")

    Return MyBase.Init()
  End Function
#End Region

#Region "InitComplete"
  ''' <summary>
  ''' Prepares the opened copy and takes the snapshot that PreTest checks against; it works on
  ''' whatever workbook is active, which Init has just opened and activated.
  ''' </summary>
  Public Overrides Function InitComplete() As AssignedUnit.ReadyState
    Dim oWorkBook As xls.Workbook = Nothing
    TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
    Try
      oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

      ' The integer and cell address pairs added to CommentCells are the same list PreTest hands
      ' to IsCommentOK, so whatever is added here defines what that check receives.
      workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "N22"))
      My.Component.InitComplete.CreateComment(Resources, oWorkBook, workbookManager.CommentCells)

      workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "C1"))
      ' The active cell is set to C1 before FreezePanes is turned on, and Excel freezes at the
      ' active cell, so columns A and B stay fixed on screen.
      My.Component.InitComplete.ActiveCell(Resources, oWorkBook, workbookManager.ActiveCells)

      My.Component.ApplicationManager.Application.ActiveWindow.FreezePanes = True
      ' SmallScroll takes Down, Up, ToRight, ToLeft, so this scrolls 8 columns to the right while
      ' the frozen columns stay visible.
      My.Component.ApplicationManager.Application.ActiveWindow.SmallScroll(, , 8)

      ' Repeats columns A:B on each printed page of the first sheet, matching the columns frozen
      ' on screen.
      CType(oWorkBook.Sheets(1), xls.Worksheet).PageSetup.PrintTitleColumns = "$A:$B"
      ' Count and names are read after all preparation, so they describe the workbook as it is
      ' saved; the names are appended in sheet order and the list is never cleared, so a second
      ' InitComplete on the same instance would add duplicates.
      workbookManager.SheetsCount = oWorkBook.Sheets.Count
      For i = 1 To oWorkBook.Sheets.Count
        workbookManager.SheetsNames.Add(CType(oWorkBook.Sheets(i), xls.Worksheet).Name)
      Next

      ' Saving here makes the prepared layout what is stored on disk before the user starts work.
      My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

    Catch wae As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Throw
    Catch ex As Exception
      Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
      wae.ErrorNumber = enuExceptionNumber.AU4x8312_InitComplete_Error
      System.Diagnostics.Trace.TraceError("Error : " & wae.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Throw wae
    Finally
      oWorkBook = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
    Return MyBase.InitComplete()
  End Function
#End Region

#Region "PreTest"
  ''' <summary>
  ''' Each check returns at the first non-Ok state, so later checks run only when earlier ones pass.
  ''' oWorkBook is Nothing until GetWorkBook, and the checks after it receive whatever it holds
  ''' then.
  ''' </summary>
  Public Overrides Function PreTest() As AssignedUnit.ReadyState
    Dim State As AssignedUnit.ReadyState
    Dim oWorkBook As xls.Workbook = Nothing
    TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
    Try
      State = My.Component.PreTest.CommonTasks(Resources)

      If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return State
      End If

      ' The Excel application is activated after the common tasks succeed and before the edit-mode
      ' check.
      My.Component.ApplicationManager.Activate()

      State = My.Component.PreTest.IsInEditMode(Resources)
      If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return State
      End If

      State = My.Component.PreTest.GetWorkBook(Resources, oWorkBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
      If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return State
      End If

      State = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
      If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return State
      End If

      State = My.Component.PreTest.IsWorkBookActive(Resources, oWorkBook)
      If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return State
      End If

      State = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBook, workbookManager.SheetsCount)
      If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return State
      End If

      State = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBook, workbookManager.SheetsNames)
      If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return State
      End If

      State = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, workbookManager.CommentCells)
      If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return State
      End If

    Catch wae As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw
    Catch ex As Exception
      Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
      wae.ErrorNumber = enuExceptionNumber.AU4x8312_PreTest_Error
      System.Diagnostics.Trace.TraceError("Error : " & wae.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw wae
    Finally
      oWorkBook = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
    ' Reached only when every check returned Ok; the base PreTest then gives the final state.
    Return MyBase.PreTest()
  End Function
#End Region

#Region "Test"
  ''' <summary>
  ''' A new result always replaces the caller's, and a failed rule sets score 0 and a message but
  ''' still returns an Ok state. Example: in page break preview, with no horizontal breaks and one
  ''' manual vertical break at column 13, the score is 100; with two manual vertical breaks the
  ''' message is Html_Response_D.
  ''' </summary>
  Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
    Dim CountVPageBreaksManual As Integer = 0
    result = New Interfaces.AssignedUnit.Result
    ' Taken outside the Try, so a failure here is not wrapped with the Test error code.
    Dim oWorkBook As xls.Workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
    Dim oWorkSheet As xls.Worksheet = Nothing

    TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
    Try

      oWorkSheet = CType(oWorkBook.Sheets(1), xls.Worksheet)
      ' The view comes from the active window, not from the first sheet itself; anything other
      ' than page break preview ends the test with Html_Response_SRF.
      If My.Component.ApplicationManager.Application.ActiveWindow.View <> xls.XlWindowView.xlPageBreakPreview Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_SRF")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Excel's HPageBreaks counts automatic and manual breaks together, so any horizontal break
      ' at all, even one Excel added, gives Html_Response_C.
      If oWorkSheet.HPageBreaks.Count <> 0 Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_C")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Only manual vertical breaks are counted, so automatic vertical breaks never affect the
      ' score.
      CountVPageBreaksManual = CountVBreaksManual(oWorkSheet)

      If CountVPageBreaksManual = 0 Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_A")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      If CountVPageBreaksManual > 1 Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_D")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Range.PageBreak on a column reports the break at its left edge, so this asks for a manual
      ' break between columns 12 and 13. Example: one manual break before column 11 passes the
      ' count check but fails here with Html_Response_B.
      If CType(oWorkSheet.Columns(13), xls.Range).PageBreak <> xls.XlPageBreak.xlPageBreakManual Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_B")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Reached only when all five rules pass: page break preview, no horizontal breaks, exactly
      ' one manual vertical break, and that break at column 13.
      result.Score = 100
      result.Message = Resources.HtmlWellDone

    Catch wae As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "Test")
      Throw
    Catch ex As Exception
      Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
      wae.ErrorNumber = enuExceptionNumber.AU4x8312_Test_Error
      System.Diagnostics.Trace.TraceError("Error : " & wae.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "Test")
      Throw wae
    Finally
      oWorkBook = Nothing
      oWorkSheet = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
  End Function
#End Region

#Region "TestComplete"
  ''' <summary>
  ''' Cleans up in a fixed order: common tasks, edit-mode check, closing the working file, closing
  ''' other files, restoring settings, then closing files in the folders, stopping at the first
  ''' non-Ok state.
  ''' </summary>
  Public Overrides Function TestComplete() As AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
    Try
      Dim State As AssignedUnit.ReadyState
      State = My.Component.TestComplete.CommonTasks(Resources)
      If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        ' When CommonTasks returns None, the folder files are still closed; a failure of that step
        ' is returned instead, otherwise the original None state is.
        If State.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
          Dim State2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
          If State2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return State2
          End If
        End If
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return State
      End If

      State = My.Component.PreTest.IsInEditMode(Resources)
      If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return State
      End If

      ' Its return value is not checked, so TestComplete goes on to CloseOtherFiles whatever
      ' happens here.
      My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

      State = My.Component.TestComplete.CloseOtherFiles(Resources)
      If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return State
      End If

      ' Settings are restored only after the working file and other files are closed, and before
      ' the folder files are closed.
      My.Component.TestComplete.RestoreUserParameters(userParameters)

      State = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
      If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return State
      End If
    Catch wae As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw
    Catch ex As Exception
      Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
      wae.ErrorNumber = enuExceptionNumber.AU4x8312_TestComplete_Error
      System.Diagnostics.Trace.TraceError("Error : " & wae.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw wae
    End Try
    ' Released once TestComplete has got through: after an early return the next test still needs them.
    workbookManager = Nothing

    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
    Return MyBase.TestComplete()
  End Function
#End Region

#Region "Private Méthodes"

  ''' <summary>
  ''' Walks the 1-based VPageBreaks collection of the given sheet and counts the entries whose Type
  ''' is manual. Example: breaks of type manual, automatic, manual give 2. An empty collection gives
  ''' 0, and the loop does not run.
  ''' </summary>
  Private Function CountVBreaksManual(ByVal sheet As xls.Worksheet) As Integer
    Dim cpt As Integer = 0
    TraceHelp.DebutTrace(Me.GetType.ToString, "CountVBreaksManual")
    Try
      For i = 1 To sheet.VPageBreaks.Count
        If sheet.VPageBreaks(i).Type = xls.XlPageBreak.xlPageBreakManual Then
          cpt += 1
        End If
      Next

    Catch wae As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "CountVBreaksManual")
      Throw
    Catch ex As Exception
      Dim wae As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction GroupRow du point : " & Me.GetType.ToString, ex)
      wae.ErrorNumber = enuExceptionNumber.AU4x8312_CountVBreaksManual_Error
      System.Diagnostics.Trace.TraceError("Error : " & wae.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "CountVBreaksManual")
      Throw wae
    Finally
    End Try

    ' Reached only when the loop finishes without an exception; the count is returned to Test,
    ' which accepts exactly 1.
    TraceHelp.FinTrace(Me.GetType.ToString, "CountVBreaksManual", "iCount")
    Return cpt

  End Function

#End Region

#End Region

#End Region

End Class
