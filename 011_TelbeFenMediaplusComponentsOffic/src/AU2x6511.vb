' Runs one PowerPoint exercise through its phases: PreInit, Init, InitComplete, PreTest, Test and
' TestComplete. PreInit checks the application and saves its settings into userParameters. Init
' copies two files into the working folder, keeps the first open in the presentation field, and
' writes "Identite" tags onto slides 1 and 2 of the second before saving and closing it. Test
' scores the kept presentation on its slide count, the tag on each slide and whether the second
' file is still open in a window. TestComplete restores the saved settings and closes files, so
' userParameters and presentation are shared state that assumes the phases run in this order.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.Runtime.InteropServices
Imports System
Imports System.Windows.Automation
Imports System.CodeDom
Imports System.Threading

''' <summary>
''' Every phase override follows one pattern. Any non-Ok state from a helper ends the phase early
''' with that state, and the base implementation's result is returned only after all of the phase's
''' own steps succeed.
''' </summary>
Friend Class AU2x6511
    Inherits AssignedUnitModel

#Region "Données membres"
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit. Init adds the presentation settings to it and
    ''' hands it to FinalTasks, and TestComplete restores from it. It stays Nothing if PreInit has
    ''' not run.
    ''' </summary>
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' The working presentation opened in Init and passed to GetPresentation in PreTest.
    ''' InitComplete and Test read it, and Test reads Slides without a null check, so Test relies on
    ''' an earlier phase having set it. TestComplete's Finally clears it.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
#End Region

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Because this property shadows rather than overrides, a call made through a base-class
    ''' reference resolves to the base member. Code in this class gets the PowerPoint-specific Paths
    ''' type backed by pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' One consecutive number per phase. A phase sets its number on the WindowsApplicationException
    ''' that wraps an unexpected exception, so a logged error shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6511_PreInit_Error = 22492962
        AU2x6511_Init_Error = 22492963
        AU2x6511_InitComplete_Error = 22492964
        AU2x6511_PreTest_Error = 22492965
        AU2x6511_Test_Error = 22492966
        AU2x6511_TestComplete_Error = 22492967
    End Enum

#End Region

#Region "Méthodes"
    ' PreInit
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' DebutTrace is paired with a FinTrace on every exit path, including early returns and
        ' rethrows. This is why FinTrace is repeated before each Return and Throw.
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' On vérifie la présence de l'application.
            Dim ios As AssignedUnit.ReadyState

            ios = My.Component.PreInit.isApplicationInstalled(Resources)
            ' The installation check comes first. A non-Ok state is returned at once, so none of
            ' the later steps that act on the application run.
            If ios.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ios
            End If

            ' On vérifie que l'AU ne possède à elle seul aucune boite de dialogue ouverte.
            ios = My.Component.PreInit.IsDialogBoxClosed(Resources)
            ' Reaching this point means the application is installed. A dialog box that is still
            ' open also stops PreInit here with the helper's state.
            If ios.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ios
            End If

            ' Tâches communes aux initialisations, tests de conformité, et autres.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            ' Save des préférences applicatives.
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            ' Les tâches de fin de préinit.
            ios = My.Component.PreInit.FinalTasks(Resources)
            ' Only the final-task state is checked after the common tasks and the settings save. A
            ' non-Ok result is returned instead of the base PreInit result.
            If ios.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ios
            End If

        Catch exWinApp As Common.Exceptions.WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown unchanged, so
            ' its own ErrorNumber is kept.
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the original as inner exception, tagged with the
            ' PreInit number, logged through Trace, then thrown.
            Dim exWinApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU2x6511_PreInit_Error
            Diagnostics.Trace.TraceError("Error : " & exWinApp.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exWinApp
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok. The final state is whatever the base PreInit
        ' returns.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim fis As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim fos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        ' Local reference to the second (tag) file. It is only opened long enough to add tags,
        ' then saved and closed.
        Dim ppr As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' Tâches communes aux initialisations.
            Dim ios As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            ' A non-Ok state from the common init tasks stops Init before any file is copied.
            If ios.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return ios
            End If

            ' Déclaration des fichiers à copier dans FileInfo.
            fos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' Files are copied from Paths.SourceFilePath into the folder given by the default
            ' Paths indexer, Paths(Resources).
            fos.SourceFolder = Paths.SourceFilePath
            fos.DestinationFolder = Paths(Resources)

            ' The source and destination names come from resource strings. Pair 1 becomes the
            ' working presentation kept in the field, and pair 2 becomes the file that receives
            ' the tags.
            fis = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fos.FileInfosList.Add(fis)
            fis = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            fos.FileInfosList.Add(fis)

            ' Copie du fichier dans le WorkingFile.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(fos, False)

            ' Ouverture du fichier présentation slect.
            My.Component.ApplicationManager.Application.Activate()
            ' Presentations.Open arguments are ReadOnly=false, Untitled=false and WithWindow=true.
            ' The working copy opens editable, keeps its file name and is shown in a window.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            My.Component.ApplicationManager.Activate(True)

            ' Ouverture du fichier Tag.
            ppr = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_2")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' Waits 500 ms after opening the second file before its slides are read; a second 500
            ' ms pause follows the save.
            System.Threading.Thread.Sleep(500)

            ' Ajout de tag.
            ppr.Slides.Item(1).Tags.Add("Identite", Resources.GetStringValue("Var_TagSlide1File2"))
            ' Slides.Item is 1-based. The tag file must have at least two slides, otherwise Item
            ' throws and the error surfaces as AU2x6511_Init_Error.
            ppr.Slides.Item(2).Tags.Add("Identite", Resources.GetStringValue("Var_TagSlide2File2"))
            ' Saving before Close writes both tags into the copied file on disk, which is the copy
            ' that later phases work against.
            ppr.Save()
            System.Threading.Thread.Sleep(500)
            ' The tag file is closed here. Test later scores 0 with Html_Response_D if a
            ' presentation with this name is found open in a window.
            ppr.Close()
            My.Component.ApplicationManager.Activate(True)

            ' Si présentation ouverte, on maximise sa fenêtre.
            If presentation IsNot Nothing Then
                ' ActiveWindow is whichever window is active after the tag file closes and the
                ' application is reactivated. The null check only confirms that the first Open
                ' returned a presentation.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Enregistrement des perférences utilisateur.
            My.Component.Init.SaveParamPresentation(Me.userParameters)

            ' Les tâches de fin de init.
            My.Component.Init.FinalTasks(Resources, Paths, Me.userParameters)
        Catch exWinApp As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exWinApp As Common.Exceptions.WindowsApplicationException
            exWinApp = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU2x6511_Init_Error
            Diagnostics.Trace.TraceError("Error : " & exWinApp.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exWinApp

        Finally
            ' Runs on success and on failure alike. It only drops the local references and does
            ' not close any presentation.
            fos = Nothing
            fis = Nothing
            ppr = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        ' Init's outcome on success is the base implementation's state.
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim ios As AssignedUnit.ReadyState

        ' The common tasks receive the working presentation opened in Init. The first slide is
        ' then selected in the slide sorter view.
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Tâches communes aux initialisations complètes, tests de conformité, et autres. 
            My.Component.InitComplete.CommonTasks(Me.presentation)

            ' Active la première diapositive dans la vue 'Trieuse de diapositives'.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewSlideSorter, 1, False)

            ' Fermeture du volet du ruban.
            If My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("SlidesReuseSlides") Then
                ' GetPressedMso reports whether the "SlidesReuseSlides" toggle is pressed, and
                ' ExecuteMso flips it. Running it only when pressed closes that pane and never
                ' opens it.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("SlidesReuseSlides")
            End If
            ' The "FileSave" ribbon command saves the active presentation, so the state left by
            ' InitComplete is written to disk.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Les tâches de fin de init complete.
            ios = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            ' Only the final-task state can end InitComplete early. The steps before it return
            ' nothing to check.
            If ios.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ios
            End If
        Catch exWinApp As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exWinApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU2x6511_InitComplete_Error
            Diagnostics.Trace.TraceError("Error : " & exWinApp.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exWinApp
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ' PreTest
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim ios As AssignedUnit.ReadyState

        ' Each PreTest check returns its non-Ok state at once, so a later check never runs on a
        ' presentation that failed an earlier one.
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Tâches communes aux initialisations, tests de conformité, et autres. 
            ios = My.Component.PreTest.CommonTasks(Resources)
            If ios.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ios
            End If

            ' Récupere la présentation.
            My.Component.ApplicationManager.Activate(False)
            ' The presentation field and the first destination file name go to GetPresentation,
            ' after the application is activated with False.
            ios = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If ios.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ios
            End If

            ' La présentation existe-t-elle, est-elle active ?
            ios = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            ' Checks that the presentation obtained above exists and is the active one.
            If ios.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ios
            End If

            ' Pre-Check Tags
            ios = My.Component.PreTest.TagOk(Resources, presentation)
            ' The tags are checked before Test runs; a non-Ok state here means Test is not reached
            ' through this phase.
            If ios.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ios
            End If

            ' Les tâches de fin de pretest.
            ios = My.Component.PreTest.FinalTasks(Resources)
            ' Reached only after all three presentation checks return Ok.
            If ios.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ios
            End If
        Catch exWinApp As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exWinApp As WindowsApplicationException
            exWinApp = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU2x6511_PreTest_Error
            Diagnostics.Trace.TraceError("Error : " & exWinApp.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exWinApp
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ' Test
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim strResource As String
        Dim tag As Tools.Tag = New Tools.Tag
        ' Assigned inside the window loop below; it starts empty so it has a value even when no
        ' presentation is open.
        strResource = String.Empty

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is ByRef and is replaced before any check, so the caller always gets a fresh
        ' Result, even when an exception follows.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            Dim i As Integer

            ' Vérification du nombre de diapositives dans le working file.
            If presentation.Slides.Count <> 7 Then
                ' The checks run in order and the first failure decides the message. For example,
                ' a working file with 5 slides gets Html_Response_A with "#1" replaced by "5", and
                ' no later check runs. A failed answer still returns Ok, because the test itself
                ' has finished.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A").Replace("#1", presentation.Slides.Count.ToString)
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok) 'Le test est fini
            End If

            ' Vérification des tags dans le working file.
            If tag.CheckTag(presentation.Slides(3), Resources.GetStringValue("Var_TagSlide1File2")) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok) 'Le test est fini
            End If

            ' Slides 3 and 4 must carry the tag values that Init wrote on slides 1 and 2 of the
            ' second file, which is Html_Response_B and Html_Response_C respectively.
            If tag.CheckTag(presentation.Slides(4), Resources.GetStringValue("Var_TagSlide2File2")) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok) 'Le test est fini
            End If

            ' Vérifie que le fichier tag est ouvert.
            For i = 1 To My.Component.ApplicationManager.Application.Presentations.Count
                ' Only presentations shown in at least one window count here. A presentation
                ' opened without a window is skipped.
                If My.Component.ApplicationManager.Application.Presentations(i).Windows.Count <> 0 Then
                    strResource = Resources.GetStringValue("File_DestinationName_2")
                    ' Any name that begins with the destination name matches, and StartsWith
                    ' already covers the exact match. Or evaluates both comparisons before the
                    ' test.
                    If My.Component.ApplicationManager.Application.Presentations(i).Name = strResource Or My.Component.ApplicationManager.Application.Presentations(i).Name.StartsWith(strResource) Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_D")
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok) 'Le test est fini
                    End If
                End If
            Next

            ' Vérification des tags du working file.
            If tag.CheckTag(presentation.Slides(1), Resources.GetStringValue("Var_TagSlide1File1")) = False Or _
                tag.CheckTag(presentation.Slides(2), Resources.GetStringValue("Var_TagSlide2File1")) = False Or _
                tag.CheckTag(presentation.Slides(5), Resources.GetStringValue("Var_TagSlide3File1")) = False Or _
                tag.CheckTag(presentation.Slides(6), Resources.GetStringValue("Var_TagSlide4File1")) = False Or _
                tag.CheckTag(presentation.Slides(7), Resources.GetStringValue("Var_TagSlide5File1")) = False Then
                ' The five CheckTag calls are joined with Or rather than OrElse, so all of them
                ' run even after one fails. Slides 1, 2, 5, 6 and 7 must hold the first-file tags
                ' 1 to 5 in that order, and any mismatch gives Html_Response_E.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok) 'Le test est fini
            End If

            ' Score 100%.
            result.Score = 100
            ' Reached only when the slide count, all seven slide tags and the window check all
            ' pass.
            result.Message = Resources.HtmlWellDone

        Catch exWinApp As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exWinApp As WindowsApplicationException
            exWinApp = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU2x6511_Test_Error
            Diagnostics.Trace.TraceError("Error : " & exWinApp.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exWinApp
        Finally
            ' The Tag helper reference is dropped on every exit path, including early returns and
            ' exceptions.
            tag = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Success and every scored failure both end with an Ok ready state; only the Score and
        ' Message differ.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok) 'Le test est fini
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim ios As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' The common-task state picks the route: any non-Ok state ends TestComplete after
            ' restoring the application settings, and Ok goes on to the full cleanup.
            ios = My.Component.TestComplete.CommonTasks(Resources)

            ' On vérifie que le filerecovery est inactif.
            If ios.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only ReadyKO triggers closing the files in the working folders. Any other
                ' non-OK state goes straight to restoring the application settings. If that
                ' closing fails, the settings are restored and the method returns its state.
                If ios.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' On ferme les fichiers ouverts dans jalralor qui peuvent rester ouvert si l'utilisateur a refusé le filerecovery.
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    ' A state of None also closes the files left in the working and template
                    ' folders. If that close fails, its state is returned after the settings are
                    ' restored, instead of the common-task state.
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                ' On retourne les paramètres applicatifs avant la sortie du testcomplete.
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                ' For every non-Ok common-task state, the application settings are restored once
                ' before leaving.
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ios
            End If

            ' On retourne les paramètres documents de la présentation.
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            ' On Ferme le working file.
            My.Component.TestComplete.CloseWorkingFile(Resources, 2)

            ' On ferme tous les autres fichiers ouverts.
            ios = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure here returns before RestoreParamApplication runs, so the application
            ' settings are not restored on this route.
            If ios.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ios
            End If

            ' On retourne les paramètres applicatifs avant la sortie du testcomplete.
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            ' Ferme les fichiers ouverts dans jalralor qui resteraient ouverts.
            ios = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' On the Ok route the folder cleanup runs here, after the application settings were
            ' restored, and its non-Ok state ends the phase.
            If ios.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ios
            End If

            ' On ferme l'application si deux fichiers dont open avec la commande InPresentation2010.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' Tâche obligatoire de fin du testcomplete.
            ios = My.Component.TestComplete.FinalTasks(Resources, Paths)
            ' Only the final-task state can stop the phase after the application quit step, whose
            ' outcome is not checked.
            If ios.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ios
            End If
        Catch exWinApp As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exWinApp As Common.Exceptions.WindowsApplicationException
            exWinApp = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU2x6511_TestComplete_Error
            Diagnostics.Trace.TraceError("Error : " & exWinApp.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exWinApp
        Finally
            ' The presentation field is cleared on every exit path. A later Test would therefore
            ' need Init or PreTest to set it again first.
            presentation = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' A full, successful cleanup returns the base TestComplete state.
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
