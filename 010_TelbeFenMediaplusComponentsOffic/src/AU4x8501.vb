' Runs one graded Excel exercise through the host's lifecycle phases. PreInit validates the
' application and saves user parameters. Init copies a source workbook to a working location and
' opens it maximized. InitComplete seeds a comment and an active cell, then records the sheet
' count and sheet names. PreTest checks that the same workbook is still open, active and unchanged
' in structure, Test scores cell C1 of the first sheet, and TestComplete closes workbooks and
' restores the saved parameters. The phases share savedUserParameters and bookManager, so PreTest
' depends on what InitComplete recorded.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports Xl = Microsoft.Office.Interop.Excel

''' <summary>
''' Each overridden phase returns the first non-Ok ReadyState produced by its checks. When every
''' check passes, it falls through to the base implementation, or in Test to an Ok state of its own.
''' </summary>
Class AU4x8501
  Inherits AssignedUnitModel

  ''' <summary>
  ''' Filled at the end of PreInit's Try block and handed back to RestoreUserParameters in
  ''' TestComplete, so it stays Nothing if PreInit returns or throws before that point.
  ''' </summary>
  Private savedUserParameters As Tools.UserParameters
  ''' <summary>
  ''' InitComplete adds to its lists and count, and PreTest compares the open workbook against them;
  ''' nothing here clears the lists, so a second InitComplete call would append duplicate entries.
  ''' </summary>
  Private bookManager As New WorkbookManager

#Region "Propriétés générales"
  Public Overrides ReadOnly Property Guid As System.Guid
    Get

    End Get
  End Property

  ''' <summary>
  ''' Reinterprets the base pioPaths as Component.Paths; DirectCast throws InvalidCastException if
  ''' the base holds any other type.
  ''' </summary>
  Protected Overloads Property Paths() As Component.Paths
    Get
      Return DirectCast(MyBase.pioPaths, Component.Paths)
    End Get
    Set(value As Component.Paths)
      MyBase.pioPaths = value
    End Set
  End Property

#End Region

#Region "Methodes génériques d'exécution du composant"
  Public Overrides Function PreInit() As ReadyState

    TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

    Try

      Dim state As Plugin.Base.AssignedUnit.ReadyState

      ' Leaves before any user parameters are saved, so a non-Ok state here also leaves
      ' savedUserParameters unset.
      state = My.Component.PreInit.IsValidApplication(Me.Resources)
      If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return state
      End If

      Dim processName As String = Resources.ApplicationProcessName
      Dim au101Info As TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component.PreInit.AU101
      au101Info = Nothing
      My.Component.PreInit.CommonTasks(processName, au101Info)
      ' Snapshot taken after CommonTasks, for TestComplete to restore after the exercise.
      Me.savedUserParameters = My.Component.PreInit.SaveUserParameters

    Catch wae As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw
    Catch ex As Exception
      Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
      wae.ErrorNumber = enuExceptionNumber.AU4x8501_PreInit_Error
      Trace.TraceError("Error : " & wae.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw wae
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
    Return MyBase.PreInit
  End Function

  Public Overrides Function Init() As ReadyState

    ' Declared outside the Try so the Finally block can clear it on both success and failure.
    Dim sourceAndDestination As Plugin.Base.Component.FileInfos = Nothing

    TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

    Try

      Dim sourceAndDestinationFolder As New Plugin.Base.Component.FolderInfos
      sourceAndDestinationFolder.SourceFolder = Paths.SourceFilePath
      ' The same Paths(Me.Resources) value is passed to FinalTasks at the end of Init.
      sourceAndDestinationFolder.DestinationFolder = Paths(Me.Resources)

      ' One pair maps resource File_SourceName_1 to File_DestinationName_1; the destination name
      ' is also the key Init and PreTest use to locate the working file.
      sourceAndDestination = New Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
      sourceAndDestinationFolder.FileInfosList.Add(sourceAndDestination)

      ' The copy has to precede Workbooks.Open, which opens the copied file through WorkingFile
      ' with the destination name, never the source file.
      Plugin.Base.Component.FileSystem.FileCopy(sourceAndDestinationFolder)

      Dim workBook As Xl.Workbook
      workBook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Me.Resources, _
                                                                                              Me.Resources.GetStringValue("File_DestinationName_1")) _
                                                                                            )
      workBook.Activate()

      If Not workBook Is Nothing Then
        My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Xl.XlWindowState.xlMaximized
      End If

      ' Runs only after the workbook has opened; any exception above skips it and is wrapped with
      ' the Init error number.
      My.Component.Init.FinalTasks(Paths(Me.Resources))

    Catch wae As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Throw
    Catch ex As Exception
      Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
      wae.ErrorNumber = enuExceptionNumber.AU4x8501_Init_Error
      Trace.TraceError("Error : " & wae.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Throw wae
    Finally
      sourceAndDestination = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "Init")
    Return MyBase.Init
  End Function

  Public Overrides Function InitComplete() As ReadyState

    Dim workBook As Xl.Workbook = Nothing

    TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

    Try

      ' Relies on the workbook opened in Init still being the active one when this phase starts.
      workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

      ' The pair (1, "H24") is registered before CreateComment reads the list; PreTest's
      ' IsCommentOK later checks against this same list.
      bookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "H24"))
      My.Component.InitComplete.CreateComment(Resources, workBook, bookManager.CommentCells)
      bookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
      My.Component.InitComplete.ActiveCell(Resources, workBook, bookManager.ActiveCells)

      ' Baseline for IsSheetNumberOK and IsSheetsNameOK in PreTest; Excel's Sheets collection is
      ' 1-based, hence the loop from 1 to Count.
      bookManager.SheetsCount = workBook.Sheets.Count
      For index As Integer = 1 To workBook.Sheets.Count
        bookManager.SheetsNames.Add(DirectCast(workBook.Sheets(index), Xl.Worksheet).Name)
      Next

      ' Writes the seeded comment and active cell into the working file before the exercise
      ' begins.
      My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

    Catch wae As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Throw
    Catch ex As Exception
      Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
      wae.ErrorNumber = enuExceptionNumber.AU4x8501_InitComplete_Error
      Trace.TraceError("Error : " & wae.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Throw wae
    Finally
      workBook = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
    Return MyBase.InitComplete
  End Function

  ''' <summary>
  ''' Checks run in a fixed order and the first non-Ok state is returned, so later checks never see
  ''' a workbook that failed an earlier one.
  ''' </summary>
  Public Overrides Function PreTest() As ReadyState
    Dim workBook As Xl.Workbook = Nothing
    Dim state As Plugin.Base.AssignedUnit.ReadyState

    TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

    Try
      state = My.Component.PreTest.CommonTasks(Me.Resources)
      If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return state
      End If

      ' The application is brought forward before the edit-mode check and the workbook lookups
      ' that follow.
      My.Component.ApplicationManager.Activate()

      state = My.Component.PreTest.IsInEditMode(Resources)
      If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return state
      End If

      ' workBook starts as Nothing; the active, sheet and comment checks below all receive it
      ' after this call.
      state = My.Component.PreTest.GetWorkBook(Me.Resources, workBook, Paths.WorkingFile(Me.Resources, _
                                                                                         Me.Resources.GetStringValue("File_DestinationName_1")), _
                                               Paths)
      If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return state
      End If

      state = My.Component.PreTest.IsWorkBookHide(Me.Resources, _
                                                  Resources.GetStringValue("File_DestinationName_1") _
                                                  )
      If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return state
      End If

      state = My.Component.PreTest.IsWorkBookActive(Me.Resources, workBook)
      If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return state
      End If

      ' Compares against the values InitComplete stored; if InitComplete never ran, the count is
      ' still 0 and the name and comment lists are empty.
      state = My.Component.PreTest.IsSheetNumberOK(Me.Resources, workBook, bookManager.SheetsCount)
      If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return state
      End If

      state = My.Component.PreTest.IsSheetsNameOK(Me.Resources, workBook, bookManager.SheetsNames)
      If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return state
      End If

      state = My.Component.PreTest.IsCommentOK(Me.Resources, workBook, bookManager.CommentCells)
      If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return state
      End If

    Catch wae As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw
    Catch ex As Exception
      Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
      wae.ErrorNumber = enuExceptionNumber.AU4x8501_PreTest_Error
      Trace.TraceError("Error : " & wae.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw wae
    Finally
      workBook = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
    Return MyBase.PreTest
  End Function

  ''' <summary>
  ''' result is replaced with a new instance on every call. Each failing branch sets Score 0 with
  ''' its own message key and still returns an Ok ReadyState, so only the message tells the outcomes
  ''' apart.
  ''' </summary>
  Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As ReadyState
    Dim workBook As Xl.Workbook = Nothing
    Dim commentRange As Xl.Range = Nothing
    Dim commonTools As New Tools.Common

    result = New Plugin.Interfaces.AssignedUnit.Result()

    'Récupération du classeur actif
    workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

    TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

    Try

      ' Only cell C1 of the first sheet is graded; every other cell is ignored.
      commentRange = DirectCast(workBook.Sheets(1), Xl.Worksheet).Range("C1")

      ' Null and empty values are handled first, so the Substring(0, 1) further down never runs on
      ' an empty string.
      If commentRange.Value Is Nothing OrElse commentRange.Value.ToString() = String.Empty Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_SRF")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
      End If

      ' Tested before any string comparison, so a cell for which IsXLCVErr returns True gets its
      ' own message.
      If commonTools.IsXLCVErr(commentRange) Then

        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_B")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
      End If

      ' A value whose first character is a capital O is rejected before the comparison with the
      ' expected digits.
      If commentRange.Value.ToString().Substring(0, 1) = "O" Then

        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_C")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
      End If

      ' "09854895".Substring(1) is "9854895". A cell whose text is 9854895, which is what a number
      ' 9854895 renders as, gets message D. Any other value that is not exactly "09854895" gets
      ' message E, so only that exact text, leading zero included, reaches the score of 100.
      If "09854895".Substring(1) = commentRange.Value.ToString() Then

        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_D")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
      ElseIf "09854895" <> commentRange.Value.ToString() Then

        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_E")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
      End If

      ' Reached only when C1 equals "09854895" exactly.
      result.Score = 100
      result.Message = Me.Resources.HtmlWellDone

    Catch wae As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "Test")
      Throw
    Catch ex As Exception
      Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
      wae.ErrorNumber = enuExceptionNumber.AU4x8501_Test_Error
      Trace.TraceError("Error : " & wae.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "Test")
      Throw wae
    Finally
      workBook = Nothing
      commentRange = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
    Return New ReadyState(ReadyState.EnuReadyState.Ok)
  End Function

  Public Overrides Function TestComplete() As ReadyState
    Dim state As Plugin.Base.AssignedUnit.ReadyState

    TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

    Try
      ' When CommonTasks returns None, the workbooks in the folders are still swept before
      ' leaving. A non-Ok sweep result replaces the None state that would otherwise be returned.
      state = My.Component.TestComplete.CommonTasks(Me.Resources)
      If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        If state.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
          'Fermeture de tous les classeurs ouverts
          'On regarde si des classeurs dans le dossier d'origine n'ont pas été fermés
          Dim readyStateCloseAllFilesInJalralorFolders = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
          If readyStateCloseAllFilesInJalralorFolders.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return readyStateCloseAllFilesInJalralorFolders
          End If
        End If
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return state
      End If

      ' Edit mode is checked before any workbook is closed, and a non-Ok state leaves every
      ' workbook open.
      state = My.Component.PreTest.IsInEditMode(Me.Resources)
      If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return state
      End If

      'Fermeture de Working_File_1
      My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

      'Fermeture des classeurs ouverts
      state = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
      If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return state
      End If

      'Restore user parameters
      My.Component.TestComplete.RestoreUserParameters(savedUserParameters)

      'Fermeture de tous les classeurs ouverts
      'On regarde si des classeurs dans le dossier d'origine n'ont pas été fermés
      state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
      If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return state
      End If

    Catch wae As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw
    Catch ex As Exception
      Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
      wae.ErrorNumber = enuExceptionNumber.AU4x8501_TestComplete_Error
      Trace.TraceError("Error : " & wae.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw wae
    End Try
    ' Released once TestComplete has got through: after an early return the next test still needs them.
    bookManager = Nothing

    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
    Return MyBase.TestComplete
  End Function
#End Region

#Region "Numéro des erreurs"
  ''' <summary>
  ''' Each phase wraps exceptions other than WindowsApplicationException with its own number from
  ''' this list, so the number identifies which phase failed.
  ''' </summary>
  Private Enum enuExceptionNumber
    AU4x8501_PreInit_Error = &H3D85932
    AU4x8501_Init_Error = &H3D8596D
    AU4x8501_InitComplete_Error = &H3D8596E
    AU4x8501_PreTest_Error = &H3D8596F
    AU4x8501_Test_Error = &H3D85970
    AU4x8501_TestComplete_Error = &H3D85971
  End Enum
#End Region

End Class
