' Grades one Excel exercise: the learner must centre B4:E4 horizontally on the first sheet and
' leave the neighbouring cells at General alignment. PreInit checks the application and saves user
' settings. Init copies the source workbook into the working folder and opens the copy.
' InitComplete places comments and active cells and records the sheet count and names in
' workbookManager, and PreTest compares the workbook against that baseline before Test scores it.
' TestComplete closes the files and restores the settings from PreInit, so the phases must run in
' that order on one instance.
Imports Office = Microsoft.Office.Core
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common
Imports Microsoft.Office.Interop.Excel



''' <summary>
''' Classe du cas 8118
''' </summary>
Friend Class AU4x8118
  Inherits AssignedUnitModel


#Region "Members"
  ''' <summary>
  ''' Sauvegarde des paramètres utilisateurs
  ''' </summary>
  Private userParameters As Tools.UserParameters
  ''' <summary>
  ''' WorkbookManager
  ''' </summary>
  Private workbookManager As New WorkbookManager

#End Region


  ''' <summary>
  ''' Exceptions utilisées dans la classe AU4x8118
  ''' </summary>
  Private Enum enuExceptionNumber

    ''' <summary>
    ''' Erreur durant la phase PreInit
    ''' </summary>
    AU4x8118_PreInit_Error = 64509751

    ''' <summary>
    ''' Erreur durant la phase Init
    ''' </summary>
    AU4x8118_Init_Error

    ''' <summary>
    ''' Erreur durant la phase InitComplete
    ''' </summary>
    AU4x8118_InitComplete_Error

    ''' <summary>
    ''' Erreur durant la phase PreTest
    ''' </summary>
    AU4x8118_PreTest_Error

    ''' <summary>
    ''' Erreur durant la phase Test
    ''' </summary>
    AU4x8118_Test_Error

    ''' <summary>
    ''' Erreur durant la phase TestComplete
    ''' </summary>
    AU4x8118_TestComplete_Error

    ''' <summary>
    ''' Erreur durant la modification de l'alignement
    ''' </summary>
    AU4x8118_ModifyAlignment_Error
  End Enum

#Region "Methods"


  Public Overrides ReadOnly Property Guid() As System.Guid
    Get
      Return New System.Guid()
    End Get
  End Property


  ''' <summary>
  ''' Local property for Paths
  ''' </summary>
  Protected Overloads Property Paths() As Component.Paths
    Get
      ' Backed by pioPaths; every source, working and template path lookup in this class goes
      ' through this property.
      Return pioPaths
    End Get
    Set(ByVal value As Component.Paths)
      pioPaths = value
    End Set
  End Property

  ''' <summary>
  ''' Méthode de pré-initialisation.
  ''' </summary>
  ''' <returns>Etat OK/KO</returns>
  Public Overrides Function PreInit() As ReadyState
    ' Every exit path below calls FinTrace with the same method name, so any new early return must
    ' do the same to keep the trace pairs balanced.
    TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
    Try
      ' If the application is not valid, return its state before anything is launched or saved, so
      ' userParameters stays unset.
      Dim riState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
      If Not riState.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return riState
      End If
      '' On récupère le nom du processus de l'application liée à cette classe
      Dim rsAppliProcessName As String = Resources.ApplicationProcessName()
      ' Lancement et/ou récupération de l'application
      Dim riAU101 As My.Component.PreInit.AU101 = Nothing
      My.Component.PreInit.CommonTasks(rsAppliProcessName, riAU101)
      '' Sauvegarde des paramètres utilisateur
      userParameters = My.Component.PreInit.SaveUserParameters()

    Catch ex1 As WindowsApplicationException
      ' A WindowsApplicationException from a helper is rethrown unchanged so its own ErrorNumber
      ' survives; only other exceptions are wrapped below.
      TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
      Throw
    Catch ex1 As Exception
      Dim riEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex1)
      ' The enum starts at 64509751 for PreInit and each later member adds one, so Init is
      ' 64509752 and ModifyAlignment is 64509757.
      riEx.ErrorNumber = enuExceptionNumber.AU4x8118_PreInit_Error
      Trace.TraceError("Error : " & riEx.ToString())
      TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
      Throw riEx
    End Try
    TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
    ' The base result is returned only when every step above succeeded without an early return.
    Return MyBase.PreInit()
  End Function

  ''' <summary>
  ''' Méthode d'initialisation.
  ''' </summary>
  ''' <returns>Etat OK/KO</returns>
  Public Overrides Function Init() As ReadyState
    TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
    Dim riFileInfos As FileInfos
    Try

      ' Builds a one-file copy job from the source folder to the working folder, renamed from
      ' File_SourceName_1 to File_DestinationName_1, so the learner edits the copy and never the
      ' source file.
      Dim riFolderInfos As New FolderInfos()
      riFolderInfos.SourceFolder = Paths.SourceFilePath
      riFolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)
      riFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                  Resources.GetStringValue("File_DestinationName_1"))
      riFolderInfos.FileInfosList.Add(riFileInfos)
      FileSystem.FileCopy(riFolderInfos)

      ' Opens the copied file by the same destination name that PreTest later passes to
      ' GetWorkBook and IsWorkBookHide.
      Dim riWorkBook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
      riWorkBook.Activate()
      If riWorkBook IsNot Nothing Then
        ' Maximises the window of the workbook that was just activated.
        My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
      End If

      My.Component.Init.FinalTasks(Paths.WorkingFolder(Resources))

    Catch ex1 As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
      Throw
    Catch ex1 As Exception
      Dim riEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex1)
      riEx.ErrorNumber = enuExceptionNumber.AU4x8118_Init_Error
      Trace.TraceError("Error : " & riEx.ToString())
      TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
      Throw riEx
    Finally
      ' Clears the local on every path, including when the copy or open fails.
      riFileInfos = Nothing
    End Try
    TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
    Return MyBase.Init()
  End Function

  ''' <summary>
  ''' Méthode de post-initialisation.
  ''' </summary>
  ''' <returns>Etat OK/KO</returns>
  Public Overrides Function InitComplete() As ReadyState
    Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
    TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
    Try
      ' Depends on Init having opened and activated the working copy, since the active workbook is
      ' taken as the target.
      workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

      'Init commentcells
      With workbookManager.CommentCells
        ' Two entries, keyed 1 and 2, both hold D11; the same list is checked again by IsCommentOK
        ' in PreTest.
        .Add(New KeyValuePair(Of Integer, String)(1, "D11"))
        .Add(New KeyValuePair(Of Integer, String)(2, "D11"))
      End With
      My.Component.InitComplete.CreateComment(Resources, workBook, workbookManager.CommentCells)

      'Init ActiveCells
      With workbookManager.ActiveCells
        ' Key 2 is added before key 1, so in list order the entry for 1 comes last; PreTest later
        ' expects Sheets(1) to be the active sheet.
        .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
        .Add(New KeyValuePair(Of Integer, String)(1, "A1"))
      End With
      My.Component.InitComplete.ActiveCell(Resources, workBook, workbookManager.ActiveCells)

      ' Baseline for IsSheetNumberOK and IsSheetsNameOK in PreTest, which compare the learner's
      ' workbook against this count and these names.
      workbookManager.SheetsCount = workBook.Sheets.Count
      Dim iCount As Integer
      ' The Excel Sheets collection is 1-based, so the loop runs from 1 to Count inclusive.
      For iCount = 1 To workBook.Sheets.Count
        workbookManager.SheetsNames.Add(CType(workBook.Sheets(iCount), Microsoft.Office.Interop.Excel.Worksheet).Name)
      Next
      ' Saves the comments and active cells into the working file on disk before the learner works
      ' on it.
      My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

    Catch ex1 As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
      Throw
    Catch ex1 As Exception
      Dim riEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex1)
      riEx.ErrorNumber = enuExceptionNumber.AU4x8118_InitComplete_Error
      Trace.TraceError("Error : " & riEx.ToString())
      TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
      Throw riEx
    Finally
      workBook = Nothing
    End Try
    TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
    Return MyBase.InitComplete()
  End Function

  ''' <summary>
  ''' Méthode de pré-test.
  ''' </summary>
  ''' <returns>Etat OK/KO</returns>
  Public Overrides Function PreTest() As ReadyState
    Dim riState As ReadyState
    Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
    TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
    Try

      ' Each check runs in turn and the first state that is not Ok is returned at once, so later
      ' checks assume earlier ones passed.
      riState = My.Component.PreTest.CommonTasks(Resources)
      If Not riState.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return riState
      End If

      ' Brings the application forward before the edit-mode check that follows.
      My.Component.ApplicationManager.Activate()

      riState = My.Component.PreTest.IsInEditMode(Resources)
      If Not riState.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return riState
      End If

      ' Fills workBook by reference; every check below uses it, so this step must stay ahead of
      ' them.
      riState = My.Component.PreTest.GetWorkBook(Resources, workBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
      If Not riState.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return riState
      End If

      riState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
      If Not riState.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return riState
      End If

      riState = My.Component.PreTest.IsWorkBookActive(Resources, workBook)
      If Not riState.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return riState
      End If

      riState = My.Component.PreTest.IsSheetNumberOK(Resources, workBook, workbookManager.SheetsCount)
      If Not riState.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return riState
      End If


      riState = My.Component.PreTest.IsSheetsNameOK(Resources, workBook, workbookManager.SheetsNames)
      If Not riState.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return riState
      End If

      ' The first sheet must be the active one, matching the worksheet that Test grades.
      riState = My.Component.PreTest.IsSheetActive(Resources, CType(workBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))
      If Not riState.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return riState
      End If

      riState = My.Component.PreTest.IsCommentOK(Resources, workBook, workbookManager.CommentCells)
      If Not riState.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return riState
      End If

      ' B4:E4 is the range Test grades.
      riState = My.Component.PreTest.IsEmptyCell(Resources, CType(workBook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet), {"B4:E4"})
      If Not riState.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return riState
      End If

    Catch ex1 As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
      Throw
    Catch ex1 As Exception
      Dim riEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex1)
      riEx.ErrorNumber = enuExceptionNumber.AU4x8118_PreTest_Error
      Trace.TraceError("Error : " & riEx.ToString())
      TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
      Throw riEx
    Finally
      workBook = Nothing
    End Try
    TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
    ' Reached only when all nine checks returned Ok.
    Return MyBase.PreTest()
  End Function


  Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
    Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
    Dim range As Microsoft.Office.Interop.Excel.Range = Nothing
    ' A fresh Result is created before anything can fail, so the caller never receives a Result
    ' left over from an earlier call.
    result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
    TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
    Try

      ' Grades Worksheets(1) by index, whichever sheet is active.
      sheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Worksheets(1), Microsoft.Office.Interop.Excel.Worksheet)
      range = sheet.Range("B4:E4")
      ' On a multi-cell range Excel returns DBNull when the cells differ; for example B4:D4
      ' centred and E4 left gives DBNull, which fails here just as a uniform non-centre value
      ' does.
      If range.HorizontalAlignment Is DBNull.Value OrElse CType(range.HorizontalAlignment, Integer) <> Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_SRF")
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
        ' A wrong answer still returns an Ok state; ReadyState reports that grading ran, while
        ' Score and Message carry the verdict.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
      End If

      ' Centring must not spill onto the border cells; for example centring B4:F4 leaves F4
      ' non-General, so this returns True and the answer scores 0.
      If ModifyAlignment(sheet, New String() {"A4", "F4", "B3:E3", "B5:E5"}) Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_B")
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
      End If

      ' Full marks only when B4:E4 is uniformly centred and none of the surrounding cells was
      ' touched.
      result.Score = 100
      result.Message = Resources.HtmlWellDone

    Catch ex1 As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
      Throw
    Catch ex1 As Exception
      Dim riEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex1)
      riEx.ErrorNumber = enuExceptionNumber.AU4x8118_Test_Error
      Trace.TraceError("Error : " & riEx.ToString())
      Throw riEx
    Finally
      sheet = Nothing
      range = Nothing
    End Try
    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
    Return New ReadyState(ReadyState.EnuReadyState.Ok)
  End Function


  ''' <summary>
  ''' Teste si l'alignement horizontal des cellules indiquées a été modifié.
  ''' </summary>
  ''' <param name="sheet">La feuille Excel à traiter.</param>
  ''' <param name="refRange">Les plages de cellules à vérifier.</param>
  ''' <returns>True si une cellule n'a plus l'alignement standard; False sinon.</returns>
  Private Function ModifyAlignment(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal refRange As String()) As Boolean
    TraceHelp.DebutTrace(Me.GetType().ToString(), "ModifyAlignment")
    Dim range As Microsoft.Office.Interop.Excel.Range = Nothing
    Dim cell As Microsoft.Office.Interop.Excel.Range
    Try

      For Each strRange As String In refRange
        range = sheet.Range(strRange)
        For Each cell In range
          ' Each cell is read on its own, so its value is never the mixed DBNull of a multi-cell
          ' range and the cast to Integer holds.
          If CType(cell.HorizontalAlignment, Integer) <> Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignGeneral Then
            TraceHelp.FinTrace(Me.GetType().ToString(), "ModifyAlignment", "True")
            ' Stops at the first non-General cell; the ranges are checked in the order given, and
            ' an empty array returns False.
            Return True
          End If
        Next
      Next

    Catch ex1 As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "ModifyAlignment")
      Throw
    Catch ex1 As Exception
      Dim riEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de l'alignement des cellules" & Me.GetType().ToString(), ex1)
      riEx.ErrorNumber = enuExceptionNumber.AU4x8118_ModifyAlignment_Error
      Trace.TraceError("Error : " & riEx.ToString())
      TraceHelp.FinTrace(Me.GetType().ToString(), "ModifyAlignment")
      Throw riEx
    Finally
      range = Nothing
    End Try
    TraceHelp.FinTrace(Me.GetType().ToString(), "ModifyAlignment", "False")
    Return False
  End Function


  ''' <summary>
  ''' Méthode de post-test.
  ''' </summary>
  ''' <returns>Etat OK/KO</returns>
  Public Overrides Function TestComplete() As ReadyState
    TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
    Try

      ' When the common tasks return None, the files in the working and template folders are
      ' closed first; a failure there returns that state, otherwise the original state is
      ' returned.
      Dim riState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
      If Not riState.ReadyState = ReadyState.EnuReadyState.Ok Then
        If riState.ReadyState = ReadyState.EnuReadyState.None Then
          Dim riState3 As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
          If Not riState3.ReadyState = ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Return riState3
          End If
        End If
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return riState
      End If

      ' Edit mode is checked before any workbook is closed.
      riState = My.Component.PreTest.IsInEditMode(Resources)
      If Not riState.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return riState
      End If

      My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)
      ' Other open files are closed only after the working file, and a failure stops cleanup
      ' before the user settings are restored.
      riState = My.Component.TestComplete.CloseOtherFiles(Resources)
      If Not riState.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return riState
      End If

      ' Puts back the settings saved in PreInit, before the final close of all files in the
      ' working and template folders.
      My.Component.TestComplete.RestoreUserParameters(userParameters)
      riState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
      If Not riState.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return riState
      End If

    Catch ex1 As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
      Throw
    Catch ex1 As Exception
      Dim riEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex1)
      riEx.ErrorNumber = enuExceptionNumber.AU4x8118_TestComplete_Error
      Trace.TraceError("Error : " & riEx.ToString())
      TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
      Throw riEx
    End Try
    TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
    Return MyBase.TestComplete()
  End Function

#End Region

End Class
