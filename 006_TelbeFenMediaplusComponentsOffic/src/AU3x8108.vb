' Runs one graded Word exercise through the plugin's five life-cycle phases, which must be called
' in order: PreInit, Init, PreTest, Test, TestComplete. PreInit checks Word, empties the working
' folder, restarts the application and keeps the user's settings in savedUserParameters. Init
' copies the source file into the working folder and opens it as the shared document. PreTest runs
' the environment checks and then uses UI Automation to read Word's undo history from the Quick
' Access Toolbar. Test scores on whether Undo is enabled, and TestComplete restores the saved
' settings and closes the files. Every phase passes WindowsApplicationException through unchanged
' and wraps any other exception with a phase-specific error number.
#Region " Imports "

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports System.Windows.Forms

#End Region

''' <summary>
''' Each life-cycle override returns a non-Ok ReadyState from a helper as soon as one appears; only
''' when every step succeeds does it return the result of the matching MyBase method.
''' </summary>
Friend Class AU3x8108
    Inherits AssignedUnitModel

    '//-----------------------------------------------------------------------
#Region " Variables "

    'Liste des erreurs susceptibles de se produire lors du déroulement de l'activité.

    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each wrapped exception gets exactly one of these numbers, so a logged ErrorNumber tells
        ''' which phase or check failed. Keep them distinct if a phase is added.
        ''' </summary>
        AU3x8108_PreInit_Error = 74521273
        AU3x8108_Init_Error = 74521274
        AU3x8108_InitComplete_Error = 74521275
        AU3x8108_PreTest_Error = 74521276
        AU3x8108_Test_Error = 74521277
        AU3x8108_TestComplete_Error = 74521278

        'Erreur de la vérification de la modification du document
        AU4x6108_ModifiedDocument_Error = 74521279
    End Enum
    'stocke les valeurs du paramétre utilisateur précédent
    Private savedUserParameters As UserParameters
    ''' <summary>
    ''' Opened in Init, passed to the PreTest checks, and set to Nothing in Test's Finally block.
    ''' Any phase after Test sees Nothing.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    ''' <summary>
    ''' Kept as a field, not a local. A lookup that fails in a later ModifiedDocument call leaves
    ''' the element found by an earlier call in place.
    ''' </summary>
    Private undoBtn As System.Windows.Automation.AutomationElement = Nothing

#End Region

    '//-----------------------------------------------------------------------
#Region " Propriétés "

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    Protected Property Paths As Paths
        Get
            ' The inherited pioPaths is cast on every read. If it holds an object that is not a
            ' Paths, CType throws InvalidCastException here.
            Return CType(pioPaths, Paths)
        End Get
        Set(value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region

    '//-----------------------------------------------------------------------
#Region " Cycle de Vie "

    ''' <summary>
    ''' Pré-initialisation
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        ' Every exit path below, including both Catch blocks, calls FinTrace, so each DebutTrace
        ' is paired with exactly one FinTrace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'Valide que l'application Word est disponible
            Dim readyStateIsValidApplication As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' If Word is unavailable, the state is returned at once. The folder is not emptied,
            ' the application is not restarted, and savedUserParameters stays unset for the later
            ' phases.
            If readyStateIsValidApplication.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyStateIsValidApplication
            End If

            'Vide le dossier de travail sur le poste de l'élève
            FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))

            'Manipulations communes : ferme l'application et la relance.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            'Sauvegarde des paramètres utilisateurs
            savedUserParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch exWinApp As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException keeps its own ErrorNumber
            ' and is rethrown as is.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped so callers only ever see WindowsApplicationException.
            ' The original is kept as the inner exception.
            Dim exWin As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exWin.ErrorNumber = enuExceptionNumber.AU3x8108_PreInit_Error
            Trace.TraceError("Error : " & exWin.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exWin

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' All PreInit steps succeeded, so the base class decides the final ready state.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Initialisation
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so that the Finally block can reach it.
        Dim fileToCopy As FileInfos

        Try
            ' One source and destination folder pair holding one file entry. Adding more FileInfos
            ' to FileInfosList would copy more files in the same call.
            Dim foldersToCopy As New FolderInfos

            'Determine le dossier source et destination
            foldersToCopy.SourceFolder = Paths.SourceFilePath
            ' The destination is the same working folder that PreInit emptied, so the copy never
            ' collides with leftovers from an earlier run.
            foldersToCopy.DestinationFolder = Paths.WorkingFolder(Me.Resources)

            'Copie le fichier source dans le dossier de travail.
            fileToCopy = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            foldersToCopy.FileInfosList.Add(fileToCopy)
            ' Copying has to finish before Documents.Open. The next line opens the destination
            ' name inside the working folder, not the source.
            FileSystem.FileCopy(foldersToCopy)

            'Ouvre le document de l'élève dans le dossier de travail.
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Activation makes this the active document. PreTest later checks that it is still
            ' active before it inspects the undo history.
            Me.document.Activate()

            'Masquage éventuel de la fenêtre de l'application.
            My.Component.Init.ManageInitialView(Me.Paths)

            'Sauvegarde les paramètres recomandés dans l'environnement de travail de Word.
            My.Component.Init.SaveParamDocument(savedUserParameters)

            'Manipulations finales.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch exWinApp As WindowsApplicationException
            ' Same rethrow-or-wrap pattern as PreInit, here with the Init error number.
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim exWin As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exWin.ErrorNumber = enuExceptionNumber.AU3x8108_Init_Error
            Trace.TraceError("Error : " & exWin.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exWin

        Finally
            ' Runs on success and on failure, dropping the local reference to the file descriptor.
            fileToCopy = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' The base Init result is returned only after the file is open and the final tasks are
        ' done.
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Pré-test
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        ' The checks below run in a fixed order. The first non-Ok state is returned, and the
        ' checks after it are skipped.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Prépare l'environnement de test : Lancement de l'application, 
            'réduction de la fenêtre, lancement des documents cibles.
            Dim state As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            ' If the environment cannot be prepared, Word is not activated and the document is not
            ' looked up.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Rend l'application active
            My.Component.ApplicationManager.Activate()

            'Récupère le document cible
            state = My.Component.PreTest.GetDocument(Me.Resources, Me.document,
                                                     Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)

            ' GetDocument receives the document field and the working file path, so it can
            ' relocate the file by its path.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Vérifie que le document cible est toujours actif
            state = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)
            ' The active-document check follows GetDocument, so it runs against the document that
            ' was just retrieved.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Vérifie que la fenêtre de l'application est réduite dans la barre des tâches
            state = My.Component.PreTest.ViewIncorrect(Me.Resources)
            ' Here the window state is checked, meaning that the application window is reduced to
            ' the taskbar.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Identifie les controles dans les documents cibles.
            state = My.Component.PreTest.BookmarkExists(Me.Resources, Me.document, "e01")
            ' The bookmark "e01" must exist in the document before the modification check runs.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Verifie si le document a été modifié par l'utilisateur
            state = ModifiedDocument(Me.Resources, Me.document)
            ' ModifiedDocument runs last, so it only opens the undo menu once every other
            ' precondition holds.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch exWinApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim exWin As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exWin.ErrorNumber = enuExceptionNumber.AU3x8108_PreTest_Error
            Trace.TraceError("Error " & exWin.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exWin

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' All checks were Ok, so the base PreTest result is returned.
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <param name="result">Score or matching</param>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A new Result is assigned before the Try, so the caller gets a non-Nothing result even
        ' when an exception is thrown.
        result = New AssignedUnit.Result

        Try
            ' GetEnabledMso asks whether Word's built-in Undo command is currently enabled. If it
            ' is, Word still has at least one action that can be undone.
            If My.Component.ApplicationManager.Application.CommandBars.GetEnabledMso("Undo") Then
                ' Undo is available, so the exercise scores 0 and gets the response message read
                ' from resources.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                ' This early return still runs the Finally block, so the document field is cleared
                ' on this path too.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                ' Undo is disabled, so the full score of 100 goes with the well-done message.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone

            End If

        Catch exWinApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim exWin As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exWin.ErrorNumber = enuExceptionNumber.AU3x8108_Test_Error
            Trace.TraceError("Error : " & exWin.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exWin

        Finally
            ' Clears the shared document on every path out of Test: both returns and both Catch
            ' blocks.
            Me.document = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Both scores end in an Ok state. The grade is carried in result, not in the ReadyState.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Test complete
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        ' Cleanup order matters. Document parameters are restored before the working file is
        ' closed, and user parameters are restored before the working folders are swept.
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'exécute les tâches communes à l'ensemble des activités.
            Dim state As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources, False)

            ' A non-Ok state from the common tasks stops cleanup. Only the None state also tries
            ' to close the files in both folders.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' With None, the folder sweep runs first. If it fails, its own state is returned.
                ' If it succeeds, the original None state is returned and the remaining cleanup is
                ' skipped.
                If state.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources),
                                                                                                     Me.Paths(Me.Resources, False),
                                                                                                     Me.Resources)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Uses the savedUserParameters captured in PreInit, while the working document is
            ' still open.
            My.Component.TestComplete.RestoreParamDocument(savedUserParameters)

            'Fermeture des documents modifiés durant l'activité
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Any other open files are closed after the working file. A failure here returns
            ' before the user parameters are restored.
            state = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            'Réajustement de l'environnement de travail de l'élève
            My.Component.TestComplete.RestoreUserParameters(savedUserParameters)

            ' Sweeps the working folder and the folder that PreInit emptied, after the user
            ' parameters are restored.
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources),
                                                                        Me.Paths(Me.Resources, False),
                                                                        Me.Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            'Manipulations finales de la fenêtre principale de l'application.
            state = My.Component.TestComplete.FinalTasks(Me.Resources)
            ' Final window handling is the last step. Its non-Ok state is returned unchanged.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

        Catch exWinApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim exWin As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exWin.ErrorNumber = enuExceptionNumber.AU3x8108_TestComplete_Error
            Trace.TraceError("Error : " & exWin.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exWin
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Every cleanup step succeeded, so the base TestComplete result is returned.
        Return MyBase.TestComplete

    End Function

#End Region

#Region " Membres Privés "

    ''' <summary>
    ''' Vérifie si le document a été modifié par l'utilisateur
    ''' </summary>
    ''' <param name="currentResources">Instance d'une classe représentant les méthodes spécifiques à l'unité d'enseignement</param>
    ''' <param name="document">Instance d'une classe représentant le document courant</param>
    ''' <returns>ReadyState contenant le résultat de la méthode</returns>
    Private Function ModifiedDocument(currentResources As Client.Plugin.Base.V1.ResourceManager, document As Microsoft.Office.Interop.Word.Document) As ReadyState
        ' Filled in only when an undo list was read. Both "start again" results carry the same
        ' warning content.
        Dim content As New MessageBoxContent
        Dim ribbonWindow As System.Windows.Automation.AutomationElement = Nothing
        Dim ribbon As System.Windows.Automation.AutomationElement = Nothing
        ' The toolbar's accessible name depends on Word's UI language, so it is looked up by
        ' language rather than written into the code.
        Dim quickAccessToolBar As String = String.Empty
        Dim undoHistoryListItem As System.Windows.Automation.AutomationElement = Nothing
        Dim undoElements As System.Windows.Automation.AutomationElementCollection = Nothing
        ' Set only when the undo list holds exactly one entry, and compared later against the
        ' expected action for the UI language.
        Dim lastAction As String = String.Empty

        TraceHelp.DebutTrace(Me.GetType.ToString, "ModifiedDocument")

        Try

            'Recupère l'application WORD ouverte
            Dim windows As System.Windows.Automation.AutomationElementCollection = GetChildren(System.Windows.Automation.AutomationElement.RootElement, Nothing, "OpusApp", System.Windows.Automation.ControlType.Window)
            ' Searches the direct children of the desktop with class OpusApp. If none match, the
            ' loop does not run, ribbonWindow stays Nothing and the method returns Ok.
            For i As Integer = 0 To windows.Count - 1
                'récupère la fenêtre contenant le document cible.
                If windows.Item(i).Current.Name.StartsWith(Me.Resources.GetStringValue("File_DestinationName_1")) OrElse windows.Item(i).Current.Name.StartsWith(Me.Resources.GetStringValue("File_DestinationName_1").Replace(".docx", "")) Then
                    ' A title match is taken with or without the .docx extension. For example, a
                    ' destination of "x.docx" matches both "x.docx - ..." and "x - ...". The first
                    ' match wins.
                    ribbonWindow = windows.Item(i)
                    Exit For
                End If
            Next

            'recupère le pane du ruban
            If ribbonWindow IsNot Nothing Then ribbon = GetChild(ribbonWindow, "MsoDockTop", "MsoCommandBarDock", System.Windows.Automation.ControlType.Pane)
            ' The ribbon is found one child level at a time. Each step runs only if the previous
            ' step found something, so one missing level leaves the chain at Nothing, skips the
            ' undo check and ends in Ok.
            If ribbon IsNot Nothing Then ribbon = GetChild(ribbon, "Ribbon", "MsoCommandBar", System.Windows.Automation.ControlType.ToolBar)
            If ribbon IsNot Nothing Then ribbon = GetChild(ribbon, "Ribbon", "MsoWorkPane", System.Windows.Automation.ControlType.Pane)
            If ribbon IsNot Nothing Then ribbon = GetChild(ribbon, Nothing, "NUIPane", System.Windows.Automation.ControlType.Pane)
            If ribbon IsNot Nothing Then ribbon = GetChild(ribbon, Nothing, "NetUIHWNDElement", System.Windows.Automation.ControlType.Pane)
            If ribbon IsNot Nothing Then ribbon = GetChild(ribbon, "Ribbon", "NetUInetpane", System.Windows.Automation.ControlType.Pane)
            'recupère la barre d'accès rapide
            quickAccessToolBar = ResourceManager.GetQuickAccessToolbar(My.Component.ApplicationManager.GetUILanguage)
            ' The toolbar is matched by its localized name, so a UI language without an entry in
            ' the resource lookup makes this step find nothing.
            If ribbon IsNot Nothing Then ribbon = GetChild(ribbon, quickAccessToolBar, "NetUIElement", System.Windows.Automation.ControlType.ToolBar)
            'recupère le bouton annuler
            If ribbon IsNot Nothing Then undoBtn = GetChild(ribbon, Nothing, "NetUISplitButtonAnchor", System.Windows.Automation.ControlType.SplitButton)

            'récupère le menuitem
            If undoBtn IsNot Nothing Then undoHistoryListItem = GetChild(undoBtn, Nothing, "NetUIRibbonButton", System.Windows.Automation.ControlType.MenuItem)

            'Ouvre le menuitem
            If undoHistoryListItem IsNot Nothing Then
                ' The undo list items only show up in the automation tree while the split button's
                ' menu is expanded. That is why Expand comes before FindAll and Collapse after it.
                CType(undoHistoryListItem.GetCurrentPattern(System.Windows.Automation.ExpandCollapsePattern.Pattern), System.Windows.Automation.ExpandCollapsePattern).Expand()
                ' Collects every ListItem below the undo button at any depth. Each item is one
                ' undoable action in Word's history.
                undoElements = undoBtn.FindAll(System.Windows.Automation.TreeScope.Descendants, New System.Windows.Automation.PropertyCondition(System.Windows.Automation.AutomationElement.ControlTypeProperty, System.Windows.Automation.ControlType.ListItem))

                'récupère la dernière action
                If undoElements IsNot Nothing AndAlso undoElements.Count = 1 Then lastAction = undoElements.Item(0).Current.Name
                'referme le menuitem
                CType(undoHistoryListItem.GetCurrentPattern(System.Windows.Automation.ExpandCollapsePattern.Pattern), System.Windows.Automation.ExpandCollapsePattern).Collapse()
            End If

            ' An undo list that was read, even an empty one, prepares the warning. If the ribbon
            ' chain failed, undoElements stays Nothing and no warning is built.
            If undoElements IsNot Nothing Then

                ' One warning message box with an OK button and an exclamation icon is used for
                ' both "start again" cases below.
                content.Message = currentResources.GetStringValue("General_Message_G")
                content.Title = currentResources.GetStringValue("MessageBox_Title_Warning")
                content.Buttons = MessageBoxButtons.OK
                content.Icon = MessageBoxIcon.Exclamation
                ' Two or more undo entries mean the user did more than one action. For example, a
                ' count of 3 returns ShowDialogAndStartAgain.
                If undoElements.Count > 1 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "ModifiedWorkbook", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, content)
                End If

                ' With exactly one entry, it must equal the expected action name for the current
                ' UI language. Any other name also means start again. A count of 0 falls through
                ' to Ok.
                If undoElements.Count = 1 AndAlso Not lastAction = ResourceManager.GetLastAction(My.Component.ApplicationManager.GetUILanguage) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "ModifiedWorkbook", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, content)
                End If

            End If

            ' Reached when there is no undo list, an empty list, or a single entry matching the
            ' expected action.
            TraceHelp.FinTrace(Me.GetType.ToString, "ModifiedDocument", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exWinApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "ModifiedDocument")
            ' Automation and pattern exceptions that are not WindowsApplicationException are
            ' wrapped below with the modification-check error number.
            Throw
        Catch ex As Exception
            ' The message is fixed and does not include the class name, unlike the phase wrappers.
            Dim exWin As New WindowsApplicationException("Une erreur est survenue durant la vérification de la modification du document", ex)
            exWin.ErrorNumber = enuExceptionNumber.AU4x6108_ModifiedDocument_Error
            Trace.TraceError("Error : " & exWin.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "ModifiedDocument")
            Throw exWin
        End Try
    End Function

    ''' <summary>
    ''' Recupère une fenêtre enfant en fonction de son nom 
    ''' </summary>
    ''' <param name="root">Parent Windows Automation Element</param>
    ''' <param name="elementType">Type de la fenêtre à récupérer.</param>
    ''' <param name="name">Nom de la fenêtre à récupérer.</param>
    ''' <returns>Windows Automation Element si l'élement est trouvé ; sinon Nothing </returns>
    Private Function GetWindowByName(root As System.Windows.Automation.AutomationElement, elementType As System.Windows.Automation.ControlType, name As String) As System.Windows.Automation.AutomationElement
        ' The name and the control type must both match. Class name is not considered here.
        Dim conditions As New System.Windows.Automation.PropertyCondition(System.Windows.Automation.AutomationElement.NameProperty, name)
        Dim typeCondition As New System.Windows.Automation.PropertyCondition(System.Windows.Automation.AutomationElement.ControlTypeProperty, elementType)
        Dim condition As New System.Windows.Automation.AndCondition(typeCondition, conditions)

        ' Searches all descendants, not only direct children, and returns the first match found.
        ' If nothing matches, it returns Nothing.
        Return root.FindFirst(System.Windows.Automation.TreeScope.Descendants, condition)
    End Function

    ''' <summary>
    ''' Recupère une fenêtre enfant en fonction de son nom, de sa classe et de son type.
    ''' </summary>
    ''' <param name="root">Fenêtre racine</param>
    ''' <param name="name">Nom de la fenêtre enfant</param>
    ''' <param name="className">Classe de la fenêtre enfant</param>
    ''' <param name="elementType">Type de la fenêtre enfant.</param>
    ''' <returns>Windows Automation Element si l'élement est trouvé ; sinon Nothing</returns>
    Private Function GetChild(root As System.Windows.Automation.AutomationElement, name As String, className As String, elementType As System.Windows.Automation.ControlType) As System.Windows.Automation.AutomationElement
        ' Name is optional. When it is Nothing, no name condition is created and only class name
        ' and control type are matched.
        Dim condition1 As System.Windows.Automation.Condition = Nothing
        Dim condition2 As System.Windows.Automation.AndCondition = Nothing

        ' The same Nothing check is made again below to choose between a two-condition and a
        ' three-condition AndCondition.
        If (name IsNot Nothing) Then
            condition1 = New System.Windows.Automation.PropertyCondition(System.Windows.Automation.AutomationElement.NameProperty, name)
        End If

        ' Class name and control type are always required, so an element with the right name but
        ' another class is not returned.
        Dim classNameCondition As New System.Windows.Automation.PropertyCondition(System.Windows.Automation.AutomationElement.ClassNameProperty, className)
        Dim typeCondition As New System.Windows.Automation.PropertyCondition(System.Windows.Automation.AutomationElement.ControlTypeProperty, elementType)

        If (name IsNot Nothing) Then
            condition2 = New System.Windows.Automation.AndCondition(condition1, classNameCondition, typeCondition)
        Else
            condition2 = New System.Windows.Automation.AndCondition(classNameCondition, typeCondition)
        End If

        ' Only direct children are searched. Each GetChild call in ModifiedDocument therefore
        ' moves exactly one level down the automation tree.
        Return root.FindFirst(System.Windows.Automation.TreeScope.Children, condition2)
    End Function

    ''' <summary>
    ''' Recupère toutes les fenêtres enfants en fonction de son nom, de sa classe et de son type.
    ''' </summary>
    ''' <param name="root">Fenêtre racine</param>
    ''' <param name="name">Nom de la fenêtre enfant</param>
    ''' <param name="className">Classe de la fenêtre enfant</param>
    ''' <param name="elementType">Type de la fenêtre enfant.</param>
    ''' <returns>Collection de Windows Automation Element si les éléments sont trouvés ; sinon Nothing</returns>
    Private Function GetChildren(root As System.Windows.Automation.AutomationElement, name As String, className As String, elementType As System.Windows.Automation.ControlType) As System.Windows.Automation.AutomationElementCollection
        Dim condition1 As System.Windows.Automation.Condition = Nothing
        Dim condition2 As System.Windows.Automation.AndCondition = Nothing

        ' Same optional-name rule as GetChild. ModifiedDocument passes Nothing, so every OpusApp
        ' window is a candidate regardless of its title.
        If (name IsNot Nothing) Then
            condition1 = New System.Windows.Automation.PropertyCondition(System.Windows.Automation.AutomationElement.NameProperty, name)
        End If

        Dim classNameCondition As New System.Windows.Automation.PropertyCondition(System.Windows.Automation.AutomationElement.ClassNameProperty, className)
        Dim typeCondition As New System.Windows.Automation.PropertyCondition(System.Windows.Automation.AutomationElement.ControlTypeProperty, elementType)

        If (name IsNot Nothing) Then
            condition2 = New System.Windows.Automation.AndCondition(condition1, classNameCondition, typeCondition)
        Else
            condition2 = New System.Windows.Automation.AndCondition(classNameCondition, typeCondition)
        End If

        ' FindAll over direct children returns every match, which ModifiedDocument then filters by
        ' window title.
        Return root.FindAll(System.Windows.Automation.TreeScope.Children, condition2)
    End Function

#End Region

End Class
