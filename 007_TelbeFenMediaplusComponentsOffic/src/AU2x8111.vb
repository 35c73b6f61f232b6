' Runs one PowerPoint exercise through the assigned-unit lifecycle. PreInit checks the application
' and saves the user's settings, Init copies and opens the working file, InitComplete prepares the
' view and saves the file, PreTest validates the open presentation, Test scores the slide order by
' tags, and TestComplete restores settings and closes files. The fields userParameters and
' presentation carry state between phases, so PreInit must run before Init and TestComplete, and
' Init must run before the later phases. Each phase returns early with any non-Ok ReadyState from
' a helper. It rethrows a WindowsApplicationException unchanged and wraps any other exception with
' that phase's error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit

Friend Class AU2x8111
       Inherits AssignedUnitModel

       ''' <summary>
       ''' Filled by PreInit from SaveParamApplication. It is then handed to Init's
       ''' SaveParamPresentation and FinalTasks, and to TestComplete's RestoreParamPresentation and
       ''' RestoreParamApplication. If PreInit has not run, those calls receive Nothing.
       ''' </summary>
       Private userParameters As Tools.UserParameters
	''' <summary>
	''' Set by Init from openFile and passed to every later phase. PreTest hands it to
	''' GetPresentation before its checks, and TestComplete clears it in its Finally block.
	''' </summary>
	Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#Region "Enumérations"
	''' <summary>
	''' There is one number for each lifecycle phase plus one for Slides111Ok, numbered
	''' consecutively. Each is set as ErrorNumber on the wrapped exception, so a logged error shows
	''' which step failed.
	''' </summary>
	Friend Enum enuExceptionNumber
           AU2x8111_preinit_error = 74531491
           AU2x8111_init_error = 74531492
           AU2x8111_initcomplete_error = 74531493
           AU2x8111_pretest_error = 74531494
           AU2x8111_test_error = 74531495
           AU2x8111_testcomplete_error = 74531496
           AU2x8111_slides111ok_error = 74531497
       End Enum
#End Region

#Region "Propriétes"

       ''' <summary>
       ''' Declared with an empty getter.
       ''' </summary>
       Public Overrides ReadOnly Property Guid() As Guid
           Get
           End Get
       End Property

#End Region

#Region "Constructeurs"

       Public Sub New()
           MyBase.New()
       End Sub

#End Region

#Region "Redéfinition des propriétés de base"

	''' <summary>
	''' Exposes the inherited pioPaths field. Calls such as Paths(Resources) and
	''' Paths.TemplateFolder(Resources) reach the Component.Paths object through this property.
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

#Region "Méthodes publiques de l'interface"

#Region "PreInit"

       ''' <summary>
       ''' The checks run in a fixed order: application installed, then no dialog box open, then the
       ''' common tasks, then the parameter save, then the final tasks. A non-Ok result from either
       ''' of the first two checks is returned before any user parameters are saved.
       ''' </summary>
       Public Overrides Function PreInit() As AssignedUnit.ReadyState
           Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
		Dim returnedReadyState As AssignedUnit.ReadyState
		Try
			'Vérification de la présence de l'application
			returnedReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
			If Not returnedReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return returnedReadyState
			End If

			'Vérifie si une boite de dialogue est ouverte
			returnedReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
			If Not returnedReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return returnedReadyState
			End If

			'Teste commun dès le début des tps
               My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

               'Passage des parametres d'origine dans l'utilisateur et sauvegarde des parametres utilisateur d'origine
               userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

               'Taches finales 
               returnedReadyState = My.Component.PreInit.FinalTasks(Me.Resources)
               ' When FinalTasks fails, the user parameters have already been saved into
               ' userParameters, so TestComplete can still restore them.
               If Not returnedReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                   Return returnedReadyState
               End If

           Catch exp As WindowsApplicationException
               Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
               ' Exceptions already typed as WindowsApplicationException keep the error number
               ' their helper gave them. Only unexpected exceptions get AU2x8111_preinit_error.
               Throw
           Catch exp As Exception
               Dim appexcp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exp)
               appexcp.ErrorNumber = enuExceptionNumber.AU2x8111_preinit_error
               Trace.TraceError("Error : " & appexcp.ToString)
               Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
               Throw appexcp
           End Try
           Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
           ' On the Ok path the base class's PreInit decides the final state, not the checks
           ' above.
           Return MyBase.PreInit()
       End Function

#End Region

#Region "Init"

       ''' <summary>
       ''' Copies the exercise file into the working folder, opens it, maximizes the window, then
       ''' pushes the saved parameters onto the presentation. If CommonTasks is not Ok, nothing is
       ''' copied or opened.
       ''' </summary>
       Public Overrides Function Init() As AssignedUnit.ReadyState
           Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
           Dim returnedReadyState As AssignedUnit.ReadyState
           Dim file As Client.Plugin.Base.Component.FileInfos
           Try
               'Teste commun dès le début des tps
			returnedReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
			If Not returnedReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "Init")
				Return returnedReadyState
               End If

               ' A single file pair is copied. It goes from Paths.SourceFilePath to
               ' Paths(Resources), with both file names read from the resource keys
               ' File_SourceName_1 and File_DestinationName_1.
               Dim folders As New Client.Plugin.Base.Component.FolderInfos

               folders.SourceFolder = Me.Paths.SourceFilePath
               folders.DestinationFolder = Me.Paths(Me.Resources)

               file = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
               folders.FileInfosList.Add(file)

               ' The copy must finish before openFile, which opens the file under the same key
               ' File_DestinationName_1 in the destination folder.
               Client.Plugin.Base.Component.FileSystem.FileCopy(folders, False)

			'Affichage de la fenetre PowerPoint si masquée par le client
			My.Component.ApplicationManager.Application.Activate()

			'Copie / Ouverture du fichier fourni par JALRALOR 
			presentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)
               ' If openFile returns Nothing, the window is left as it is and Init still goes on.
               ' The field then stays Nothing for PreTest's GetPresentation.
               If Not presentation Is Nothing Then
                   'Activation de la fenetre
                   My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
               End If

			'Passage des paramètres nécessaires au test sur le fichier traité
			My.Component.Init.SaveParamPresentation(userParameters)

               'Taches finales 
               My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)

           Catch exp As WindowsApplicationException
               Tracehelp.FinTrace(Me.GetType.ToString, "Init")
               Throw
           Catch exp As Exception
               Dim appexcp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
               appexcp.ErrorNumber = enuExceptionNumber.AU2x8111_init_error
               Trace.TraceError("Error : " & appexcp.ToString)
               Tracehelp.FinTrace(Me.GetType.ToString, "Init")
               Throw appexcp
		Finally
			' Runs on every exit, including rethrows, and only drops the local reference.
			file = Nothing
           End Try
           Tracehelp.FinTrace(Me.GetType.ToString, "Init")
           ' On success the base class's Init supplies the returned state.
           Return MyBase.Init()
       End Function

#End Region

#Region "InitComplete"

       ''' <summary>
       ''' Prepares the view the learner starts from. It activates the thumbnails pane, selects
       ''' slides 3 and 4, switches back to normal view, and then saves through the FileSave ribbon
       ''' command. Selecting slides 3 and 4 needs at least four slides; otherwise the interop call
       ''' throws, and the error is wrapped as AU2x8111_initcomplete_error.
       ''' </summary>
       Public Overrides Function InitComplete() As AssignedUnit.ReadyState
           Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
           Try
               'Teste commun dès le début des tps
               My.Component.InitComplete.CommonTasks(presentation)

			'Activation du volet des miniatures
               Dim iNbPanes As Int32 = My.Component.ApplicationManager.Application.ActiveWindow.Panes.Count

               ' Pane indexes in the PowerPoint object model start at 1. The loop activates only
               ' the first thumbnails pane it finds; if there is none, no pane is activated and
               ' the slide selection below still runs.
               For i As Int32 = 1 To iNbPanes
                   If My.Component.ApplicationManager.Application.ActiveWindow.Panes(i).ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewThumbnails Then
                       My.Component.ApplicationManager.Application.ActiveWindow.Panes(i).Activate()
                       Exit For
                   End If
               Next

			'Place les diapositives 3 et 4 dans la zone de passage
               My.Component.ApplicationManager.Application.ActivePresentation.Slides.Range(New Object() {3, 4}).Select()

			'Passage en mode normal
			My.Component.ApplicationManager.Application.ActiveWindow.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal

			'Sauvegarde du fichier
			My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

               'Taches finales 
               Dim returnedReadyState As AssignedUnit.ReadyState
               ' FinalTasks runs only after the save. A non-Ok state from it is returned in place
               ' of the base result.
               returnedReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)

               If Not returnedReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                   Return returnedReadyState
               End If

           Catch exp As WindowsApplicationException
               Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
               Throw
           Catch exp As Exception
               ' The ErrorNumber is what tells this phase apart from Init, which uses the same
               ' message text.
               Dim appexcp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
               appexcp.ErrorNumber = enuExceptionNumber.AU2x8111_initcomplete_error
               Trace.TraceError("Error : " & appexcp.ToString)
               Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
               Throw appexcp
           End Try
           Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
           Return MyBase.InitComplete()
       End Function

#End Region

#Region "PreTest"

       ''' <summary>
       ''' Each check stops at the first non-Ok state, in this order: common tasks, window
       ''' activation without the flash window, GetPresentation, IsPresentationActive, TagOk, the
       ''' five-slide count and FinalTasks. The later checks therefore only see a presentation that
       ''' earlier steps accepted.
       ''' </summary>
       Public Overrides Function PreTest() As AssignedUnit.ReadyState
           Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
           Dim returnedReadyState As AssignedUnit.ReadyState
           Try
               'Teste communs dès le début des tps
               returnedReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
               If Not returnedReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return returnedReadyState
               End If

			'Activation de la fenetre
			My.Component.ApplicationManager.Activate(False) 'On n'active pas la fenetre flash car on le fait d'une autre manière plus loin car gestion complexe sous PA.

			'Récupération de la presentation
               returnedReadyState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
               If Not returnedReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return returnedReadyState
               End If

               'Verrification que le fichier contrôlé est la fenetre active
               returnedReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
               ' Only reached once GetPresentation has returned Ok for the presentation field.
               If Not returnedReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return returnedReadyState
               End If

               'Vérification que le fichier ne contient aucun code interdit
               returnedReadyState = My.Component.PreTest.TagOk(Me.Resources, presentation)
               If Not returnedReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return returnedReadyState
               End If

               'Vérification du nombre de diapos
               returnedReadyState = Slides111Ok(presentation, 5)
               ' Slides111Ok is called with 5 because Test reads slides 1 to 5 by index. A
               ' ShowDialogAndStartAgain state, with its message box, is passed straight back to
               ' the caller.
               If Not returnedReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return returnedReadyState
               End If

               'Taches finales 
               returnedReadyState = My.Component.PreTest.FinalTasks(Me.Resources)
               If Not returnedReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return returnedReadyState
               End If

           Catch exp As WindowsApplicationException
               Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
               Throw
           Catch exp As Exception
               Dim appexcp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exp)
               appexcp.ErrorNumber = enuExceptionNumber.AU2x8111_pretest_error
               Trace.TraceError("Error : " & appexcp.ToString)
               Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
               Throw appexcp
           End Try
           Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
           ' When every check is Ok, the base class's PreTest decides the returned state.
           Return MyBase.PreTest()
       End Function

#End Region

#Region "Test"

       ''' <summary>
       ''' Builds a new Result on every call and scores either 0 or 100. Each path that does not
       ''' throw returns Ok, so a wrong answer is reported through Score and Message, not through
       ''' the ReadyState. For example, tags JALRALOR1, 4, 3, 2, 5 on slides 1 to 5 fail the slide 2
       ''' check and give Html_Response_SRF. Tags 1, 3, 2, 4, 5 pass slide 2 but fail slide 3 and
       ''' give Html_Response_B.
       ''' </summary>
       Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
           Dim returnedReadyState As AssignedUnit.ReadyState
           Dim objTag As New Tag

           Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
           result = New Client.Plugin.Interfaces.AssignedUnit.Result
           Try
               ' Slides are indexed from 1 in the PowerPoint collection. The slide 2 check runs
               ' first, so its message wins over every later one.
               If Not objTag.CheckTag(presentation.Slides(2), "JALRALOR3") Then 'Contrôle de la diapo 2
                   result.Score = 0
                   result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                   Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                   Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If

               ' Only reached when slide 2 already carries JALRALOR3.
               If Not objTag.CheckTag(presentation.Slides(3), "JALRALOR4") Then 'Contrôle de la diapo 3
                   ' Html_Response_B is only possible when slide 2 passed but slide 3 does not
                   ' carry JALRALOR4.
                   result.Score = 0
                   result.Message = Me.Resources.GetStringValue("Html_Response_B")
                   Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                   Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If

               'Controle des tags des diapos 1, 5 et 4
               If Not objTag.CheckTag(presentation.Slides(1), "JALRALOR1") Or Not objTag.CheckTag(presentation.Slides(5), "JALRALOR5") Or Not objTag.CheckTag(presentation.Slides(4), "JALRALOR2") Then
                   ' Reached when slide 1, 5 or 4 lacks its tag. VB's Or does not short-circuit,
                   ' so all three CheckTag calls run even after one has failed. Together with the
                   ' two checks above, a full score needs the tags in the order JALRALOR1, 3, 4,
                   ' 2, 5 on slides 1 to 5.
                   result.Score = 0
                   ' Html_Response_C covers the case where slides 2 and 3 are right and any of
                   ' slides 1, 4 or 5 is wrong.
                   result.Message = Me.Resources.GetStringValue("Html_Response_C")
                   Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                   Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If

               ' The full score is only reached after all five tag checks have passed.
               result.Score = 100
               result.Message = Me.Resources.HtmlWellDone

           Catch exp As WindowsApplicationException
               Tracehelp.FinTrace(Me.GetType.ToString, "Test")
               Throw
           Catch exp As Exception
               Dim appexcp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exp)
               appexcp.ErrorNumber = enuExceptionNumber.AU2x8111_test_error
               Trace.TraceError("Error : " & appexcp.ToString)
               Tracehelp.FinTrace(Me.GetType.ToString, "Test")
               Throw appexcp
           Finally
               ' Runs on every exit from the Try, including the early returns above.
               objTag = Nothing
           End Try
           Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
           ' The trace ends with Ok whether the score is 0 or 100. The early returns trace their
           ' own response key instead.
           Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
       End Function


#End Region

#Region "TestComplete"

       ''' <summary>
       ''' Restores settings and closes files after the test. The normal order is: restore
       ''' presentation parameters, close the working file, close other files, restore application
       ''' parameters, sweep the course folders, quit for a hidden presentation, then run the final
       ''' tasks.
       ''' </summary>
       Public Overrides Function TestComplete() As AssignedUnit.ReadyState
           Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
           Dim returnedReadyState As AssignedUnit.ReadyState
           Try
               returnedReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

               If Not returnedReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' A None state from CommonTasks triggers a sweep of files left open in the
                   ' course and template folders. If that sweep fails, its state is returned
                   ' instead of the one from CommonTasks.
                   If returnedReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                       Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                       If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                           ' Application parameters are restored before both early returns in this
                           ' branch, so the user's settings are put back even when clean-up stops
                           ' here.
                           My.Component.TestComplete.RestoreParamApplication(userParameters)
                           Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                           Return readyState
                       End If
                   End If
                   'remise en état des temps d'attente etc...
                   My.Component.TestComplete.RestoreParamApplication(userParameters)
                   Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return returnedReadyState
               End If

               'remise en état des paramètres dans le fichier
               My.Component.TestComplete.RestoreParamPresentation(userParameters)

               'Fermeture du TCE 
               My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

               'fermeture des fichiers ouverts par le stagiaire
               returnedReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
               ' A non-Ok state here returns before the application parameters are restored and
               ' before the folder sweep runs.
               If Not returnedReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return returnedReadyState
               End If

               'remise en état des temps d'attente etc...
               My.Component.TestComplete.RestoreParamApplication(userParameters)

               'Test si fichiers encore ouvert dans les dossiers du cours  suite à plantage
               returnedReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
               ' The sweep runs after RestoreParamApplication. Its failure state is returned as it
               ' is, and QuitAppForHiddenPresentation and FinalTasks are skipped.
               If Not returnedReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return returnedReadyState
               End If

               'Fermeture dans le cas d'un fichier caché 
               My.Component.TestComplete.QuitAppForHiddenPresentation()

               'Taches finales 
               returnedReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
               ' FinalTasks is the last step. Its non-Ok state replaces the base result.
               If Not returnedReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return returnedReadyState
               End If

           Catch exp As WindowsApplicationException
               Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
               Throw
           Catch exp As Exception
               Dim appexcp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp)
               appexcp.ErrorNumber = enuExceptionNumber.AU2x8111_testcomplete_error
               Trace.TraceError("Error : " & appexcp.ToString)
               Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
               Throw appexcp
           Finally
               ' Clears the presentation on every exit, including exceptions. A new Init is needed
               ' before PreTest or Test can use it again.
               presentation = Nothing
           End Try
           Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
           ' On full success the base class's TestComplete supplies the returned state.
           Return MyBase.TestComplete()
       End Function

#End Region

#End Region

#Region "Méthodes privées"

       ''' <summary>
       ''' Compares the slide count of the presentation with iStartSlidesCount through
       ''' Tag.CheckPresentationSlides. If either the TooSlide or the LessSlide flag is set, it
       ''' returns ShowDialogAndStartAgain with a warning message box; otherwise it returns Ok.
       ''' </summary>
       Private Function Slides111Ok(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iStartSlidesCount As Int32) As AssignedUnit.ReadyState
           Dim objTag As New Tag
           Dim slideState As Tag.SlideState
           Dim messageBoxObj As New MessageBoxContent

           Tracehelp.DebutTrace(Me.GetType.ToString, "Slides111Ok")

           slideState = objTag.CheckPresentationSlides(presentation, iStartSlidesCount)
           Try
               ' Both flags are read, and either one alone is enough to show the dialog.
               If slideState.TooSlide Or slideState.LessSlide Then
                   'Construction de la boite de dialogue en rouge
                   messageBoxObj.Message = Me.Resources.GetStringValue("General_Message_B")
                   messageBoxObj.Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                   messageBoxObj.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                   messageBoxObj.Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                   Tracehelp.FinTrace(Me.GetType.ToString, "Slides111Ok", "ShowDialogAndStartAgain")
                   ' The message box, built from General_Message_B, the MessageBox_Title_Warning
                   ' title, an OK button and an exclamation icon, travels inside the ReadyState.
                   ' PreTest returns it unchanged to its caller.
                   Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxObj)
               End If
               Tracehelp.FinTrace(Me.GetType.ToString, "Slides111Ok", "Ok")
               Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

           Catch exp As WindowsApplicationException
               Tracehelp.FinTrace(Me.GetType.ToString, "Slides111Ok")
               Throw
           Catch exp As Exception
               ' Errors caught in this method carry AU2x8111_slides111ok_error, not the PreTest
               ' number. PreTest then rethrows them as they are, because they are already a
               ' WindowsApplicationException.
               Dim appexcp As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction Slides111Ok", exp)
               appexcp.ErrorNumber = enuExceptionNumber.AU2x8111_slides111ok_error
               Trace.TraceError("Error : " & appexcp.ToString)
               Tracehelp.FinTrace(Me.GetType.ToString, "Slides111Ok")
               Throw appexcp
           End Try
       End Function

#End Region

   End Class
