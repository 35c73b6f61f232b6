' Grades one Excel exercise: it copies a source workbook into a working folder, opens the copy,
' records what the workbook should look like, and later scores the formatting of the first table
' on the first sheet. The stages share state through two fields. userParameters is saved in
' PreInit and handed back in TestComplete. workbookManager is filled in InitComplete with the
' comment cells, the active cell, the sheet count and the sheet names, and PreTest checks the live
' workbook against them, so InitComplete must run before PreTest. Every stage passes a
' WindowsApplicationException through unchanged, and wraps any other exception with that stage's
' own error number, logs it and rethrows it.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

''' <summary>
''' Each stage overrides the base version. PreInit, Init, InitComplete, PreTest and TestComplete
''' return the base result once their own checks pass, while Test builds its own Ok state.
''' </summary>
Friend Class AU4x8603

  Inherits AssignedUnitModel

  ''' <summary>
  ''' Holds the snapshot from SaveUserParameters in PreInit that RestoreUserParameters receives in
  ''' TestComplete; it stays Nothing if PreInit exits before that call.
  ''' </summary>
  Private userParameters As Tools.UserParameters
  ''' <summary>
  ''' Created with the instance; entries are only ever added to its lists, in InitComplete, and
  ''' PreTest only reads them.
  ''' </summary>
  Private workbookManager As New Tools.WorkbookManager
#Region " Error numbers"

  ''' <summary>
  ''' Each stage's catch-all handler stores its own member as ErrorNumber, so a logged error tells
  ''' which stage failed.
  ''' </summary>
  Private Enum enuExceptionNumber As Integer
    AU4x8603_PreInit_Error = &H3D85994
    AU4x8603_Init_Error = &H3D85995
    AU4x8603_InitComplete_Error = &H3D85997
    AU4x8603_PreTest_Error = &H3D85999
    AU4x8603_Test_Error = &H3D8599A
    AU4x8603_TestComplete_Error = &H3D8599B
  End Enum

#End Region

  Public Overrides ReadOnly Property Guid() As System.Guid
    Get

    End Get
  End Property

  ''' <summary>
  ''' Shadows the base property and casts pioPaths to Component.Paths, which gives the stages
  ''' SourceFilePath, WorkingFolder, WorkingFile and TemplateFolder; the CType throws if the stored
  ''' object is of another type.
  ''' </summary>
  Protected Shadows Property Paths() As Component.Paths
    Get
      Return CType(MyBase.pioPaths, Component.Paths)
    End Get
    Set(ByVal Value As Component.Paths)
      MyBase.pioPaths = Value
    End Set
  End Property

  ''' <summary>
  ''' The application check comes first, and any non-Ok state it gives is returned untouched, so the
  ''' common setup and the parameter snapshot only run for a valid application.
  ''' </summary>
  Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
    Try
      Dim State As AssignedUnit.ReadyState

      State = My.Component.PreInit.IsValidApplication(Me.Resources)
      If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return State
      End If

      Dim ApplicationProcessName As String = Me.Resources.ApplicationProcessName
      Dim AU101 As My.Component.PreInit.AU101 = Nothing
      My.Component.PreInit.CommonTasks(ApplicationProcessName, AU101)

      userParameters = My.Component.PreInit.SaveUserParameters()

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw
    Catch ex As Exception
      ' Only exceptions of other types reach here; the original is kept as the inner exception and
      ' the PreInit number is attached.
      Dim oWAEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
      oWAEx.ErrorNumber = enuExceptionNumber.AU4x8603_PreInit_Error

      Trace.TraceError(String.Concat("Error : ", oWAEx.ToString))
      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw oWAEx
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
    Return MyBase.PreInit()

  End Function

  ''' <summary>
  ''' Copies the source file to the working folder under its destination name, then opens that copy,
  ''' so any edits go to the copy and not to the source file.
  ''' </summary>
  Public Overrides Function Init() As Base.AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
    Try
      Dim oFolderInfos As New Base.Component.FolderInfos
      oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
      oFolderInfos.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

      Dim oFileInfos As New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
      oFolderInfos.FileInfosList.Add(oFileInfos)
      Base.Component.FileSystem.FileCopy(oFolderInfos)

      ' The path uses the same File_DestinationName_1 key as the copy above, and PreTest opens the
      ' workbook through that key too, so all three must name the same file.
      Dim oWb As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

      oWb.Activate()
      ' Maximizing after Activate acts on ActiveWindow, which is the working copy's window at that
      ' point.
      If Not oWb Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

      My.Component.Init.FinalTasks(Me.Paths.WorkingFolder(Me.Resources))

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Throw
    Catch ex As Exception
      Dim oWAEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
      oWAEx.ErrorNumber = enuExceptionNumber.AU4x8603_Init_Error

      Trace.TraceError(String.Concat("Error : ", oWAEx.ToString))
      TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Throw oWAEx
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "Init")
    Return MyBase.Init()
  End Function

  ''' <summary>
  ''' Reads ActiveWorkbook instead of reopening the file, so it relies on Init having just opened
  ''' and activated the working copy.
  ''' </summary>
  Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

    Dim oWb As Microsoft.Office.Interop.Excel.Workbook = Nothing

    TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
    Try

      oWb = My.Component.ApplicationManager.Application.ActiveWorkbook

      'sottoscrizione commento
      workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D91"))

      ' The whole list goes to CreateComment; with the single entry added above, it holds the pair
      ' 1 and "D91".
      My.Component.InitComplete.CreateComment(Me.Resources, oWb, workbookManager.CommentCells)

      'sottoscrizione cella attiva
      workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
      My.Component.InitComplete.ActiveCell(Me.Resources, oWb, workbookManager.ActiveCells)

      'sottoscrizione nome e count dei foglio nelle variabili 
      workbookManager.SheetsCount = oWb.Sheets.Count
      Dim i As Integer
      ' Excel collections are 1-based, so the loop runs from 1 to Count; the CType only succeeds
      ' if each sheet is a Worksheet.
      For i = 1 To oWb.Sheets.Count
        workbookManager.SheetsNames.Add(CType(oWb.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
      Next

      ' Saves the workbook, so the comment and active cell set above are written to the working
      ' file before testing starts.
      My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Throw
    Catch ex As Exception
      Dim oWAEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
      oWAEx.ErrorNumber = enuExceptionNumber.AU4x8603_InitComplete_Error
      Trace.TraceError(String.Concat("Error : ", oWAEx.ToString))
      TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Throw oWAEx
    Finally
      ' Runs on every path, including the rethrows, and drops only this local reference.
      oWb = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
    Return MyBase.InitComplete()

  End Function


  ''' <summary>
  ''' A chain of guards in which the first non-Ok state is returned as it is. oWb starts as Nothing,
  ''' and every check after GetWorkBook uses it, so GetWorkBook must stay ahead of them.
  ''' </summary>
  Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

    Dim oWb As Microsoft.Office.Interop.Excel.Workbook = Nothing
    Dim State As AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
    Try
      State = My.Component.PreTest.CommonTasks(Me.Resources)
      If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return State
      End If

      My.Component.ApplicationManager.Activate()

      State = My.Component.PreTest.IsInEditMode(Me.Resources)
      If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return State
      End If

      State = My.Component.PreTest.GetWorkBook(Me.Resources, oWb, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
      If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return State
      End If

      State = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
      If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return State
      End If

      State = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWb)
      If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return State
      End If


      ' The expected values come from what InitComplete recorded, not from the resources, so
      ' PreTest fails with a NullReferenceException if InitComplete never ran.
      State = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWb, workbookManager.SheetsCount)
      If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return State
      End If


      State = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWb, workbookManager.SheetsNames)
      If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return State
      End If


      State = My.Component.PreTest.IsCommentOK(Resources, oWb, workbookManager.CommentCells)
      If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return State
      End If


      ' Only the first sheet's tables are counted, which matches Test reading ListObjects(1) from
      ' sheet 1.
      State = My.Component.PreTest.IsListObjectsNumberOk(Resources, CType(oWb.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))
      If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return State
      End If

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw
    Catch ex As Exception
      Dim oWAEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
      oWAEx.ErrorNumber = enuExceptionNumber.AU4x8603_PreTest_Error

      Trace.TraceError(String.Concat("Error : ", oWAEx.ToString))
      TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw oWAEx
    Finally
      oWb = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
    Return MyBase.PreTest()

  End Function

  ''' <summary>
  ''' The grade is carried in result, with Score 0 or 100 and a message key per rule. The rules run
  ''' in order and the first failure wins. A failed rule still returns an Ok state, because failing
  ''' the exercise is a valid outcome and not an error.
  ''' </summary>
  Public Overrides Function Test(ByRef result As AssignedUnit.Result) As Base.AssignedUnit.ReadyState
    result = New AssignedUnit.Result

    Dim listObject1 As Microsoft.Office.Interop.Excel.ListObject = Nothing
    ' This lookup sits before the Try, so if it throws (for example, when sheet 1 has no table)
    ' the exception leaves without the Test error number.
    listObject1 = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).ListObjects(1)

    TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
    Try

      ' The style name must match exactly; any other style, including a custom copy of this one,
      ' gives Html_Response_B.
      If (listObject1.TableStyle.Name <> "TableStyleMedium10") Then
        result.Score = 0
        result.Message = Me.Resources.GetStringValue("Html_Response_B")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If


      If Not listObject1.ShowTableStyleLastColumn Then
        result.Score = 0
        result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If


      If listObject1.ShowTableStyleRowStripes Then
        result.Score = 0
        result.Message = Me.Resources.GetStringValue("Html_Response_C")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Example: headers on, first column off and column stripes off passes this rule, while
      ' turning on column stripes alone gives Html_Response_D.
      If Not listObject1.ShowHeaders OrElse listObject1.ShowTableStyleFirstColumn OrElse listObject1.ShowTableStyleColumnStripes Then
        result.Score = 0
        result.Message = Me.Resources.GetStringValue("Html_Response_D")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Reached only when the style is TableStyleMedium10, the last column is emphasised, row
      ' stripes are off, headers are shown, and the first column and column stripes are both off.
      result.Score = 100
      result.Message = Me.Resources.HtmlWellDone

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "Test")
      Throw
    Catch ex As Exception
      Dim oWAEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString), ex)
      oWAEx.ErrorNumber = enuExceptionNumber.AU4x8603_Test_Error

      Trace.TraceError(String.Concat("Error : ", oWAEx.ToString))
      TraceHelp.FinTrace(Me.GetType.ToString, "Test")
      Throw oWAEx
    Finally
      listObject1 = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

  End Function


  ''' <summary>
  ''' When the common tasks are not Ok, a state of None first triggers closing the files in the
  ''' working and template folders. If that closing fails, its state is returned; otherwise the
  ''' common state is.
  ''' </summary>
  Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
    Try
      Dim ReadyState As AssignedUnit.ReadyState
      ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

      If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

        If ReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

          Dim Result As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
          If Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return Result
          End If

        End If

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return ReadyState
      End If

      'seguo test
      ReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
      If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return ReadyState
      End If

      ' The result of closing the working file is not checked. It is closed before the other files
      ' and before the user parameters are restored.
      My.Component.TestComplete.CloseWorkingFile(Me.Resources, enuTypeWorkingFileClose.SendToStagiaire, True)
      ReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
      If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return ReadyState
      End If

      My.Component.TestComplete.RestoreUserParameters(userParameters)

      ' The folders are closed last, after the parameters are restored, and a failure here returns
      ' before workbookManager is released.
      ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
      If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return ReadyState
      End If
    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw
    Catch ex As Exception
      Dim oWAEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
      oWAEx.ErrorNumber = enuExceptionNumber.AU4x8603_TestComplete_Error

      Trace.TraceError(String.Concat("Error : ", oWAEx.ToString))
      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw oWAEx
    End Try
    ' Released once TestComplete has got through: after an early return the next test still needs them.
    workbookManager = Nothing
    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

    Return MyBase.TestComplete()
  End Function

End Class
