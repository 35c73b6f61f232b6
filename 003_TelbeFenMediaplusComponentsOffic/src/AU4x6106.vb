Imports TelbeFen.Common.Exceptions

Imports Word = Microsoft.Office.Interop.Word
Imports XL = Microsoft.Office.Interop.Excel
Imports MsoCore = Microsoft.Office.Core

Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools

Imports System.Windows.Automation

''' <summary>
''' AU4x6106
''' </summary>
Friend Class AU4x6106
    Inherits AssignedUnitModel

#Region "Members"

    ''' <summary>
    ''' Filled in PreInit and handed back in TestComplete. It stays Nothing if PreInit returned
    ''' early or failed before the parameters were saved.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Holds what InitComplete records and PreTest compares against. Its lists are only ever
    ''' appended to, so InitComplete must run once per instance or the entries repeat.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

    'Stockage du texte de la cellule de début qui existe dans A2 sur imageclasseur
    Private textA2 As String
    'Stockage du style de la cellule de début qui existe dans A2 sur imageclasseur
    Private styleA2 As String
    'Stockage du fond de la cellule de début qui existe dans A2 sur imageclasseur
    Private colorA2 As String

    'bouton undo
    Dim undoBtn As AutomationElement = Nothing

#End Region

#Region "Déclaration des erreurs"

    ''' <summary>
    ''' Each phase sets its own value as ErrorNumber on the exception it wraps, so a trace shows
    ''' which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer

        AU4x6106_PreInit_Error = 12360253
        'L'erreur 12360253 indique avoir rencontré une erreur durant la phase de pré - initialisation de la classe AU4x6106.

        AU4x6106_Init_Error = 12360254
        'L'erreur 12360254 indique avoir rencontré une erreur durant la phase d'initialisation de la classe AU4x6106.

        AU4x6106_InitComplete_Error = 12360255
        'L'erreur 12360255 indique avoir rencontré une erreur durant la phase d'initialisation terminée de la classe AU4x6106.

        AU4x6106_PreTest_Error = 12360256
        'L'erreur 12360256 indique avoir rencontré une erreur durant la phase de pré-test de la classe AU4x6106.

        AU4x6106_Test_Error = 12360257
        'L'erreur 12360257 indique avoir rencontré une erreur durant la phase du test de la classe AU4x6106.

        AU4x6106_TestComplete_Error = 12360258
        'L'erreur 12360258 indique avoir rencontré une erreur durant la phase du test terminé de la classe AU4x6106.

        AU4x6106_CheckA2Content_Error = 12360259
        'L'erreur 12360259 indique avoir rencontré une erreur durant la phase de vérification du contenu de la cellule A2

        AU4x6106_ModifiedWorkbook_Error = 12370590
        ''L'erreur 12370590 indique avoir rencontré une erreur durant la vérification des éléments dans le classeur.

    End Enum

#End Region

#Region "Scénario"

#Region "PreInit"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Hides the base Paths by name and casts the stored pioPaths. A value of any other type
    ''' makes the getter throw InvalidCastException.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' La méthode PreInit effectue les actions nécessaires à la préparation de l'unité. 
    ''' En cas de retour différent de IEnuReadyState.Ready, la phase suivante dépend 
    ''' du retour implémenter.
    ''' </summary>
    ''' <returns>IEnuReadyState</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Dim pInitResult As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            pInitResult = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' An invalid application ends PreInit here, before CommonTasks runs and before the
            ' user parameters are saved.
            If pInitResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return pInitResult
            End If

            Dim sProcessName As String = Me.Resources.ApplicationProcessName

            Dim oAU101Result As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(sProcessName, oAU101Result)

            'Sauvegarde des paramètres utilisateurs.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch pWinAppEx As WindowsApplicationException
            ' Exceptions that are already wrapped keep their own ErrorNumber and are rethrown
            ' unchanged. Any other exception is wrapped with this phase's number below. Every
            ' path ends the trace first, and the same pattern repeats in each phase.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim pWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            pWinAppEx.ErrorNumber = enuExceptionNumber.AU4x6106_PreInit_Error
            Trace.TraceError("Error : " & pWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw pWinAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' The base PreInit runs only after every step above has succeeded.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' La méthode Init prépare l'environnement de test. En cas de retour différent de 
    ''' IEnuReadyState.Ready, la phase suivante dépend du retour implémenter.
    ''' </summary>
    ''' <returns>IEnuReadyState</returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim oWorkingFile As XL.Workbook = Nothing
        Dim _FolderInfos As FolderInfos = Nothing
        Dim _FileInfos As FileInfos = Nothing

        Try

            _FolderInfos = New FolderInfos
            _FolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The same destination folder is later handed to FinalTasks and to
            ' CloseAllFilesInJalralorFolders.
            _FolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' File_DestinationName_1 must name the same file in every phase. It is used to
            ' open the copy, to find it again in PreTest and to build the Excel window title
            ' in ModifiedWorkbook.
            _FileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            _FolderInfos.FileInfosList.Add(_FileInfos)

            'Copie des fichiers du dossier Source vers le dossier Jalralor - 
            FileSystem.FileCopy(_FolderInfos)

            'Ouverture du fichier Jalralor - Lesson à partir de notre dossier Jalralor -. 
            oWorkingFile = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Activate comes first so that ActiveWindow below, and ActiveWorkbook in
            ' InitComplete, refer to this workbook.
            oWorkingFile.Activate()

            'Un peu de maquillage pour la leçon.
            If oWorkingFile IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XL.XlWindowState.xlMaximized
            End If

            'Exécute des tâches de fin d'initialisation.
            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch pWinAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim pWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            pWinAppEx.ErrorNumber = enuExceptionNumber.AU4x6106_Init_Error
            Trace.TraceError("Error : " & pWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw pWinAppEx
        Finally
            ' Only the references are dropped here; the workbook stays open for the learner.
            oWorkingFile = Nothing
            _FileInfos = Nothing
            _FolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Une fois que toutes les étapes d'initialisation ont abouti, la phase d'initialisation est dite 
    ''' terminée avec succès. Lors de cette phase, il est possible d'attendre que l'utilisateur effectue 
    ''' certaines actions.
    ''' La méthode InitComplete s'exécute une et une seule fois, lors de la phase d'initialisation terminée.
    ''' </summary>
    ''' <returns>IEnuReadyState</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim oWorkingFile As XL.Workbook = Nothing
        Dim oUndoControl As MsoCore.CommandBarControl = Nothing
        ' oRange points to A2 of the first sheet. Its text, style name and fill colour are
        ' read before the note is added. NoteText must come before Comment.Visible, because
        ' Comment is Nothing on a cell without a note.
        Dim oRange As XL.Range = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            'Récupération du classeur.
            oWorkingFile = My.Component.ApplicationManager.Application.ActiveWorkbook

            '#Parameters : définition des cellules à commenter.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
            ' Both entries name D11 and differ only by the integer passed with them to
            ' CreateComment and IsCommentOK.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "D11"))

            'Ajout des commentaires dans les cellules.
            My.Component.InitComplete.CreateComment(Me.Resources, oWorkingFile, workbookManager.CommentCells)

            '#Parameters : définition des cellules à activer.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A2"))

            'Activation des cellules.
            My.Component.InitComplete.ActiveCell(Me.Resources, oWorkingFile, workbookManager.ActiveCells)

            '#Vérifier que le nombre de feuilles est toujours correct.
            workbookManager.SheetsCount = oWorkingFile.Sheets.Count
            ' Sheets is 1-based, and the names are stored in sheet order for IsSheetsNameOK.
            ' Every sheet must be a worksheet; a chart sheet makes the cast fail and raises
            ' AU4x6106_InitComplete_Error.
            For i As Integer = 1 To oWorkingFile.Sheets.Count
                workbookManager.SheetsNames.Add(CType(oWorkingFile.Sheets(i), XL.Worksheet).Name)
            Next

            'Modifie le contenu existant de la cellule de démarrage de la feuille 'Assurance'.
            oRange = CType(oWorkingFile.Sheets(1), XL.Worksheet).Range("A2")

            'Sauvegarde du texte de la cellule existant
            textA2 = oRange.Text.ToString

            'Sauvegarde du style appliqué à la cellule existante
            styleA2 = CType(oRange.Style, XL.Style).Value.ToString

            'Sauvegarde du fond de la cellule
            colorA2 = oRange.Interior.Color.ToString()

            'Ajout d'une note dans la cellule A2
            oRange.NoteText("JALRALOR", , )
            'Masquage du commentaire de la cellule A2
            oRange.Comment.Visible = False

            'Sauvegarde du fichier.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            ' The control is looked up by its Id and run only after the save above, so the
            ' file on disk already holds the comments and the note, whatever this command then
            ' does in the open workbook. If no control has this Id, FindControl returns
            ' Nothing, the call below fails, and the error is reported as
            ' AU4x6106_InitComplete_Error.
            oUndoControl = My.Component.ApplicationManager.Application.CommandBars.FindControl(Id:=1964)
            oUndoControl.Execute()

        Catch pWinAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim pWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            pWinAppEx.ErrorNumber = enuExceptionNumber.AU4x6106_InitComplete_Error
            Trace.TraceError("Error : " & pWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw pWinAppEx
        Finally
            oWorkingFile = Nothing
            oUndoControl = Nothing
            oRange = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' La méthode PreTest s'exécute juste avant le test. Elle est utilisée pour des prérequis et/ou vérifications 
    ''' avant le test. En cas de retour différent de IEnuReadyState.Ready, la phase suivante dépend du retour implémenter.
    ''' </summary>
    ''' <returns>IEnuReadyState</returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim oWorkingFile As XL.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim pTestResult As AssignedUnit.ReadyState

            ' The checks run in this order, and the first non-Ready result is returned at
            ' once. A later check therefore never runs on a state an earlier one rejected.
            pTestResult = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not pTestResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pTestResult
            End If

            ' Activer l'application
            My.Component.ApplicationManager.Activate()

            pTestResult = My.Component.PreTest.IsInEditMode(Me.Resources)
            If pTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pTestResult
            End If

            'Récupération du classeur courant.
            pTestResult = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkingFile, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If pTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pTestResult
            End If

            '#Parameters : Vérifie si l'Utilisateur a manipulé la feuille classeur.
            pTestResult = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If pTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pTestResult
            End If

            '#Parameters : Vérifie si l'Utilisateur a manipulé la feuille classeur.
            pTestResult = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkingFile)
            If pTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pTestResult
            End If

            ''#Vérifier que le nombre de feuilles est toujours correct.
            pTestResult = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkingFile, workbookManager.SheetsCount)
            ' Compares against the sheet count recorded in InitComplete.
            If pTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pTestResult
            End If

            '#Vérifier que toutes les feuilles ont les noms attendus.
            pTestResult = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkingFile, workbookManager.SheetsNames)
            If pTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pTestResult
            End If

            '#Parameters : Vérifie si les commentaires sont présents.
            pTestResult = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkingFile, workbookManager.CommentCells)
            If pTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pTestResult
            End If

            'Vérifier que la cellule de démarrage de la feuille 'Assurance' n'a pas été modifiée.
            pTestResult = ModifiedWorkbook(Me.Resources)
            ' Unlike the checks above, this one inspects Excel's undo history through UI
            ' Automation rather than the workbook itself.
            If pTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pTestResult
            End If

        Catch pWinAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim pWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            pWinAppEx.ErrorNumber = enuExceptionNumber.AU4x6106_PreTest_Error
            Trace.TraceError("Error : " & pWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw pWinAppEx
        Finally
            oWorkingFile = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' L'objet test contient un membre "message" de type string et un membre "score" 
    ''' qui est un entier positif compris entre 0 et 100. 
    ''' Lors du test l'utilisateur effectue les manipulations à l'aide du "pInitializationPath".
    ''' </summary>
    ''' <param name="result">message et score de resultat</param>
    ''' <returns>IEnuReadyState</returns>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' A new result object replaces whatever the caller passed in.
        result = New Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            ' Scoring looks only at whether the Undo command is enabled, not at any cell
            ' content. Enabled gives 0 and disabled gives 100. Both paths return Ready, so a
            ' wrong answer shows up in the score, not in the ready state. The early return
            ' also skips the "Ok" trace.
            If My.Component.ApplicationManager.Application.CommandBars.GetEnabledMso("Undo") = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch pWinAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim pWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            pWinAppEx.ErrorNumber = enuExceptionNumber.AU4x6106_Test_Error
            Trace.TraceError("Error : " & pWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw pWinAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' La phase de testcomplete s'exécute juste après le test.
    ''' </summary>
    ''' <returns>IEnuReadyState</returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim oTestResult As ReadyState

            oTestResult = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then

                ' Only a NotReady result leads to closing the lesson files. If that closing
                ' fails, its result replaces the original one; any other state is returned as
                ' is.
                If oTestResult.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oTestResult2 As AssignedUnit.ReadyState
                    oTestResult2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If oTestResult2.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oTestResult2
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oTestResult
            End If

            ' Edit mode is checked again here, and a non-Ready result returns before any file
            ' is closed.
            oTestResult = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oTestResult
            End If

            ' Ferme le fichier Jalralor - dans C:\Jalralor\Jalralor - .
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            oTestResult = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oTestResult
            End If

            ' Puts back the settings saved in PreInit. This runs after the other files are
            ' closed and before every file still open in the lesson and template folders is
            ' closed.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Ferme tous les fichiers ouverts dans C:\Jalralor\Jalralor - et C:\Jalralor\Template - sauf le fichier passé en paramètres.
            oTestResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If oTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oTestResult
            End If

        Catch pWinAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim pWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            pWinAppEx.ErrorNumber = enuExceptionNumber.AU4x6106_TestComplete_Error
            Trace.TraceError("Error : " & pWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw pWinAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

#Region "Méthodes privées"

    ''' <summary>
    ''' Vérifier que la cellule de démarrage de la feuille 'Assurance' n'a pas été modifiée.
    ''' </summary>
    ''' <returns>IReadyState</returns>
    Private Function ModifiedWorkbook(ByVal oResources As V1.ResourceManager) As AssignedUnit.ReadyState

        Dim pToolBar As AutomationElement = Nothing
        Dim pWorkPane As AutomationElement = Nothing

        ' This same warning content goes with every CriticalError this method returns.
        Dim oMessageBoxContent As New MessageBoxContent

        Dim oResult As AssignedUnit.ReadyState
        Dim sLastUndo As String = String.Empty

        Dim pListRedoItems As AutomationElementCollection = Nothing  'this collection was use to test number of opperation
        Dim pRedoButtonItem As AutomationElement = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "ModifiedWorkbook")

        Try

            With oMessageBoxContent
                .Message = oResources.GetStringValue("General_Message_I")
                .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                .Icon = System.Windows.Forms.MessageBoxIcon.Warning
            End With

            ' Excel may show the title with or without the file extension, so the exact name
            ' is tried first. Example: "Book.xlsx" is looked for as "Book.xlsx - Excel" and
            ' then as "Book - Excel".
            Dim pMainWindow As AutomationElement = GetWindowByName(AutomationElement.RootElement, ControlType.Window, Me.Resources.GetStringValue("File_DestinationName_1") & " - Excel")
            If pMainWindow Is Nothing Then
                ' Replace removes every ".xlsx" in the name, not only the one at the end.
                pMainWindow = GetWindowByName(AutomationElement.RootElement, ControlType.Window, Me.Resources.GetStringValue("File_DestinationName_1").Replace(".xlsx", "") & " - Excel")
            End If
            Dim pMainPane As AutomationElementCollection = Nothing
            If pMainWindow IsNot Nothing Then
                ' Only direct children of the window are searched. When none match, the
                ' collection is empty and pToolBar stays Nothing.
                pMainPane = GetChildren(pMainWindow, Nothing, "EXCEL2", ControlType.Pane)
            End If

            'récuparotion de la toolBar dans le workpane
            If pMainPane IsNot Nothing Then
                ' The first pane that holds the ribbon toolbar is used, and later panes are
                ' not examined.
                For Each pPane As AutomationElement In pMainPane
                    pToolBar = GetChild(pPane, "Ribbon", "MsoCommandBar", ControlType.ToolBar)
                    If pToolBar IsNot Nothing Then
                        Exit For
                    End If
                Next
            End If

            If pToolBar IsNot Nothing Then
                ' Each lookup from here on searches direct children only, so the ribbon tree
                ' is walked one level per call. If any level is missing, every later lookup is
                ' skipped.
                pWorkPane = GetChild(pToolBar, "Ribbon", "MsoWorkPane", ControlType.Pane)

            End If

            If pWorkPane IsNot Nothing Then
                pWorkPane = GetChild(pWorkPane, Nothing, "NUIPane", ControlType.Pane)
            End If

            If pWorkPane IsNot Nothing Then
                pWorkPane = GetChild(pWorkPane, Nothing, "NetUIHWNDElement", ControlType.Pane)
            End If

            If pWorkPane IsNot Nothing Then
                pWorkPane = GetChild(pWorkPane, "Ribbon", "NetUInetpane", ControlType.Pane)
            End If

            ' The toolbar name, the Undo label and the help texts compared below all depend on
            ' the application's UI language, so they must match the language Excel shows.
            Dim localizedQatName As String = ResourceManager.GetQatName(My.Component.ApplicationManager.GetUILanguage)
            If pWorkPane IsNot Nothing Then
                pWorkPane = GetChild(pWorkPane, localizedQatName, "NetUIElement", ControlType.ToolBar)
            End If

            Dim localizedQatUndo As String = ResourceManager.GetQatUndo(My.Component.ApplicationManager.GetUILanguage)
            undoBtn = Nothing
            If (pWorkPane IsNot Nothing) Then
                ' The Undo control is first looked for as a split button. Only when that is
                ' absent is it looked for as a plain button, whose help text is then checked.
                undoBtn = GetChild(pWorkPane, localizedQatUndo, "NetUISplitButtonAnchor", ControlType.SplitButton)
                If (undoBtn Is Nothing) Then
                    undoBtn = GetChild(pWorkPane, localizedQatUndo, "NetUIRibbonButton", ControlType.Button)
                    ' A plain button passes only if its help text holds the localized "can't
                    ' undo" or "last action" text. Otherwise the learner gets the
                    ' General_Message_I warning through a CriticalError result.
                    If (undoBtn IsNot Nothing) AndAlso ((Not undoBtn.Current.HelpText.Contains(ResourceManager.GetQatCantUndo(My.Component.ApplicationManager.GetUILanguage))) And (Not undoBtn.Current.HelpText.Contains(ResourceManager.GetQatLastAction(My.Component.ApplicationManager.GetUILanguage)))) Then
                        'Le Bouton undo ne contient pas le texte "Annuler impossible" ou "dernière action [ ]"
                        'il ne peut plus être undo
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ko, oMessageBoxContent)
                    End If
                End If
            End If

            If (undoBtn IsNot Nothing) Then
                ' The menu item that opens the undo list carries the same localized Undo name
                ' as the button itself.
                pRedoButtonItem = GetChild(undoBtn, localizedQatUndo, "NetUIRibbonButton", ControlType.MenuItem)
            End If

            ' The dropdown is expanded, every ListItem among the Undo button's descendants is
            ' collected, and it is collapsed again. The number of items stands for the actions
            ' that can still be undone.
            If (pRedoButtonItem IsNot Nothing) Then
                'on raffraichie la pile
                ' WARNING: CAUTION you need to expand and collapse before asking for the children
                CType(pRedoButtonItem.GetCurrentPattern(ExpandCollapsePattern.Pattern), ExpandCollapsePattern).Expand()

                'on récupère tous les élement dans la pile
                pListRedoItems = undoBtn.FindAll(TreeScope.Descendants, New PropertyCondition(AutomationElement.ControlTypeProperty, ControlType.ListItem))

                'si il y à une action dans la pile
                If ((pListRedoItems IsNot Nothing) AndAlso (pListRedoItems.Count = 1)) Then
                    ' The label is kept only when exactly one item is listed; with more, the
                    ' count alone decides below.
                    sLastUndo = pListRedoItems(0).Current.Name  'conserve le libeler de la dernière action undo
                End If

                ' Closes the dropdown opened above before the result is decided.
                CType(pRedoButtonItem.GetCurrentPattern(ExpandCollapsePattern.Pattern), ExpandCollapsePattern).Collapse()

            End If

            'Si des modification sur le fichier existe 
            If (pListRedoItems IsNot Nothing) Then

                ' Zero items is accepted and two or more is always refused. With exactly one
                ' item, it passes only if its label equals the localized last-action text.
                ' Example: 2 listed actions return CriticalError, and 0 returns Ready.
                If (pListRedoItems.Count > 1) Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "ModifiedWorkbook", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ko, oMessageBoxContent)
                ElseIf (pListRedoItems.Count = 1) Then
                    'on test si c'est la dernière opération
                    If (sLastUndo <> ResourceManager.GetQatLastAction(My.Component.ApplicationManager.GetUILanguage)) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "ModifiedWorkbook", "ShowDialogAndStartAgain")
                        'Si ce n'est pas la dernière opération, on envois le message
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ko, oMessageBoxContent)
                    End If
                End If

            End If

            ' Reached when the list holds no item, holds one matching item, or was never read
            ' because an element along the ribbon path was not found.
            TraceHelp.FinTrace(Me.GetType().ToString(), "ModifiedWorkbook", "Ok")

            oResult = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Return oResult

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "ModifiedWorkbook")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la vérification de la modification du classeur", ex)
            e.ErrorNumber = enuExceptionNumber.AU4x6106_ModifiedWorkbook_Error
            System.Diagnostics.Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "ModifiedWorkbook")
            Throw e
        End Try

    End Function

    ''' <summary>
    ''' Retrieves the first window whose name is equals to the given name.
    ''' </summary>
    ''' <param name="root">Automation element to start with (for example the desktop)</param>
    ''' <param name="type">Control Type. Specify as ControlType.(whatever_control_type)</param>
    ''' <param name="name">the window's name</param>
    ''' <returns>the window having the given name. Null if not found.</returns>
    Private Function GetWindowByName(ByVal root As AutomationElement, ByVal type As ControlType, ByVal name As String) As AutomationElement

        Dim windowNameCondition As System.Windows.Automation.Condition
        windowNameCondition = New PropertyCondition(AutomationElement.NameProperty, name)

        Dim windowTypeCondition As System.Windows.Automation.Condition
        windowTypeCondition = New PropertyCondition(AutomationElement.ControlTypeProperty, type)

        Dim condition As AndCondition
        condition = New AndCondition(New System.Windows.Automation.Condition() {windowTypeCondition, windowNameCondition})

        ' Searches all descendants of root, so starting from the desktop this walks every open
        ' window. It returns the first element that matches both the exact name and the
        ' control type, or Nothing.
        Return root.FindFirst(TreeScope.Descendants, condition)

    End Function

    ''' <summary>
    ''' retrieves an item from the root which has the specified name, class name and control type
    ''' </summary>
    ''' <param name="root">automation element from which the search should begin</param>
    ''' <param name="name">Name of the item we are looking for. Set null to ignore name filtering</param>
    ''' <param name="className">Class name of the item we are looking for. Set null to ignore class name filtering.</param>
    ''' <param name="type">Control Type. Specify as ControlType.(whatever_control_type)</param>
    ''' <returns>the corresponding automation element, null if not found.</returns>
    Private Function GetChild(ByVal root As AutomationElement, ByVal name As String, ByVal className As String, ByVal type As ControlType) As AutomationElement

        Dim conditions As AndCondition = Nothing
        Dim res As AutomationElement = Nothing

        Dim nameCondition As Condition = Nothing
        If (name IsNot Nothing) Then
            nameCondition = New PropertyCondition(AutomationElement.NameProperty, name)
        End If

        Dim classNameCondition As Condition
        classNameCondition = New PropertyCondition(AutomationElement.ClassNameProperty, className)

        Dim controlTypeCondition As Condition
        controlTypeCondition = New PropertyCondition(AutomationElement.ControlTypeProperty, type)

        If (name IsNot Nothing) Then
            conditions = New AndCondition(New Condition() {nameCondition, classNameCondition, controlTypeCondition})
        Else
            conditions = New AndCondition(New Condition() {classNameCondition, controlTypeCondition})
        End If

        ' Only direct children are searched. A Nothing name drops the name filter, but class
        ' name and control type always filter. Returns Nothing when no child matches.
        res = root.FindFirst(TreeScope.Children, conditions)

        Return res

    End Function

    ''' <summary>
    ''' retrives a collection of items from a root element having a specified name, class name and control type
    ''' </summary>
    ''' <param name="root">automation element from which the search should begin</param>
    ''' <param name="name">Name of the item we are looking for. Set null to ignore name filtering</param>
    ''' <param name="className">Class name of the item we are looking for. Set to null to ignore class name filtering</param>
    ''' <param name="type">Control Type. Specify as ControlType.(whatever_control_type)</param>
    ''' <returns>the collection of matching elements. Empty if not found.</returns>
    Private Function GetChildren(ByVal root As AutomationElement, ByVal name As String, ByVal className As String, ByVal type As ControlType) As AutomationElementCollection

        Dim conditions As AndCondition = Nothing
        Dim res As AutomationElementCollection = Nothing

        Dim nameCondition As Condition = Nothing
        If (name IsNot Nothing) Then
            nameCondition = New PropertyCondition(AutomationElement.NameProperty, name)
        End If

        Dim classNameCondition As Condition
        classNameCondition = New PropertyCondition(AutomationElement.ClassNameProperty, className)

        Dim controlTypeCondition As Condition
        controlTypeCondition = New PropertyCondition(AutomationElement.ControlTypeProperty, type)

        If (name IsNot Nothing) Then
            conditions = New AndCondition(New Condition() {nameCondition, classNameCondition, controlTypeCondition})
        Else
            conditions = New AndCondition(New Condition() {classNameCondition, controlTypeCondition})
        End If

        ' Direct children only, with the same filters as GetChild. When nothing matches, an
        ' empty collection comes back rather than Nothing.
        res = root.FindAll(TreeScope.Children, conditions)

        Return res

    End Function

#End Region

End Class
