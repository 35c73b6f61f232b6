' Runs one PowerPoint exercise through the plugin's lifecycle stages. PreInit checks that the
' application is ready and saves the user's application settings. Init copies the source file into
' the working folder and opens it. InitComplete tags each slide's shapes and saves the file.
' PreTest checks that the learner kept the slide and shape structure. Test scores the text
' replacements, and TestComplete restores the settings and closes the files. The stages share the
' presentation and savedUserParameters fields, so PreInit must run before Init, and Init before
' the later stages.
Imports log = TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.My.Component.log
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.Exceptions.Helpers
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component.ComponentHelper
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports AssignedUnit = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports presFuncs = TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.My.Component.PresentationObject
Imports shpFuncs = TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.My.Component.ShapeObject
Imports appManager = TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.My.Component.ApplicationManager
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports PPT = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' Every overridden stage follows the same contract: the first helper returning a ReadyState other
''' than Ok is returned at once, a WindowsApplicationException is rethrown unchanged, and any other
''' exception is wrapped with a stage-specific ErrorNumber from enuExceptionNumber.
''' </summary>
Friend Class AU2x8116
    Inherits AssignedUnitModel

#Region "Private variables"

    ''' <summary>
    ''' Filled by PreInit and read by Init and TestComplete; if PreInit did not run or exited early,
    ''' those calls receive Nothing.
    ''' </summary>
    Private savedUserParameters As UserParameters
    ''' <summary>
    ''' Set when Init opens the working copy and passed to PreTest.GetPresentation; Test and
    ''' ShapesOk iterate over it, and the Finally block of TestComplete resets it to Nothing, so a
    ''' new cycle has to run Init again.
    ''' </summary>
    Private presentation As PPT.Presentation = Nothing

#End Region

#Region "Properties"

    ''' <summary>
    ''' Identifiant de l'unité affectée
    ''' </summary>
    ''' <returns>Identifiant de l'unité affectée : à renseigner</returns>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' Identifiant de l'unité affectée
            Return New Guid("39a72c1b-341c-48e3-8cf4-bf5f296ea332")
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths so this class sees the base field pioPaths as Component.Paths, which
    ''' exposes SourceFilePath, TemplateFolder and the Resources-indexed working path; CType throws
    ''' InvalidCastException if pioPaths holds another type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            ' Writes through to the base field, so the base class and this class always see the
            ' same Paths object.
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Overriden methods"

    ''' <summary>
    ''' Runs the readiness checks in a fixed order (installation, then no open dialog box), then the
    ''' common setup, then the settings snapshot, then the final checks; the base PreInit result is
    ''' returned only when every step passed.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Each DebutTrace is paired with a FinTrace on every exit path below, including early
        ' returns and both catch blocks, so traces stay balanced.
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim result As ReadyState

            ' Vérifications d'usage
            result = My.Component.PreInit.isApplicationInstalled(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return result
            End If

            result = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return result
            End If

            ' Common setup runs only after both checks have passed, so it never acts on a missing
            ' application or one blocked by a dialog.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            ' The snapshot is taken before FinalTasks and before Init changes anything, so
            ' TestComplete can restore the learner's own settings.
            savedUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

            'Final tasks
            result = My.Component.PreInit.FinalTasks(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return result
            End If

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch exc As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), exc)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8116_preinit_error
            Trace.TraceError("Error : " + newEx.ToString)

            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw newEx
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()

    End Function

#End Region

    ''' <summary>
    ''' Copies the exercise file into the working folder, opens it maximized and records the
    ''' presentation settings; the base Init result is returned only when the common tasks report Ok
    ''' and nothing throws.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' Declared outside Try so the Finally block can clear it on every path.
        Dim fic As FileInfos

        Try

            Dim result As ReadyState

            ' If the common tasks do not report Ok, no file is copied or opened and the
            ' presentation field keeps its previous value.
            result = My.Component.Init.CommonTasks(Resources, Paths)


            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return result
            End If

            ' Copies des fichiers Sources des dossiers jalralor en cours aux dossiers Jalralor de travail.
            Dim copyFolder As New FolderInfos
            ' The copy runs from the source folder to the working folder given by Paths indexed
            ' with Resources.
            With copyFolder
                .SourceFolder = Paths.SourceFilePath
                .DestinationFolder = Paths(Resources)
            End With

            ' File names come from resource keys, so the source name and the name of the working
            ' copy can differ.
            fic = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            copyFolder.FileInfosList.Add(fic)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(copyFolder, False)

            appManager.Application.Activate()
            ' openFile receives the resource key of the destination name rather than a file name,
            ' and looks the name up in Resources itself.
            presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)

            ' If opening returned Nothing, the window is not maximized, but Init still continues
            ' and returns the base result; later stages would then work with a Nothing
            ' presentation.
            If presentation IsNot Nothing Then
                appManager.Application.ActiveWindow.WindowState = PPT.PpWindowState.ppWindowMaximized
            End If

            ' Sauvegarde des paramètres présentation
            My.Component.Init.SaveParamPresentation(savedUserParameters)

            ' Tâches Finales
            My.Component.Init.FinalTasks(Resources, Paths, savedUserParameters)

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch exc As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exc)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8116_init_error
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw newEx

        Finally
            fic = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Prepares the opened copy for grading: it cleans styles, shows slide 2, tags the shapes on
    ''' every slide, then saves so the tagged state is on disk.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            ' Nettoyage des styles
            My.Component.InitComplete.CommonTasks(presentation)

            ' Affiche la diapo 2.
            My.Component.InitComplete.ActiveSlide(PPT.PpViewType.ppViewNormal, 2, True)

            ' Tags en indiquant quelles sont les deux formes à considérer lors de la correction.
            Dim slideNumber As Integer = appManager.Application.ActivePresentation.Slides.Count
            ' Slides are 1-based in the PowerPoint object model, so the loop runs from 1 to Count
            ' inclusive; with zero slides it does nothing.
            For diapoNumber As Integer = 1 To slideNumber
                ' The active presentation is tagged here, not the presentation field, so this
                ' assumes the file opened in Init is still the active one.
                My.Component.InitComplete.TagShapes(appManager.Application.ActivePresentation, diapoNumber, False)
            Next

            ' Sauvegarde du fichier nécessaire pour la correction
            appManager.Application.ActiveWindow.ViewType = PPT.PpViewType.ppViewNormal
            ' Saving through the FileSave ribbon command acts on the active window, which is why
            ' the view is reset to Normal just before it.
            appManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Tâches Finales
            Dim result As ReadyState
            result = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return result
            End If

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch exc As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), exc)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8116_initcomplete_error
            Trace.TraceError("Error : " + newEx.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw newEx
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Closes a Find or Replace dialog if one is open, runs the common checks, reactivates the
    ''' application and reopens the same dialog, then validates the working presentation through a
    ''' chain of checks where the first failure is returned.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim dialogBoxHelper As New DialogBox

        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim result As ReadyState

            ' close find & replace dialogBox if it had been opened.
            Dim openedDialog As DialogBox.enuFindReplaceDialogBox = dialogBoxHelper.hasFindReplaceDialogBoxOpened(My.Component.ApplicationManager.getProcess.MainWindowHandle)
            Select Case openedDialog
                Case DialogBox.enuFindReplaceDialogBox.nodialog
                Case Else
                    ' Any value other than nodialog, meaning Find or Replace, leads to the dialog
                    ' being closed.
                    dialogBoxHelper.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess.MainWindowHandle)
            End Select

            ' Tâches communes
            result = My.Component.PreTest.CommonTasks(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' Réinstanciation de l'application
            My.Component.ApplicationManager.Activate(False)

            ' open find & replace dialogbox if it had been opened before precheck
            Select Case openedDialog

                ' Only the two known dialogs are reopened; with nodialog neither case matches and
                ' nothing happens.
                Case DialogBox.enuFindReplaceDialogBox.findDialog
                    appManager.Application.CommandBars.ExecuteMso("FindDialog")

                Case DialogBox.enuFindReplaceDialogBox.replaceDialog
                    appManager.Application.CommandBars.ExecuteMso("ReplaceDialog")

            End Select

            ' Récupération du Document travaillé dans la doctrine 6.3 (si besoin)
            result = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' check that presentation is active (cannot use tools in a deactivated file)
            result = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' check that tag was not modified
            result = My.Component.PreTest.TagOk(Resources, presentation)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' check that slide was not modified
            result = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' check that shapes were not added or suppressed
            result = ShapesOk(presentation)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' check that modified Ranges only contains modified text without additional characters
            ' based on a fixed number of slides
            ' -----------------------------------------------------------------------------------
            ' Contrôle de la validité des paragraphes modifiés et des paragraphes suivants s'ils existent.
            result = My.Component.PreTest.AllParagraphsCorrect(Resources, presentation)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' Tâches Finales
            result = My.Component.PreTest.FinalTasks(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch exc As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), exc)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8116_pretest_error
            Trace.TraceError("Error : " + newEx.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw newEx

        Finally
            ' Cleared in Finally so the helper is released whether the checks pass, return early
            ' or throw.
            dialogBoxHelper = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Scores the learner's edits by counting two resource strings in every text-bearing shape; the
    ''' score and message travel back through the ByRef result, while the returned ReadyState is Ok
    ''' on every normal path.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim commonTools As New Tools.Common
        Dim earlyAid As Integer = 0
        Dim expectedAid As Integer = 0

        Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' A fresh Result is assigned before the Try, so the caller never gets the object it passed
        ' in, even when an exception follows.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' Calculer le nombre de fois où "RemplaceNomStagiaire" est écrit.
            For contSlide As Integer = 1 To presentation.Slides.Count
                For contShape As Integer = 1 To presentation.Slides.Item(contSlide).Shapes.Count
                    ' Shapes without a text frame are skipped, so pictures and similar shapes add
                    ' nothing to either count.
                    If presentation.Slides.Item(contSlide).Shapes.Item(contShape).HasTextFrame = True Then
                        earlyAid += commonTools.FindText(presentation.Slides.Item(contSlide).Shapes.Item(contShape).TextFrame.TextRange, Resources.GetStringValue("Var_WordToReplace"), False)
                        expectedAid += commonTools.FindText(presentation.Slides.Item(contSlide).Shapes.Item(contShape).TextFrame.TextRange, Resources.GetStringValue("Var_WordReplacement"), CBool(Resources.GetStringValue("Var_SeveralWords")))
                    End If
                Next
            Next

            ' MODIFICATIONS NON SAUVEGARDEES.
            If earlyAid > 0 Then
                ' Leftover original text is checked first and wins over everything else: with
                ' earlyAid 1 and expectedAid 3 the learner still gets score 0 and
                ' Html_Response_SRF.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' LES MODIFICATIONS ONT ÉTÉ APPORTÉES ET SAUVEGARDÉES.
            ' RIEN N'A ÉTÉ MODIFIÉ.
            If expectedAid = 0 Then
                ' Reached only when no original word remains; no replacement found at all gives
                ' Html_Response_B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' TOUTES LES MODIFICATIONS N'ONT PAS ÉTÉ APPORTÉES.
            If expectedAid <> 3 Then
                ' Any count other than exactly 3 fails; for example expectedAid 2 gives score 0
                ' and Html_Response_C with #1 replaced by "2", and expectedAid 4 fails the same
                ' way.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C").Replace("#1", expectedAid.ToString())
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' FÉLICITATIONS: VOUS AVEZ EFFECTUÉ CORRECTEMENT CE SUPPORT.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch exc As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, exc)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8116_test_error
            Trace.TraceError("Error : " + newEx.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw newEx
        Finally
            commonTools = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Returns Ok directly instead of calling the base Test.
        Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Undoes what the earlier stages changed: it closes any Find or Replace dialog, restores the
    ''' presentation and application settings and closes the working and other files, returning the
    ''' first failing state.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim dialogBoxHelper As New DialogBox

        Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim result As ReadyState

            ' close find & replace dialogBox if it had been opened.
            Select Case dialogBoxHelper.hasFindReplaceDialogBoxOpened(My.Component.ApplicationManager.getProcess.MainWindowHandle)
                Case DialogBox.enuFindReplaceDialogBox.nodialog
                Case Else
                    dialogBoxHelper.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess.MainWindowHandle)
            End Select

            ' Tâches communes
            result = My.Component.TestComplete.CommonTasks(Resources)
            ' On a failed common check the application settings are still restored before
            ' returning, so the learner's environment is not left modified.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' If a tool id launched, available actions have to be tried before raising any exception
                If result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' Close jalralor files
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    ' If that closing attempt fails, its state is returned instead of the original
                    ' result, with the settings restored first.
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(savedUserParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeState
                    End If
                End If

                ' Restauration des paramètres de l'utilisateur
                My.Component.TestComplete.RestoreParamApplication(savedUserParameters)

                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return result

            End If

            ' Restaurations des paramètres de l'utilisateur -- présentation
            My.Component.TestComplete.RestoreParamPresentation(savedUserParameters)

            ' Fermeture du Document
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' close other files based on file extension (doc, xls, ppt,...)
            result = My.Component.TestComplete.CloseOtherFiles(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return result
            End If

            ' Restauration des paramètres de l'utilisateur --application
            My.Component.TestComplete.RestoreParamApplication(savedUserParameters)

            ' Fermeture du fichier hors JALRALOR
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return result
            End If

            ' Quit application for hidden presentations
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' Tâches Finales
            result = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return result
            End If

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch exc As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exc)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8116_testcomplete_error
            Trace.TraceError("Error : " & newEx.ToString)

            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw newEx

        Finally
            ' Cleared on every exit, success or failure, so no stage can reuse a presentation left
            ' over from an earlier cycle.
            presentation = Nothing
            dialogBoxHelper = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function

#Region "Internal methods"

    ''' <summary>
    ''' Checks that the number of shapes inside the diapo is the same as it was (+ checks the displayed value of tag)
    ''' </summary>
    ''' <param name="presentation">The current presentation</param>
    ''' <remarks>Ok si ces deux conditions sont remplies</remarks>
    Private Function ShapesOk(ByVal presentation As PPT.Presentation) As AssignedUnit.ReadyState

        Dim messageContent As New MessageBoxContent
        Dim tagHelper As New Tag

        Tracehelp.DebutTrace(Me.GetType().ToString(), "ShapesOk")

        Try
            ' The warning is built before the checks so that every failure path, the catch block
            ' included, can return it.
            messageContent.Message = Resources.GetStringValue("General_Message_D")
            messageContent.Title = Resources.GetStringValue("MessageBox_Title_Warning")
            messageContent.Buttons = Windows.Forms.MessageBoxButtons.OK
            messageContent.Icon = Windows.Forms.MessageBoxIcon.Exclamation

            ' verify and check that shapes wasn't added or deleted
            For contslide As Integer = 1 To presentation.Slides.Count
                ' For example, a slide where the learner added a text box has 3 shapes and fails
                ' here before its tags are read.
                If presentation.Slides.Item(contslide).Shapes.Count <> 2 Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "ShapesOk", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageContent)
                End If
                ' Or, not OrElse, is used, so both CheckTag calls run even when the first one
                ' already failed.
                If Not tagHelper.CheckTag(presentation.Slides.Item(contslide).Shapes.Item(1), "JALRALOR1") Or _
                    Not tagHelper.CheckTag(presentation.Slides.Item(contslide).Shapes.Item(2), "JALRALOR2") Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "ShapesOk", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageContent)
                End If
            Next

            Tracehelp.FinTrace(Me.GetType().ToString(), "ShapesOk", "Ok")
            Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "ShapesOk")
            Throw

        Catch exc As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction " & "SlidesOk", exc)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8116_shapesok_error
            Trace.TraceError("Error : " + newEx.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString(), "ShapesOk")
            Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageContent)

        Finally
            tagHelper = Nothing
        End Try

    End Function

#End Region

    ''' <summary>
    ''' One error number per stage plus ShapesOk, numbered consecutively from 74531522 to 74531528,
    ''' each set on the WindowsApplicationException wrapped in the matching catch block.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x8116_preinit_error = 74531522
        AU2x8116_init_error = 74531523
        AU2x8116_initcomplete_error = 74531524
        AU2x8116_pretest_error = 74531525
        AU2x8116_test_error = 74531526
        AU2x8116_testcomplete_error = 74531527
        AU2x8116_shapesok_error = 74531528
    End Enum

End Class
