' Sets up and grades a PowerPoint exercise in which the learner must build a named custom slide
' show, following the base class lifecycle of PreInit, Init, InitComplete, PreTest, Test and
' TestComplete. PreInit checks the application and saves its settings into userParameters. Init
' copies the exercise file into the working folder and opens the copy into presentation.
' InitComplete positions the view and saves the file. PreTest runs the shared checks and records
' the animation tab and pane state, and the view is put back in the Finally blocks of PreTest and
' Test. Test scores the show using ElementEqualsinTab and CorrectSlides, TestComplete restores
' settings and closes files, and each of these eight methods wraps unexpected exceptions with its
' own enuExceptionNumber value.
Imports TelbeFen
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports MSPowerpoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The overrides share state through the fields below, so call order matters: Init passes the
''' userParameters filled by PreInit, and Test reads the presentation opened in Init along with the
''' view state that PreTest records.
''' </summary>
Friend Class AU2x8522
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Holds the settings captured by SaveParamApplication in PreInit and extended by
    ''' SaveParamPresentation in Init. TestComplete hands it back to the Restore calls so the
    ''' learner's PowerPoint settings are put back.
    ''' </summary>
    Dim userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the working copy opened by Init. PreTest passes it to its checks, Test reads its named
    ''' slide shows, and TestComplete clears it in its Finally block.
    ''' </summary>
    Dim presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
    ''' <summary>
    ''' This element and the two flags below are passed to HasNumberAnimationsVisible in PreTest. On
    ''' restore, the tab is selected again only when isTabAnimationSelected is set, and the Custom
    ''' Animation command bar visibility is set back to isAnimationPaneVisible.
    ''' </summary>
    Dim tabAnimation As System.Windows.Automation.AutomationElement = Nothing
    ''' <summary>
    ''' Becomes True when HasNumberAnimationsVisible returns True. PreTest's and Test's Finally
    ''' blocks read it to decide whether the tab and pane need restoring.
    ''' </summary>
    Dim isInitialViewModified As Boolean = False
    Dim isAnimationPaneVisible As Boolean = False
    Dim isTabAnimationSelected As Boolean = False

    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per method, so a logged
    ''' WindowsApplicationException shows which step failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x8522_preinit_error = 74532062
        AU2x8522_init_error = 74532063
        AU2x8522_initcomplete_error = 74532064
        AU2x8522_pretest_error = 74532065
        AU2x8522_test_error = 74532066
        AU2x8522_testcomplete_error = 74532067
        AU2x8522_elementequalsintab_error = 74532068
        AU2x8522_correctslides_error = 74532069
    End Enum
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
    ''' <summary>
    ''' Exposes the base class's pioPaths. Other code also calls it with Resources as an argument to
    ''' get the learner's destination folder.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
    ''' <summary>
    ''' Checks that PowerPoint is usable before anything is changed. The install check runs first,
    ''' then the dialog check, and each one ends PreInit early with its own non-Ok state.
    ''' Application settings are saved only after both checks pass.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        'Init des objects
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Test de l'installation de Powerpoint
            Dim returnState As ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnState
            End If
            'contrôle que la boite de dialogue d'Office est fermée
            returnState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnState
            End If
            'Com
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources, Me.Paths)
            'Sauvegarde des paramètres de l'application
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)
            'Traitements communs entre toutes les AU 
            returnState = My.Component.PreInit.FinalTasks(Me.Resources)
            ' FinalTasks can still stop PreInit after the settings have been saved, and its non-Ok
            ' state is returned the same way.
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnState
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException from a shared helper is rethrown as is, keeping its
            ' own error number. Only other exceptions are wrapped below with this method's number.
            Throw
        Catch ex As Exception
            Dim eApp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            eApp.ErrorNumber = AU2x8522.enuExceptionNumber.AU2x8522_preinit_error
            Trace.TraceError("Error : " & eApp.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw eApp
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the base implementation's state is returned, not a locally built Ok.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the exercise file into the learner's working folder and opens that copy, so the
    ''' learner works on the copy. It needs PreInit to have run first, because SaveParamPresentation
    ''' receives the userParameters object PreInit created.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        'Init des objects
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside Try so the Finally block can clear it on every exit, including the
        ' early return.
        Dim FileInfos As Plugin.Base.Component.FileInfos
        Try
            'Com
            Dim returnState As ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return returnState
            End If
            'Copies de fichiers vers les dossiers de travail de l'élève
            Dim FoldersInfos As New Plugin.Base.Component.FolderInfos
            FoldersInfos.SourceFolder = Me.Paths.SourceFilePath
            FoldersInfos.DestinationFolder = Me.Paths(Me.Resources)
            ' A single file pair is copied. File_SourceName_1 comes from the source folder and is
            ' stored under File_DestinationName_1, the same resource key openFile is given below
            ' to locate the copy.
            FileInfos = New Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            FoldersInfos.FileInfosList.Add(FileInfos)
            ' The copy is made before PowerPoint is activated and openFile is called with the
            ' destination name.
            Plugin.Base.Component.FileSystem.FileCopy(FoldersInfos, False)
            'activate application powerpoint
            My.Component.ApplicationManager.Application.Activate()
            'Ouverture des fichiers dont on aura besoin
            presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)
            ' The window is maximized only when openFile returned a presentation. If it returned
            ' Nothing, the remaining steps still run.
            If (presentation IsNot Nothing) Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MSPowerpoint.PpWindowState.ppWindowMaximized
            'Sauvegarde des paramètres de la présentation avant modification
            My.Component.Init.SaveParamPresentation(Me.userParameters)
            'Traitements communs entre toutes les AU
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim eApp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            eApp.ErrorNumber = AU2x8522.enuExceptionNumber.AU2x8522_init_error
            Trace.TraceError("Error : " & eApp.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw eApp
        Finally
            FileInfos = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Runs once the working file is open. It passes the presentation to the shared tasks, shows
    ''' slide 1 in Normal view, and saves through the FileSave ribbon command, so the file on disk
    ''' matches the prepared state before grading. Its wrapped error reuses the Init message text
    ''' but carries its own error number.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        'Init des objects
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'com
            My.Component.InitComplete.CommonTasks(presentation)
            'ajuste du zoom
            My.Component.InitComplete.ActiveSlide(MSPowerpoint.PpViewType.ppViewNormal, 1, True)
            'enregistrement de la version modifiée
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            Dim returnState As ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return returnState
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim eApp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            eApp.ErrorNumber = AU2x8522.enuExceptionNumber.AU2x8522_initcomplete_error
            Trace.TraceError("Error : " & eApp.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw eApp
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Validates the learner's work before grading. Each check returns its non-Ok state straight to
    ''' the caller, and the animation view is restored here only when PreTest does not reach the
    ''' end.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim returnState As ReadyState
        ' Set to True only after every check below has passed. The Finally block uses it to leave
        ' view restoration to Test when PreTest succeeds.
        Dim boolTestOK As Boolean = False
        'Init des objects
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'com
            returnState = My.Component.PreTest.CommonTasks(Resources)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnState
            End If
            'activation de l'application powerpoint
            My.Component.ApplicationManager.Activate(False)
            'get de la presentation Working.ppt                               
            returnState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnState
            End If
            'modification de la vue 
            If My.Component.PreTest.HasNumberAnimationsVisible(Resources, presentation, tabAnimation, isAnimationPaneVisible, isTabAnimationSelected) Then isInitialViewModified = True
            ''Contrôle que la présentation a le focus et est bien active.
            returnState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnState
            End If
            'Controle que l'élève a créé un diaporama personnalisé
            returnState = My.Component.PreTest.TagOk(Resources, presentation)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnState
            End If
            'Controle que l'élève a ajouté les diapositives dans le bon ordre dans le diaporama personnalisé 
            returnState = My.Component.PreTest.SlidesOk(Resources, presentation, 8)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnState
            End If
            'Traitements communs entre toutes les AU  
            returnState = My.Component.PreTest.FinalTasks(Resources)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnState
            End If
            boolTestOK = True
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim eApp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            eApp.ErrorNumber = AU2x8522.enuExceptionNumber.AU2x8522_pretest_error
            Trace.TraceError("Error : " & eApp.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw eApp
        Finally
            'restitution de la vue initiale 
            If (boolTestOK = False) And (isInitialViewModified = True) Then
                ' Finally also runs on the early Returns above. A failed check or an exception
                ' therefore restores the selected tab and the Custom Animation pane, while a full
                ' pass keeps the modified view for Test.
                If isTabAnimationSelected Then CType(tabAnimation.GetCurrentPattern(System.Windows.Automation.SelectionItemPattern.Pattern), System.Windows.Automation.SelectionItemPattern).Select()
                My.Component.ApplicationManager.Application.CommandBars.Item("Custom Animation").Visible = isAnimationPaneVisible
            End If
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades the custom show by writing result.Score and result.Message. The returned ReadyState
    ''' is Ok for every grading outcome, so a wrong answer is reported through result rather than
    ''' through the state. Checks run from coarsest to finest, and the first one that fails sets the
    ''' score to 0 with its message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState
        'Init des objects
        Dim objCustomSlideShow As Microsoft.Office.Interop.PowerPoint.NamedSlideShow = Nothing
        ' This array is replaced by objCustomSlideShow.SlideIDs further down. The checks below read
        ' positions 1 to 4, and CorrectSlides reads every position.
        Dim slidesId(4) As Object
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is replaced before anything else, so every return path hands back a fresh Result.
        result = New Interfaces.AssignedUnit.Result
        Try
            'Traitement dans le cas ou le diaporama personnalisé n'a pas été crée => exit sub
            If presentation.SlideShowSettings.NamedSlideShows.Count = 0 Then
                ' Having no named slide show at all gives the same Html_Response_SRF message as a
                ' missing show with the expected name, handled below.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Plugin.Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Recuperation de l'objet diaporama personnalisé
            For i = 1 To presentation.SlideShowSettings.NamedSlideShows.Count
                ' Names are compared case-insensitively, and the loop does not stop at a match, so
                ' if several shows share the name the last one is kept.
                If presentation.SlideShowSettings.NamedSlideShows.Item(i).Name.ToLower = Resources.GetStringValue("Var_CustomSlideShow").ToLower Then objCustomSlideShow = presentation.SlideShowSettings.NamedSlideShows.Item(i)
            Next
            'Traitement dans le cas ou le diaporama personnalisé n'a pas été crée => exit sub
            If objCustomSlideShow Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Plugin.Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Traitement dans le cas ou le nombre de diapo n'est pas conforme
            If objCustomSlideShow.Count <> 4 Then
                ' Exactly four slides are required. A show with three or five slides gets
                ' Html_Response_B before any slide identity is checked.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Plugin.Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Traitement des diapositives
            slidesId = objCustomSlideShow.SlideIDs
            ' Duplicates are rejected first because CorrectSlides alone would accept them. For
            ' example, slides 1, 1, 5, 7 still give a count of four there, and would then fail
            ' only at the order check with message D instead of C.
            If ElementEqualsinTab(slidesId) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Plugin.Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' With four distinct IDs, a True result here means the show holds exactly slides 1, 2,
            ' 5 and 7 in some order. Any other set shares message Html_Response_C with the
            ' duplicate case.
            If CorrectSlides(presentation, slidesId) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Plugin.Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Comparaison avec les id
            If presentation.Slides.FindBySlideID(slidesId(1)).SlideNumber <> 1 Or presentation.Slides.FindBySlideID(slidesId(2)).SlideNumber <> 2 Or presentation.Slides.FindBySlideID(slidesId(3)).SlideNumber <> 5 Or presentation.Slides.FindBySlideID(slidesId(4)).SlideNumber <> 7 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Plugin.Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Traitement dans le cas ou le diaporama personnalisé est correctement formé
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim eApp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            eApp.ErrorNumber = AU2x8522.enuExceptionNumber.AU2x8522_test_error
            Trace.TraceError("Error : " & eApp.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw eApp
        Finally
            objCustomSlideShow = Nothing
            slidesId = Nothing
            'restitution de la vue initiale 
            If isInitialViewModified Then
                ' Unlike in PreTest, the view is restored after every Test run whenever
                ' isInitialViewModified is set, including after a score of 0 and after exceptions.
                If isTabAnimationSelected Then CType(tabAnimation.GetCurrentPattern(System.Windows.Automation.SelectionItemPattern.Pattern), System.Windows.Automation.SelectionItemPattern).Select()
                My.Component.ApplicationManager.Application.CommandBars.Item("Custom Animation").Visible = isAnimationPaneVisible
            End If
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Plugin.Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    ''' <summary>
    ''' Releases what the unit opened and restores the saved settings. When CommonTasks is not Ok, a
    ''' state of None also triggers closing files in the working and template folders, and
    ''' application settings are restored on both of those early exits. When CommonTasks is Ok, the
    ''' steps run in order: restore presentation settings, close the working file, close other
    ''' files, restore application settings, close folder files, handle a hidden presentation, then
    ''' final cleanup.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Traitements communs entre toutes les AU         
            Dim returnState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Fermeture des fichiers ouverts pendant le test, si le test était interrompu par un sendreponse
                If returnState.ReadyState = ReadyState.EnuReadyState.None Then
                    'Fermer tous les fichiers qui sont ouverts dans la classe
                    Dim returnStateFiles As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    ' If closing the folder files fails, that failure state is returned instead of
                    ' the CommonTasks state.
                    If returnStateFiles.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return returnStateFiles
                    End If
                End If
                'Restitution des paramètres de l'application
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnState
            End If
            'Restitution des paramètres de la présentation
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            'Fermeture du document de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            'fermeture de tous les fichiers ouverts appartenant à la source 
            returnState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnState
            End If
            'Restitution des paramètres de l'application
            My.Component.TestComplete.RestoreParamApplication(userParameters)
            'fermeture de tous les fichiers ouverts dans un dossier jalralor
            returnState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnState
            End If
            'quitter l'application s'il reste un document invisible
            My.Component.TestComplete.QuitAppForHiddenPresentation()
            'Nettoyages des fichiers dans les dossiers Jalralor
            returnState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnState
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim eApp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            eApp.ErrorNumber = AU2x8522.enuExceptionNumber.AU2x8522_testcomplete_error
            Trace.TraceError("Error : " & eApp.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw eApp
        Finally
            ' The reference is cleared on every exit, including the early returns and exceptions
            ' above.
            presentation = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Reports whether any two entries hold the same slide ID. It compares each pair once after
    ''' converting both values to Integer and stops at the first match. For example, IDs 256, 257,
    ''' 256, 260 return True on the first and third entries, and four distinct IDs return False
    ''' after six comparisons. An array with zero or one entry returns False.
    ''' </summary>
    Private Function ElementEqualsinTab(ByVal vTab() As Object) As Boolean
        Tracehelp.DebutTrace(Me.GetType.ToString, "ElementEqualsinTab")
        Try
            For i = 0 To vTab.Length - 1
                For j = i + 1 To vTab.Length - 1
                    If CInt(vTab(i)) = CInt(vTab(j)) Then
                        Tracehelp.FinTrace(Me.GetType.ToString, "ElementEqualsinTab", "True")
                        Return True
                    End If
                Next
            Next
            Tracehelp.FinTrace(Me.GetType.ToString, "ElementEqualsinTab", "False")
            Return False
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "ElementEqualsinTab")
            Throw
        Catch ex As Exception
            Dim eApp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ElementEqualsinTab du point : " & Me.GetType.ToString(), ex)
            eApp.ErrorNumber = AU2x8522.enuExceptionNumber.AU2x8522_elementequalsintab_error
            Trace.TraceError("Error : " & eApp.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "ElementEqualsinTab")
            Throw eApp
        End Try
    End Function

    ''' <summary>
    ''' Counts the entries whose slide, looked up by ID in the given presentation, has slide number
    ''' 1, 2, 5 or 7, and returns True only when that count is exactly 4. The loop runs from LBound
    ''' to UBound, so it follows whatever base the SlideIDs array has. Order is ignored here and
    ''' checked afterwards in Test. For example, slides 1, 2, 5, 6 give a count of 3 and return
    ''' False. The parameter hides the field of the same name, and Test passes that field.
    ''' </summary>
    Private Function CorrectSlides(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal vTab() As Object) As Boolean
        Dim cpt As Integer = 0
        Tracehelp.DebutTrace(Me.GetType.ToString, "CorrectSlides")
        Try
            For i = LBound(vTab) To UBound(vTab)
                ' Each position adds at most one to cpt, since the four comparisons form a single
                ' condition. A repeated slide still adds once per position, which is why Test
                ' removes duplicates before calling this.
                If presentation.Slides.FindBySlideID(vTab(i)).SlideNumber = 1 Or presentation.Slides.FindBySlideID(vTab(i)).SlideNumber = 2 Or presentation.Slides.FindBySlideID(vTab(i)).SlideNumber = 5 Or presentation.Slides.FindBySlideID(vTab(i)).SlideNumber = 7 Then cpt = cpt + 1
            Next
            If cpt <> 4 Then
                Tracehelp.FinTrace(Me.GetType.ToString, "CorrectSlides", "False")
                Return False
            End If
            Tracehelp.FinTrace(Me.GetType.ToString, "CorrectSlides", "True")
            Return True
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "CorrectSlides")
            Throw
        Catch ex As Exception
            Dim eApp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CorrectSlides du point : " & Me.GetType.ToString(), ex)
            ' The wrapped exception reaches Test as a WindowsApplicationException, which Test
            ' rethrows unchanged, so this number is the one that gets logged.
            eApp.ErrorNumber = AU2x8522.enuExceptionNumber.AU2x8522_correctslides_error
            Trace.TraceError("Error : " & eApp.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "CorrectSlides")
            Throw eApp
        End Try
    End Function
End Class
