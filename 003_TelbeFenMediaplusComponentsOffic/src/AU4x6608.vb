' Grades one spreadsheet exercise in stages: PreInit checks the host application and saves the
' user's settings; Init copies the exercise workbook into the working folder and opens it;
' InitComplete records reference data from its first sheet; PreTest checks the workbook still
' matches that record; Test scores the answer; TestComplete closes files and restores the
' settings. The stages share state through the userParameters, workbookManager and criteria
' fields, so they must run in that order on one instance. Test reads H1:I4 on sheet 1. The H1:I1
' pair must name the headers found in A4 and F4. The column under the A4 header must hold the
' values of A70 and A75, the column under the F4 header must hold ">70" twice, and H4 and I4 must
' stay empty. Each stage wraps unexpected exceptions in a WindowsApplicationException carrying its
' own error number, and rethrows a WindowsApplicationException unchanged.
Imports TelbeFen.Mediaplus.Components.Office.V2013
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Friend Class AU4x6608
  Inherits AssignedUnitModel
#Region "Variables"
  ''' <summary>
  ''' Filled by PreInit from SaveUserParameters and handed back to RestoreUserParameters in
  ''' TestComplete; it stays Nothing until PreInit has got past the application check.
  ''' </summary>
  Private userParameters As TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools.UserParameters
  ''' <summary>
  ''' Created with the instance. InitComplete fills its lists (comment cells, active cells,
  ''' reference texts, sheet names) and its sheet count, and PreTest checks the open workbook
  ''' against them.
  ''' </summary>
  Private workbookManager As New TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools.WorkbookManager()
  ''' <summary>
  ''' Lower-cased value of A4 followed by that of F4, set in InitComplete; for example, A4 "Abc" and
  ''' F4 "Def" give "abcdef". The criteria checks compare the lower-cased H1 &amp; I1 with it.
  ''' </summary>
  Private criteria1 As String = String.Empty
  ''' <summary>
  ''' The same two cells in the opposite order ("defabc" for the example above), so the two headers
  ''' may be typed in H1:I1 in either order.
  ''' </summary>
  Private criteria2 As String = String.Empty
#End Region
#Region "Constructor"

#End Region
#Region "Properties"
  ''' <summary>
  ''' Returns Guid.Empty for every instance.
  ''' </summary>
  Public Overrides ReadOnly Property Guid() As Guid
    Get
      Return Guid.Empty
    End Get
  End Property

  ''' <summary>
  ''' Shadows the base member with the Excel-specific Paths type, stored in pioPaths; code that
  ''' reaches this object through a base-class reference gets the base member instead. It supplies
  ''' the source, working and template folders and the working file path used by Init, PreTest and
  ''' TestComplete.
  ''' </summary>
  Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths
    Get
      Return pioPaths
    End Get
    Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths)
      pioPaths = value
    End Set
  End Property

#End Region
#Region "Enums"
  ''' <summary>
  ''' One error number for each stage and each private check, running consecutively from 12370531.
  ''' Each Catch block sets the matching number on the wrapping exception, so a logged error shows
  ''' which step failed.
  ''' </summary>
  Private Enum enuExceptionNumber
    AU4x6608_PreInit_Error = 12370531
    AU4x6608_Init_Error = 12370532
    AU4x6608_InitComplete_Error = 12370533
    AU4x6608_PreTest_Error = 12370534
    AU4x6608_Test_Error = 12370535
    AU4x6608_TestComplete_Error = 12370536
    AU4x6608_IsEmpty_Error = 12370537
    AU4x6608_HasCorrectConditions_Error = 12370538
    AU4x6608_HasCorrectCriteriaField_Error = 12370539
    AU4x6608_HasCorrectCriteriaValue_Error = 12370540
    AU4x6608_HasCorrectCriteriaResult_Error = 12370541
  End Enum
#End Region
#Region "Stage"
  ''' <summary>
  ''' Returns the first non-Ok result of IsValidApplication unchanged. Otherwise it runs the common
  ''' preparation for the application process named in Resources, saves the user's settings, and
  ''' returns the base PreInit result.
  ''' </summary>
  Public Overrides Function PreInit() As ReadyState
    Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
    Try
      Dim rslt As ReadyState
      rslt = My.Component.PreInit.IsValidApplication(Resources)
      If Not rslt.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return rslt
      End If
      My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Nothing)
      ' These saved settings are what TestComplete restores later; if PreInit stops before this
      ' line, userParameters is still Nothing when TestComplete runs.
      userParameters = My.Component.PreInit.SaveUserParameters()

    Catch exWindowsApplication As WindowsApplicationException
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw
    Catch ex As Exception
      ' Keeps the original as the inner exception and tags it with PreInit_Error. The error is
      ' logged through Trace and the end trace is written before throwing, so every exit path
      ' closes the trace.
      Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
      exWindowsApplication.ErrorNumber = enuExceptionNumber.AU4x6608_PreInit_Error
      Trace.TraceError("Error : " & exWindowsApplication.ToString)
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw exWindowsApplication
    End Try
    '.............................................................................................
    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
    Return MyBase.PreInit
  End Function
  ''' <summary>
  ''' Copies the file named by File_SourceName_1 from the source folder into the working folder as
  ''' File_DestinationName_1, opens that copy in the Excel instance held by ApplicationManager, and
  ''' maximizes its window. The workbook opened here is the copy, and that copy is the one later
  ''' stages read.
  ''' </summary>
  Public Overrides Function Init() As ReadyState
    Dim fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
    Dim foldersInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
    Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
    Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
    Try
      foldersInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
      foldersInfos.SourceFolder = Paths.SourceFilePath
      foldersInfos.DestinationFolder = Paths.WorkingFolder(Resources)
      ' This pair (source name, destination name) is the only entry added to the list, so FileCopy
      ' is handed exactly one file.
      fileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
      foldersInfos.FileInfosList.Add(fileInfos)
      TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(foldersInfos)
      '......................................................................................................
      wb = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
      wb.Activate()
      If wb IsNot Nothing Then
        My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
      End If
      '......................................................................................................
      My.Component.Init.FinalTasks(Paths.WorkingFolder(Resources))
    Catch exWindowsApplication As WindowsApplicationException
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Throw
    Catch ex As Exception
      Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
      exWindowsApplication.ErrorNumber = enuExceptionNumber.AU4x6608_Init_Error
      Trace.TraceError("Error : " & exWindowsApplication.ToString)
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Throw exWindowsApplication
    Finally
      ' Drops the local references whether Init succeeds or throws; nothing here closes the
      ' workbook, which stays open for the next stages.
      wb = Nothing
      fileInfos = Nothing
      foldersInfos = Nothing
    End Try
    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
    Return MyBase.Init
  End Function
  ''' <summary>
  ''' Reads the active workbook, which Init has just opened, and records what PreTest and Test need:
  ''' comment cell K79 and active cell A1 (both keyed 1), the displayed text of A4, F4, A70 and A75,
  ''' the sheet count and names, and the two header criteria. It then saves the workbook. Each call
  ''' appends to the manager's lists, so running it twice on one instance records every entry twice.
  ''' </summary>
  Public Overrides Function InitComplete() As ReadyState
    Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
    Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
    Try
      wb = My.Component.ApplicationManager.Application.ActiveWorkbook
      '...............................................................
      'Liste des cellules comportant un commentaire
      workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K79"))
      ' CreateComment receives the list filled on the line above, so the entry must be added
      ' before the call.
      My.Component.InitComplete.CreateComment(Resources, wb, workbookManager.CommentCells)
      '...............................................................
      'Liste des cellules actives avec indication du niveau
      workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
      ' Same order for the active cells: the list is filled first, then passed with the workbook.
      My.Component.InitComplete.ActiveCell(Resources, wb, workbookManager.ActiveCells)
      '...............................................................
      'Ajout des cellules et du texte correspondant dans la liste
      Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = wb.Sheets(1)
      ' Range.Text is the text as displayed with its number format, unlike the Value used for the
      ' criteria below; PreTest passes these captured strings to HasModifiedCells as TEXT.
      workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("A4", sheet.Range("A4").Text.ToString))
      workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("F4", sheet.Range("F4").Text.ToString))
      workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("A70", sheet.Range("A70").Text.ToString))
      workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("A75", sheet.Range("A75").Text.ToString))
      '...............................................................
      'Nombre de feuilles
      workbookManager.SheetsCount = wb.Sheets.Count
      ' Worksheets are indexed from 1 in Excel interop, hence the loop from 1 to Count.
      For i As Integer = 1 To wb.Sheets.Count
        workbookManager.SheetsNames.Add(CType(wb.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
      Next

      ' Value.ToString needs A4 and F4 to hold values; if either is empty, the call throws and the
      ' error surfaces as InitComplete_Error through the Catch below.
      criteria1 = sheet.Range("A4").Value.ToString.ToLower & sheet.Range("F4").Value.ToString.ToLower
      criteria2 = sheet.Range("F4").Value.ToString.ToLower & sheet.Range("A4").Value.ToString.ToLower
      ' Saves the same workbook as wb after the comment and active-cell setup.
      My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
    Catch exWindowsApplication As WindowsApplicationException
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Throw
    Catch ex As Exception
      Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
      exWindowsApplication.ErrorNumber = enuExceptionNumber.AU4x6608_InitComplete_Error
      Trace.TraceError("Error : " & exWindowsApplication.ToString)
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Throw exWindowsApplication
    Finally
      wb = Nothing
    End Try
    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
    Return MyBase.InitComplete
  End Function
  ''' <summary>
  ''' Runs a fixed chain of checks and returns the first result that is not Ok, so each check only
  ''' sees a workbook that passed the earlier ones. The order is: common tasks, bring the
  ''' application forward, edit mode, locate the working workbook, not hidden, active, sheet count
  ''' and names, H1 valid, recorded texts unchanged, comments intact. When all pass, the base
  ''' PreTest result is returned.
  ''' </summary>
  Public Overrides Function PreTest() As ReadyState
    Dim rslt As ReadyState
    Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
    Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
    Try
      rslt = My.Component.PreTest.CommonTasks(Resources)
      If Not rslt.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return rslt
      End If
      '......................................................................................................
      My.Component.ApplicationManager.Activate()
      '......................................................................................................
      rslt = My.Component.PreTest.IsInEditMode(Resources)
      If Not rslt.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return rslt
      End If
      '......................................................................................................
      rslt = My.Component.PreTest.GetWorkBook(Resources, wb, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
      If Not rslt.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return rslt
      End If
      '......................................................................................................
      rslt = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
      If Not rslt.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return rslt
      End If
      '......................................................................................................
      rslt = My.Component.PreTest.IsWorkBookActive(Resources, wb)
      If Not rslt.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return rslt
      End If
      '......................................................................................................
      rslt = My.Component.PreTest.IsSheetNumberOK(Resources, wb, workbookManager.SheetsCount)
      If Not rslt.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return rslt
      End If
      '......................................................................................................
      rslt = My.Component.PreTest.IsSheetsNameOK(Resources, wb, workbookManager.SheetsNames)
      If Not rslt.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return rslt
      End If
      '......................................................................................................
      rslt = My.Component.PreTest.IsValidCell(Resources, CType(wb.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), "H1")
      If Not rslt.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return rslt
      End If
      '.............................................................................................
      'Vérifie si les cellules ayant été initiales modifiées ont toujours leur formule intiale
      rslt = My.Component.PreTest.HasModifiedCells(Resources, CType(wb.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), workbookManager.CellsReferenceText, My.Component.PreTest.ValueType.TEXT)
      If Not rslt.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return rslt
      End If

      '......................................................................................................
      rslt = My.Component.PreTest.IsCommentOK(Resources, wb, workbookManager.CommentCells)
      If Not rslt.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return rslt
      End If
      '......................................................................................................
    Catch exWindowsApplication As WindowsApplicationException
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw
    Catch ex As Exception
      Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
      exWindowsApplication.ErrorNumber = enuExceptionNumber.AU4x6608_PreTest_Error
      Trace.TraceError("Error : " & exWindowsApplication.ToString)
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw exWindowsApplication
    Finally
      ' Drops the local workbook reference on every exit path.
      wb = Nothing
    End Try
    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
    Return MyBase.PreTest
  End Function
  Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
    Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
    Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
    Dim rg As Microsoft.Office.Interop.Excel.Range = Nothing
    '.............................................................................................
    result = New Client.Plugin.Interfaces.AssignedUnit.Result
    '.............................................................................................
    wb = My.Component.ApplicationManager.Application.ActiveWorkbook
    ' Grading uses the active workbook and only its first sheet. The checks below run in order and
    ' stop at the first failure, setting Score 0 and that failure's message. Only when all pass is
    ' the Score 100. A wrong answer still returns an Ok ReadyState; only an exception reports a
    ' failed stage.
    ws = wb.Sheets(1)
    Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
    Try

      rg = ws.Range("H1")
      ' An empty H1 means no answer was given (message A). This check must come first: the later
      ' checks call ToString on H1 without a null test.
      If IsEmpty(rg) Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_A")
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If
      '......................................................................................................
      If Not HasCorrectConditions(ws) Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_E")
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If
      '..........................................................................................
      If Not HasCorrectCriteriaField(ws) Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_B")
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If
      '.............................................................................................
      If Not HasCorrectCriteriaValue(ws) Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_C")
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If
      '.............................................................................................
      If Not HasCorrectCriteriaResult(ws) Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_D")
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If
      '.............................................................................................
      result.Score = 100
      result.Message = Resources.HtmlWellDone
    Catch exWindowsApplication As WindowsApplicationException
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
      Throw
    Catch ex As Exception
      Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
      exWindowsApplication.ErrorNumber = enuExceptionNumber.AU4x6608_Test_Error
      Trace.TraceError("Error : " & exWindowsApplication.ToString)
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
      Throw exWindowsApplication
    Finally
      wb = Nothing
      ws = Nothing
      rg = Nothing
    End Try
    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
  End Function
  ''' <summary>
  ''' If CommonTasks returns None, closes every workbook in the working and template folders and
  ''' returns that result, unless the close itself fails. Any other non-Ok result is returned as is.
  ''' On Ok it checks edit mode, closes the working file, closes other files, restores the user's
  ''' settings, then closes all files in both folders, returning the first non-Ok result.
  ''' </summary>
  Public Overrides Function TestComplete() As ReadyState
    Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
    Try

      Dim result As ReadyState
      result = My.Component.TestComplete.CommonTasks(Resources)
      If Not result.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

        ' Only the None state triggers the folder-wide close in this branch; if that close fails,
        ' its result replaces the original one.
        If (result.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
          Dim resultCloseAllFilesInJalralorFolders As ReadyState
          'Effectue la fermeture de tous les classeurs des dossiers de travail
          resultCloseAllFilesInJalralorFolders = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
          If Not resultCloseAllFilesInJalralorFolders.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return resultCloseAllFilesInJalralorFolders
          End If
        End If
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return result
      End If
      '......................................................................................................
      result = My.Component.PreTest.IsInEditMode(Resources)
      If Not result.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return result
      End If
      '......................................................................................................
      My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)
      '......................................................................................................
      result = My.Component.TestComplete.CloseOtherFiles(Resources)
      If Not result.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return result
      End If
      '......................................................................................................
      My.Component.TestComplete.RestoreUserParameters(userParameters)
      '......................................................................................................
      result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
      If Not result.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return result
      End If
      '......................................................................................................
    Catch exWindowsApplication As WindowsApplicationException
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw
    Catch ex As Exception
      Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
      exWindowsApplication.ErrorNumber = enuExceptionNumber.AU4x6608_TestComplete_Error
      Trace.TraceError("Error : " & exWindowsApplication.ToString)
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw exWindowsApplication
    End Try
    ' Released once TestComplete has got through: after an early return the next test still needs them.
    workbookManager = Nothing
    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
    Return MyBase.TestComplete
  End Function

#End Region
#Region "Function"
  ''' <summary>
  ''' True when Value is Nothing or its text is empty. Any other value, including 0 or a single
  ''' space, returns False, so those count as an answer.
  ''' </summary>
  Private Function IsEmpty(ByVal cell As Microsoft.Office.Interop.Excel.Range) As Boolean
    Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "IsEmpty")
    Try
      If cell.Value Is Nothing Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsEmpty", "True")
        Return True
      ElseIf cell.Value.ToString = String.Empty Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsEmpty", "True")
        Return True
      End If
    Catch exWindowsApplication As WindowsApplicationException
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsEmpty")
      Throw
    Catch ex As Exception
      Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction IsEmpty de la classe : " & Me.GetType.ToString, ex)
      exWindowsApplication.ErrorNumber = enuExceptionNumber.AU4x6608_IsEmpty_Error
      Trace.TraceError("Error : " & exWindowsApplication.ToString)
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsEmpty")
      Throw exWindowsApplication
    End Try
    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsEmpty", "False")
    Return False
  End Function
  ''' <summary>
  ''' Returns False as soon as H4 or I4 holds any value, and True only when both Values are Nothing.
  ''' Unlike IsEmpty, this compares Value with Nothing only, so a cell whose value is an empty
  ''' string still counts as filled here.
  ''' </summary>
  Private Function HasCorrectConditions(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
    Dim cell1 As Microsoft.Office.Interop.Excel.Range = Nothing
    Dim cell2 As Microsoft.Office.Interop.Excel.Range = Nothing
    Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "HasCorrectConditions")
    Try
      cell1 = sheet.Range("H4")
      cell2 = sheet.Range("I4")
      If (cell1.Value IsNot Nothing) Or (cell2.Value IsNot Nothing) Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectConditions", "False")
        Return False
      End If

    Catch exWindowsApplication As WindowsApplicationException
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectConditions")
      Throw
    Catch ex As Exception
      Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction HasCorrectConditions de la classe : " & Me.GetType.ToString, ex)
      exWindowsApplication.ErrorNumber = enuExceptionNumber.AU4x6608_HasCorrectConditions_Error
      Trace.TraceError("Error : " & exWindowsApplication.ToString)
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectConditions")
      Throw exWindowsApplication
    Finally
      cell1 = Nothing
      cell2 = Nothing
    End Try
    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectConditions", "True")
    Return True
  End Function
  ''' <summary>
  ''' I1 must hold a value, and the lower-cased H1 &amp; I1 must equal criteria1 or criteria2. H1
  ''' needs no null test because Test has already rejected an empty H1. With criteria1 "abcdef", H1
  ''' "DEF" and I1 "abc" give "defabc", which equals criteria2, so the check passes; H1 "Abc" and I1
  ''' "Xyz" give "abcxyz", which matches neither, so it returns False.
  ''' </summary>
  Private Function HasCorrectCriteriaField(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
    Dim cell1 As Microsoft.Office.Interop.Excel.Range = Nothing
    Dim cell2 As Microsoft.Office.Interop.Excel.Range = Nothing
    Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "HasCorrectCriteriaField")
    Try
      cell1 = sheet.Range("H1")
      cell2 = sheet.Range("I1")
      If cell2.Value Is Nothing Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCriteriaField", "False")
        Return False
      End If
      ' & binds tighter than <>, and <> binds tighter than And, so this reads (pair <> criteria1)
      ' And (pair <> criteria2): the check returns False only when the pair matches neither order.
      If cell1.Value.ToString.ToLower & cell2.Value.ToString.ToLower <> criteria1 And cell1.Value.ToString.ToLower & cell2.Value.ToString.ToLower <> criteria2 Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCriteriaField", "False")
        Return False
      End If


    Catch exWindowsApplication As WindowsApplicationException
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCriteriaField")
      Throw
    Catch ex As Exception
      Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction HasCorrectCriteriaField de la classe : " & Me.GetType.ToString, ex)
      exWindowsApplication.ErrorNumber = enuExceptionNumber.AU4x6608_HasCorrectCriteriaField_Error
      Trace.TraceError("Error : " & exWindowsApplication.ToString)
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCriteriaField")
      Throw exWindowsApplication
    Finally
      cell1 = Nothing
      cell2 = Nothing
    End Try
    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCriteriaField", "True")
    Return True
  End Function
  ''' <summary>
  ''' Finds which column belongs to the A4 header, then requires its rows 2 and 3 to hold the A70
  ''' and A75 values, lower-cased and in either order. For example, with A70 "Pqr" and A75 "Stu",
  ''' sCriteria1 is "pqrstu" and sCriteria2 is "stupqr"; H2 "Stu" and H3 "pqr" give "stupqr", which
  ''' passes.
  ''' </summary>
  Private Function HasCorrectCriteriaValue(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean

    Dim cell1 As Microsoft.Office.Interop.Excel.Range = Nothing
    Dim cell2 As Microsoft.Office.Interop.Excel.Range = Nothing
    Dim cell3 As Microsoft.Office.Interop.Excel.Range = Nothing
    Dim cell4 As Microsoft.Office.Interop.Excel.Range = Nothing
    Dim cell5 As Microsoft.Office.Interop.Excel.Range = Nothing
    Dim cell6 As Microsoft.Office.Interop.Excel.Range = Nothing
    ' A70 and A75 are read here by Value, not taken from the texts InitComplete captured.
    Dim sCriteria1 As String = sheet.Range("A70").Value.ToString.ToLower & sheet.Range("A75").Value.ToString.ToLower
    Dim sCriteria2 As String = sheet.Range("A75").Value.ToString.ToLower & sheet.Range("A70").Value.ToString.ToLower
    Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "HasCorrectCriteriaValue")

    Try
      cell1 = sheet.Range("H1")
      cell2 = sheet.Range("H2")
      cell3 = sheet.Range("H3")
      cell4 = sheet.Range("I1")
      cell5 = sheet.Range("I2")
      cell6 = sheet.Range("I3")
      ' Test calls this only after HasCorrectCriteriaField passed, so the pair equals criteria1 or
      ' criteria2. A match with criteria1 means the A4 header sits in H1, so H2:H3 are checked;
      ' the Else branch means it sits in I1, so I2:I3 are checked.
      If cell1.Value.ToString.ToLower & cell4.Value.ToString.ToLower = criteria1 Then
        ' Both rows must hold a value before they are joined; one empty cell returns False.
        If (cell2.Value Is Nothing) Or (cell3.Value Is Nothing) Then
          Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCriteriaValue", "False")
          Return False
        Else
          ' Same precedence as in HasCorrectCriteriaField: False only when the joined values match
          ' neither order.
          If cell2.Value.ToString.ToLower & cell3.Value.ToString.ToLower <> sCriteria1 And cell2.Value.ToString.ToLower & cell3.Value.ToString.ToLower <> sCriteria2 Then
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCriteriaValue", "False")
            Return False
          End If
        End If
      Else

        ' Mirror of the branch above for the A4 header in I1: I2 and I3 must both be filled.
        If (cell5.Value Is Nothing) Or (cell6.Value Is Nothing) Then
          Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCriteriaValue", "False")
          Return False
        Else
          If cell5.Value.ToString.ToLower & cell6.Value.ToString.ToLower <> sCriteria1 And cell5.Value.ToString.ToLower & cell6.Value.ToString.ToLower <> sCriteria2 Then
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCriteriaValue", "False")
            Return False
          End If

        End If
      End If

    Catch exWindowsApplication As WindowsApplicationException
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCriteriaValue")
      Throw
    Catch ex As Exception
      Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction HasCorrectCriteriaValue de la classe : " & Me.GetType.ToString, ex)
      exWindowsApplication.ErrorNumber = enuExceptionNumber.AU4x6608_HasCorrectCriteriaValue_Error
      Trace.TraceError("Error : " & exWindowsApplication.ToString)
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCriteriaValue")
      Throw exWindowsApplication
    Finally
      cell1 = Nothing
      cell2 = Nothing
      cell3 = Nothing
      cell4 = Nothing
      cell5 = Nothing
      cell6 = Nothing
    End Try
    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCriteriaValue", "True")
    Return True
  End Function
  ''' <summary>
  ''' The mirror of HasCorrectCriteriaValue for the other column: the column under the F4 header
  ''' must hold "&gt;70" in both rows 2 and 3. That is I2:I3 when H1 &amp; I1 equals criteria1, and
  ''' H2:H3 otherwise.
  ''' </summary>
  Private Function HasCorrectCriteriaResult(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
    Dim cell1 As Microsoft.Office.Interop.Excel.Range = Nothing
    Dim cell2 As Microsoft.Office.Interop.Excel.Range = Nothing
    Dim cell3 As Microsoft.Office.Interop.Excel.Range = Nothing
    Dim cell4 As Microsoft.Office.Interop.Excel.Range = Nothing
    Dim cell5 As Microsoft.Office.Interop.Excel.Range = Nothing
    Dim cell6 As Microsoft.Office.Interop.Excel.Range = Nothing
    ' Expected text of rows 2 and 3 joined together; ">70" in each row gives exactly this string.
    Dim sCriteria As String = ">70>70"
    Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "HasCorrectCriteriaResult")

    Try
      cell1 = sheet.Range("H1")
      cell2 = sheet.Range("H2")
      cell3 = sheet.Range("H3")
      cell4 = sheet.Range("I1")
      cell5 = sheet.Range("I2")
      cell6 = sheet.Range("I3")
      ' Same column choice as in HasCorrectCriteriaValue, but here the matched branch checks
      ' column I, the F4 header's column.
      If cell1.Value.ToString.ToLower & cell4.Value.ToString.ToLower = criteria1 Then

        If (cell5.Value Is Nothing) Or (cell6.Value Is Nothing) Then
          Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCriteriaResult", "False")
          Return False
        Else
          ' Compared exactly, without lower-casing or trimming: I2 ">70" and I3 ">70" pass, while
          ' "> 70" in either cell fails.
          If cell5.Value.ToString & cell6.Value.ToString <> sCriteria Then
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCriteriaResult", "False")
            Return False
          End If
        End If
      Else

        ' Else branch: the F4 header sits in H1, so H2 and H3 must both be filled.
        If (cell2.Value Is Nothing) Or (cell3.Value Is Nothing) Then
          Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCriteriaResult", "False")
          Return False
        Else
          ' Same exact comparison for column H.
          If cell2.Value.ToString & cell3.Value.ToString <> sCriteria Then
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCriteriaResult", "False")
            Return False
          End If
        End If
      End If

    Catch exWindowsApplication As WindowsApplicationException
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCriteriaResult")
      Throw
    Catch ex As Exception
      Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction HasCorrectCriteriaResult de la classe : " & Me.GetType.ToString, ex)
      exWindowsApplication.ErrorNumber = enuExceptionNumber.AU4x6608_HasCorrectCriteriaResult_Error
      Trace.TraceError("Error : " & exWindowsApplication.ToString)
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCriteriaResult")
      Throw exWindowsApplication
    Finally
      cell1 = Nothing
      cell2 = Nothing
      cell3 = Nothing
      cell4 = Nothing
      cell5 = Nothing
      cell6 = Nothing

    End Try
    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectCriteriaResult", "True")
    Return True
  End Function

#End Region
End Class
