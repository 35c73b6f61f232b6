' Runs one Excel exercise through the plugin's phases in the order PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. PreInit saves the user's settings, which TestComplete restores.
' Init copies the source workbook into the working folder and opens the copy. InitComplete records
' a baseline of that workbook: sheet count, sheet names, a commented cell and the first text box
' on sheet 1. PreTest compares the live workbook against that baseline, Test scores what is
' currently selected, and TestComplete closes files and puts the user's settings back.
#Region "Imports"
Imports OfficeCore = Microsoft.Office.Core
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

#End Region

Friend Class AU4x6417
  Inherits AssignedUnitModel

#Region "Fields"

    ''' <summary>
    ''' Filled in PreInit and read again only in TestComplete, so TestComplete can restore settings
    ''' only after PreInit has completed successfully.
    ''' </summary>
    Private userParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Created in the constructor so its lists already exist when InitComplete adds baseline
    ''' entries; PreTest and Test later read the same instance.
    ''' </summary>
    Private workbookManager As AssignedUnits.Tools.WorkbookManager

#End Region

#Region "Constructors"

    Public Sub New()
      workbookManager = New AssignedUnits.Tools.WorkbookManager
    End Sub

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid As System.Guid
      Get
      End Get
    End Property

    ''' <summary>
    ''' Passes straight through to the inherited pioPaths value; every phase builds its working and
    ''' template locations from it.
    ''' </summary>
    Protected Property Paths() As Component.Paths
      Get
        Return pioPaths
      End Get
      Set(ByVal value As Component.Paths)
        pioPaths = value
      End Set
    End Property

#End Region

#Region "PreInit"

    ''' <summary>
    ''' If the application check does not return Ok, that state goes straight back to the caller and
    ''' no user parameters are saved. On success, the result comes from the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

      TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
      Try

        Dim ReadyState As AssignedUnit.ReadyState

        ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
        ' Every early return and every catch closes the trace first, so each DebutTrace gets a
        ' matching FinTrace on every exit path.
        If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
          TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
          Return ReadyState
        End If

        Dim ApplicationProcessName As String = Me.Resources.ApplicationProcessName
        Dim AU101 As My.Component.PreInit.AU101 = Nothing
        My.Component.PreInit.CommonTasks(ApplicationProcessName, AU101)

        ' Sauvegarde des paramétres utilisateurs

        userParameters = My.Component.PreInit.SaveUserParameters


      Catch ex As WindowsApplicationException
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Exceptions that are already WindowsApplicationException are rethrown unchanged. Any
        ' other exception is wrapped once with this phase's error number, so it is never wrapped
        ' twice.
        Throw
      Catch ex As Exception
        Dim ex_ As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
        ex_.ErrorNumber = enuExceptionNumber.AU4x6417_PreInit_Error
        Trace.TraceError("Error : " & ex_.ToString)
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Throw ex_
      End Try
      TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
      Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Copies the exercise file from the source folder into the working folder under its
    ''' destination name, then opens that copy so the source file is never edited. It maximises the
    ''' window and runs the shared final tasks on the working folder.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

      Dim FileInfos As Client.Plugin.Base.Component.FileInfos
      Dim FolderInfos As Client.Plugin.Base.Component.FolderInfos
      Dim Workbook As ExcelInterop.Workbook = Nothing
      TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
      Try

        FolderInfos = New Client.Plugin.Base.Component.FolderInfos
        FolderInfos.SourceFolder = Paths.SourceFilePath
        FolderInfos.DestinationFolder = Paths().WorkingFolder(Me.Resources)

        ' Builds a single source-to-destination name pair from resources; FileCopy then handles
        ' every pair listed in FolderInfos.
        FileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
        FolderInfos.FileInfosList.Add(FileInfos)
        Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos)


        ' Opens the copy through the same destination-name resource that PreTest and TestComplete
        ' use, so all phases work on the same file.
        Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
        Workbook.Activate()

        If Not (Workbook Is Nothing) Then
          My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
        End If
        My.Component.Init.FinalTasks(Paths.WorkingFolder(Me.Resources))

      Catch ex As WindowsApplicationException
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Throw
      Catch ex As Exception
        Dim ex_ As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
        ex_.ErrorNumber = enuExceptionNumber.AU4x6417_Init_Error
        Trace.TraceError("Error : " & ex_.ToString)
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Throw ex_
      Finally
        ' Only the local references to the COM objects are dropped here; the workbook itself stays
        ' open for the later phases.
        Workbook = Nothing
        FileInfos = Nothing
        FolderInfos = Nothing
      End Try
      TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
      Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Records the baseline that PreTest checks against. That means one commented cell, the active
    ''' cell, the number and names of all sheets, and the first text box found on sheet 1. It then
    ''' saves the workbook. It must run after Init, because it reads whatever workbook is active at
    ''' that point.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

      Dim Workbook As ExcelInterop.Workbook = Nothing
      Dim Worksheet As ExcelInterop.Worksheet = Nothing
      Dim Shape As ExcelInterop.Shape = Nothing
      TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
      Try

        Dim sheetIndex As Integer
        Dim sheetShape As Integer

        Workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        ' Récupération de la feuille et des cellules commentées
        workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))

        ' The comment-cell list pairs an integer key with the A1-style address K9, and the same
        ' list is passed to IsCommentOK during PreTest. The active-cell list works the same way
        ' with G2.
        My.Component.InitComplete.CreateComment(Me.Resources, Workbook, workbookManager.CommentCells)
        workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
        My.Component.InitComplete.ActiveCell(Me.Resources, Workbook, workbookManager.ActiveCells)

        ' Récupération du nombre de feuilles
        workbookManager.SheetsCount = Workbook.Sheets.Count

        ' Récupération du nom des feuilles
        For sheetIndex = 1 To Workbook.Sheets.Count
          ' Each sheet is cast to Worksheet before its name is read. Names are stored in index
          ' order: for sheets "A" and "B" the list is A, B, and IsSheetsNameOK gets exactly this
          ' list.
          workbookManager.SheetsNames.Add(CType(Workbook.Sheets(sheetIndex), ExcelInterop.Worksheet).Name)
        Next

        ' Only sheet 1 is scanned for shapes, which matches the sheet number 1 that PreTest passes
        ' to IsShapeOK.
        Worksheet = Workbook.Sheets(1)

        ' Shapes is 1-based. The loop stops at the first text box, so the list holds at most one
        ' entry; with no text box on sheet 1 it stays empty.
        For sheetShape = 1 To Worksheet.Shapes.Count
          Shape = Worksheet.Shapes.Item(sheetShape)

          If Shape.Type = OfficeCore.MsoShapeType.msoTextBox Then

            workbookManager.Shape.Add(New KeyValuePair(Of String, Microsoft.Office.Core.MsoShapeType)(Shape.Name.ToString(), OfficeCore.MsoShapeType.msoTextBox))
            Exit For

          End If

        Next

        ' Saves the active workbook once the baseline is captured.
        My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

      Catch ex As WindowsApplicationException
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Throw
      Catch ex As Exception
        Dim ex_ As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
        ex_.ErrorNumber = enuExceptionNumber.AU4x6417_InitComplete_Error
        Trace.TraceError("Error : " & ex_.ToString)
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Throw ex_
      Finally
        Workbook = Nothing
        Worksheet = Nothing
        Shape = Nothing
      End Try
      TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
      Return MyBase.InitComplete
    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Runs a chain of checks, and the first one that is not Ok is returned at once. The order
    ''' matters: the application is activated before the edit-mode check, and the working workbook
    ''' is fetched before the checks that need it. The later checks then compare that workbook with
    ''' the baseline recorded in InitComplete.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
      Dim Workbook As ExcelInterop.Workbook = Nothing
      TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
      Try
        Dim ReadyState As AssignedUnit.ReadyState

        ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
        If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
          TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
          Return ReadyState
        End If

        ' Activation de l'application
        My.Component.ApplicationManager.Activate()

        ' Appel de PreTest.IsInEditMode
        ReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
        If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
          TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
          Return ReadyState
        End If

        ' Récupération du fichier de travail
        ReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, Workbook, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)
        If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
          TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
          Return ReadyState
        End If

        ' Vérification que le classeur n'est pas caché
        ReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
        If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
          TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
          Return ReadyState
        End If

        ' Vérification que c'est le bon classeur qui est activé
        ReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, Workbook)
        If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
          TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
          Return ReadyState
        End If

        ' Vérification que le nombre de feuille n'a pas changé
        ReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, Workbook, workbookManager.SheetsCount)
        If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
          TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
          Return ReadyState
        End If

        ' Vérification que le nom des feuilles n'a pas changé
        ReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, Workbook, workbookManager.SheetsNames)
        If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
          TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
          Return ReadyState
        End If

        ' Vérification que les cellules commentées ne sont pas modifiées
        ReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, Workbook, workbookManager.CommentCells)
        If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
          TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
          Return ReadyState
        End If

        ' Appeler de PreTest.IsShapeOK
        ReadyState = My.Component.PreTest.IsShapeOK(Me.Resources, Workbook, 1, workbookManager.Shape)
        If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
          TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
          Return ReadyState
        End If

      Catch ex As WindowsApplicationException
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Throw
      Catch ex As Exception
        Dim ex_ As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
        ex_.ErrorNumber = enuExceptionNumber.AU4x6417_PreTest_Error
        Trace.TraceError("Error : " & ex_.ToString)
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Throw ex_
      Finally
        Workbook = Nothing
      End Try
      TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
      Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' A wrong answer is not an error here. Each scored path sets Score to 0 or 100 and a response
    ''' message, then returns Ok, so the caller reads the outcome from result rather than from the
    ''' returned state. The checks run in order: multi-object selection, then non-text-box
    ''' selection, then the wrong text box, then the text box being in editing state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

      Dim selectedObject As Object = Nothing
      Dim readyState As AssignedUnit.ReadyState
      Dim Textbox As ExcelInterop.TextBox = Nothing
      result = New AssignedUnit.Result
      TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
      Try
        selectedObject = My.Component.ApplicationManager.Application.Selection


        ' L'élève n'a pas sélectionné toutes les zones de texte
        If TypeOf selectedObject Is ExcelInterop.DrawingObjects Then
          result.Score = 0        ' Ko
          result.Message = Me.Resources.GetStringValue("Html_Response_B")
          TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
          readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
          Return readyState
          ' L'élève n'a pas sélectionné une zone de texte
        ElseIf Not (TypeOf selectedObject Is ExcelInterop.TextBox) Then
          result.Score = 0        ' Ko
          result.Message = Me.Resources.GetStringValue("Html_Response_A")
          TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
          readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
          Return readyState
        End If

        ' Vérifier que c'est bien le bon textbox qui est sélectionné dans la 1ere feuille du classeur
        Textbox = selectedObject

        ' This relies on InitComplete having recorded a text box. With an empty Shape list, index
        ' 0 throws, and the error surfaces through the generic catch as the Test error. A
        ' different text box on the sheet also scores response A.
        If Not (Textbox.Name = workbookManager.Shape(0).Key) Then
          result.Score = 0        ' Ko
          result.Message = Me.Resources.GetStringValue("Html_Response_A")
          TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
          readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
          Return readyState
        End If

        ' Vérifier que le text box soit uniquement sélectionné et pas modifié
        If My.Component.ApplicationManager.Application.CommandBars.GetEnabledMso("IndentIncreaseExcel") Then
          result.Score = 0        ' KO
          result.Message = Me.Resources.GetStringValue("Html_Response_C")
          TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
          readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
          Return readyState
        End If

        ' Reached only when all of the checks above pass.
        result.Score = 100      ' OK
        result.Message = Me.Resources.HtmlWellDone

      Catch ex As WindowsApplicationException
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
        Throw
      Catch ex As Exception
        Dim ex_ As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
        ex_.ErrorNumber = enuExceptionNumber.AU4x6417_Test_Error
        Trace.TraceError("Error : " & ex_.ToString)
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
        Throw ex_
      Finally
        selectedObject = Nothing
        Textbox = Nothing
      End Try
      TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
      ' Ok is returned for the passing case as well; scored-zero paths have already returned Ok
      ' earlier.
      Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' If CommonTasks does not return Ok, that state is returned. When that state is None, every
    ''' file in the working and template folders is closed first, and a failed close takes priority
    ''' over the original state. On the normal path it checks edit mode, closes the working file and
    ''' then other files, restores the user parameters saved in PreInit, and finally closes
    ''' everything left in those folders.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
      TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
      Try
        Dim ReadyState As AssignedUnit.ReadyState

        ' Appeler de TestComplete.CommonTasks
        ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
        If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

          ' Only the None state triggers the closing of all files; any other non-Ok state is
          ' returned as is.
          If ReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

            ' Dès qu'une UA de 3 ou 4XXXX échoue, on ferme tous les fichiers par sécurité
            Dim CloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            If CloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
              TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
              Return CloseReadyState
            End If
          End If

          TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
          Return ReadyState
        End If

        ' Appeler de PreTest.IsInEditMode(Me.Resources)
        ReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
        If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
          TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
          Return ReadyState
        End If

        ' Appel de TestComplete.CloseWorkingFile(Me.Resources, 1, True)
        My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

        ReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
        If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
          TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
          Return ReadyState
        End If

        ' Restores the settings captured in PreInit. It runs after the files are closed but before
        ' the final folder-wide close.
        My.Component.TestComplete.RestoreUserParameters(userParameters)

        ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
        If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
          TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
          Return ReadyState
        End If

      Catch ex As WindowsApplicationException
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Throw
      Catch ex As Exception
        Dim ex_ As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
        ex_.ErrorNumber = enuExceptionNumber.AU4x6417_TestComplete_Error
        Trace.TraceError("Error : " & ex_.ToString)
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Throw ex_
      End Try
      TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
      Return MyBase.TestComplete
    End Function

#End Region

#Region "Enums"

    ''' <summary>
    ''' One code for each phase, numbered consecutively from PreInit to TestComplete, so a logged
    ''' ErrorNumber identifies which phase wrapped the exception.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
      AU4x6417_PreInit_Error = 12360657
      AU4x6417_Init_Error = 12360658
      AU4x6417_InitComplete_Error = 12360659
      AU4x6417_PreTest_Error = 12360660
      AU4x6417_Test_Error = 12360661
      AU4x6417_TestComplete_Error = 12360662
    End Enum

#End Region

  End Class
