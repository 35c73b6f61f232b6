Imports System.Web.HttpUtility
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports System.Runtime.InteropServices

Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Interop
Imports System.Windows.Automation


''' <summary>
''' Cette UA est une AssignedUnit de consolidation autonome.
''' Le candidat doit appliquer des effets d'animation aux objets JALRALOR1 et JALRALOR2.
''' Le texte de l'objet JALRALOR2 doit être animé par niveau.
'''
''' Test
''' - l'objet JALRALOR1 doit avoir un seul effet d'animation
''' - l'objet JALRALOR2 doit avoir quatre effets d'animation
''' - le texte de l'objet JALRALOR2 doit être animé par niveau jusqu'au niveau le plus bas
''' - l'objet JALRALOR2 ne doit pas avoir de délai avant l'enchaînement automatique
''' - aucun effet ne doit masquer l'objet après l'animation
''' </summary>
Friend Class AU2x6518
    Inherits AssignedUnitModel

#Region "Enumérations"

    ''' <summary>
    ''' There is one error number per phase, 22493008 to 22493013. Each phase sets its number on the
    ''' exceptions it wraps, so a logged number identifies the failing phase.
    ''' </summary>
    Friend Enum enuExceptionNumber
		''' <summary>
		''' Une erreur est survenue durant la phase de pré - initialisation de la classe : AU2x6518
		''' </summary>
		AU2x6518_PreInit_Error = 22493008
		''' <summary>
		''' Une erreur est survenue durant la phase d'initialisation de la classe : AU2x6518
		''' </summary>
		AU2x6518_Init_Error = 22493009
		''' <summary>
		''' Une erreur est survenue durant la phase initcomplete de la classe : AU2x6518
		''' </summary>
		AU2x6518_InitComplete_Error = 22493010
		''' <summary>
		''' Une erreur est survenue durant la phase du pre-test de la classe : AU2x6518
		''' </summary>
		AU2x6518_PreTest_Error = 22493011
		''' <summary>
		''' Une erreur est survenue durant la phase de test de la classe : AU2x6518
		''' </summary>
		AU2x6518_Test_Error = 22493012
		''' <summary>
		''' Une erreur est survenue durant la phase testcomplete de la classe : AU2x6518
		''' </summary>
		AU2x6518_TestComplete_Error = 22493013

	End Enum

#End Region

#Region "Propriétés"

	Private userParameters As Tools.UserParameters
	Private shapeStateJALRALOR1 As Tools.Tag.ShapeState
	Private shapeStateJALRALOR2 As Tools.Tag.ShapeState

	' Objets à manipuler pour le candidat
	Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

	Private tabAnimation As AutomationElement = Nothing
	Private isInitialViewModified As Boolean = False
	Private isAnimationPaneVisible As Boolean = False
	Private isTabAnimationSelected As Boolean = False

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property

	''' <summary>
	''' Chemins d'accès. Ils sont fournis par l'assigned unit manager.
	''' </summary>
	Protected Shadows Property Paths() As [Component].Paths
		Get
			' This shadows the base property with the component's Paths type. The value is stored
			' in the base field pioPaths, so both views share one instance.
			Return CType(pioPaths, [Component].Paths)
		End Get
		Set(ByVal value As [Component].Paths)
			pioPaths = value
		End Set
	End Property

#End Region

#Region "Méthodes protégées"

	''' <summary>
	''' Phase de pré-initialisation.
	''' </summary>
	''' <returns>Une ReadyState. Si readystate n'est pas ready, les autres UA ne sont pas initialisées et l'exercice n'est pas lancé.</returns>
	''' <remarks>
	''' Vérifie
	''' - que l'application n'est pas lancée
	''' - que la boîte de dialogue des dossiers source n'est pas affichée (unité de type client/serveur uniquement)
	''' </remarks>
	Public Overrides Function PreInit() As ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

			Dim readyState As ReadyState
			readyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
			If (readyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return readyState
			End If

			readyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
			If (readyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return readyState
			End If

			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources, Paths, Nothing)

			' The user's application settings are captured here, before the exercise changes
			' anything. TestComplete restores them on both of its exit paths.
			Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

			' Finalisation de la pré-initialisation
			readyState = My.Component.PreInit.FinalTasks(Me.Resources)
			If (readyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return readyState
			End If

		Catch ex As Common.Exceptions.WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw

		Catch ex As Exception
			Dim wApplicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			wApplicationException.ErrorNumber = enuExceptionNumber.AU2x6518_PreInit_Error
			Trace.TraceError("Error : " & wApplicationException.ToString())
			Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw wApplicationException
		End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

		' Initialisation du state
		Return MyBase.PreInit()

	End Function

	''' <summary>
	''' Phase d'initialisation.
	''' </summary>
	''' <returns>Une ReadyState. Si readystate n'est pas ready, les autres UA ne sont pas initialisées et l'exercice n'est pas lancé.</returns>
	''' <remarks>
	''' Copie et ouverture de la présentation PowerPoint
	''' </remarks>
	Public Overrides Function Init() As ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim infosSrc As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim infosFile As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos = Nothing

		Try

			' Phases d'initialisation standards

            Dim readyState As ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
			If (readyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "Init")
				Return readyState
			End If

			' Copie des supports dans le répertoire de travail

            infosSrc = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            infosSrc.SourceFolder = Paths.SourceFilePath
            infosSrc.DestinationFolder = Paths(Me.Resources)

            infosFile = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            infosSrc.FileInfosList.Add(infosFile)

			' This copies the source exercise file into the working folder under its destination
			' name. The Open call below uses that destination name.
			TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(infosSrc, False)

			' Ouvre la présentation
			My.Component.ApplicationManager.Application.Activate()
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Me.Resources, Resources.GetStringValue("File_DestinationName_1")))

			' Active la fenêtre de la présentation
			If (presentation IsNot Nothing) Then
				' The window is maximized only when Open returned a presentation.
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
			End If

			My.Component.Init.SaveParamPresentation(userParameters)

			' Phases d'initialisation standards
			My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)

		Catch ex As Common.Exceptions.WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "Init")
			Throw

		Catch ex As Exception
			Dim wApplicationException As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
			wApplicationException.ErrorNumber = enuExceptionNumber.AU2x6518_Init_Error
			Trace.TraceError(String.Concat("Error : ", wApplicationException.ToString()))
			Tracehelp.FinTrace(Me.GetType.ToString, "Init")
			Throw wApplicationException

		Finally
            infosSrc = Nothing
            infosFile = Nothing
		End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
	End Function

	''' <summary>
	''' Phase post-initialisation.
	''' </summary>
	''' <returns>Une ReadyState. Si readystate n'est pas ready, les autres UA ne sont pas initialisées et l'exercice n'est pas lancé.</returns>
	''' <remarks>
	''' Activation de la diapositive, marquage des objets et enregistrement de la présentation
	''' </remarks>
	Public Overrides Function InitComplete() As ReadyState

		Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

		Try

			My.Component.InitComplete.CommonTasks(presentation)

			' Active la diapositive
			My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)

			' Tag les shape présents sur la diapositives actives
			My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)

			' Utile pour sauvegarder les paramètres
            userParameters.NumberParagraph = My.Component.ApplicationManager.Application.ActivePresentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs.Count

			' Enregistre la présentation pour ne pas avoir "Enregistrer les modifications ... ?" si
			' l'utilisateur ferme l'application sans le faire
			My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

			' Finalise l'InitComplete
			Dim readyState As ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
			If (readyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
				Return readyState
			End If

		Catch ex As Common.Exceptions.WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw

		Catch ex As Exception
			Dim wApplicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			wApplicationException.ErrorNumber = enuExceptionNumber.AU2x6518_InitComplete_Error
			Trace.TraceError("Error : " & wApplicationException.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw wApplicationException
		End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

		' Initialisation du state
		Return MyBase.InitComplete

	End Function

	''' <summary>
	''' Phase de pré-test.
	''' </summary>
	''' <returns>Une ReadyState. Si readystate n'est pas ready, les autres UA ne sont pas initialisées et l'exercice n'est pas lancé.</returns>
	''' <remarks>
	''' Vérifie
	''' - que l'application est lancée et activée
	''' - que la présentation est active
	''' - que les différents tags sont présents
	''' </remarks>
	Public Overrides Function PreTest() As ReadyState
		Dim HasNumberAnimationsVisible As Boolean = True
		Dim isOK As Boolean = False

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

		Try

			Dim readystate As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
			If (readystate.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return readystate
			End If

            ' Affiche l'application
            My.Component.ApplicationManager.Activate(False)

			' - que la présentation est active
			readystate = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))

			If (readystate.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return readystate
			End If

			' The values of tabAnimation, isAnimationPaneVisible and isTabAnimationSelected passed
			' here are the ones the Finally blocks of PreTest and Test use to put the view back.
			' isInitialViewModified is set only when this call returns True, and without it no
			' restore happens.
			HasNumberAnimationsVisible = My.Component.PreTest.HasNumberAnimationsVisible(Me.Resources, presentation, tabAnimation, isAnimationPaneVisible, isTabAnimationSelected)
			If HasNumberAnimationsVisible Then
				' Indique que la configuration visuelle initale de l'appli a été modifiée automatiquement
				isInitialViewModified = True
			End If

			readystate = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
			If (readystate.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return readystate
			End If

			' - que les différents tags sont présents
			readystate = My.Component.PreTest.TagOk(Me.Resources, presentation)
			If (readystate.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return readystate
			End If

			' Nombre de Diapositives
			readystate = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 8)
			If (readystate.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return readystate
			End If

			' - que les différents tags sont présents
			readystate = My.Component.PreTest.TagShapeOk(Me.Resources, presentation, 2, "JALRALOR1", shapeStateJALRALOR1, False)

			If (readystate.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return readystate
			End If

			' The ShapeIndex of shapeStateJALRALOR2 is used after this call to find JALRALOR2 on
			' slide 2, both here and throughout Test.
			readystate = My.Component.PreTest.TagShapeOk(Me.Resources, presentation, 2, "JALRALOR2", shapeStateJALRALOR2, False)

			If (readystate.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return readystate
			End If

			' Le zone de texte contient le nombre prescrit de paragraphes ?
			readystate = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, presentation, 2, shapeStateJALRALOR2.ShapeIndex, userParameters.NumberParagraph)
			If (readystate.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return readystate
			End If

			readystate = My.Component.PreTest.AnimationVisibleOk(Me.Resources, presentation)
			If (readystate.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return readystate
			End If

			' Finalisation du pré-test
			readystate = My.Component.PreTest.FinalTasks(Me.Resources)
			If (readystate.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return readystate
			End If

			isOK = True

		Catch ex As Common.Exceptions.WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw

		Catch ex As Exception
			Dim wApplicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			wApplicationException.ErrorNumber = enuExceptionNumber.AU2x6518_PreTest_Error
			Trace.TraceError("Error : " & wApplicationException.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw wApplicationException

		Finally
			'rétablissement état initial UI
			If ((isOK = False) And (isInitialViewModified = True)) Then
				If (isTabAnimationSelected) Then
					CType(tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern), SelectionItemPattern).Select()
				End If
				My.Component.ApplicationManager.Application.CommandBars.Item("Custom Animation").Visible = isAnimationPaneVisible
			End If
		End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

		' Initialisation du state
		Return MyBase.PreTest()

	End Function

    ''' <summary>
    ''' Phase de test (recherche des animations).
    ''' </summary>
    ''' <returns>Une ReadyState. Si readystate n'est pas ready, les autres UA ne sont pas initialisées et l'exercice n'est pas lancé.</returns>
    ''' <remarks>
    ''' Recherche des animations par rapport aux objectifs de l'exercice
    ''' </remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim isAfterEffectValid As Boolean = False
        Dim compteur1 As Integer = 0
        Dim compteur2 As Integer = 0
        Dim index As Integer = 0
        Dim maxLevel As Integer = 0
        Dim level As Integer = 0

		' Traces
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

		' Initialise le résultat
		result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try

			' Recherche des effets de chaque objet et d'un effet de masquage après l'animation sur la diapositive
			For index = 1 To presentation.Slides(2).TimeLine.MainSequence.Count

                If (presentation.Slides(2).TimeLine.MainSequence.Item(index).Shape.Tags("Identite") = "JALRALOR1") Then
                    compteur1 = compteur1 + 1
                End If
                If (presentation.Slides(2).TimeLine.MainSequence.Item(index).Shape.Tags("Identite") = "JALRALOR2") Then
                    compteur2 = compteur2 + 1
                End If

                ' This flag is set when any effect on slide 2 hides its shape after the animation,
                ' whichever shape it belongs to. A single such effect anywhere leads to response
                ' E, unless an earlier check has already failed.
                If (presentation.Slides(2).TimeLine.MainSequence.Item(index).EffectInformation.AfterEffect = Microsoft.Office.Interop.PowerPoint.MsoAnimAfterEffect.msoAnimAfterEffectHide) Then
                    isAfterEffectValid = True
                End If

            Next

			' Both counts must match exactly. For example, five effects on JALRALOR2 give response
			' B even if the text levels are right. Effects on shapes without either mark count for
			' neither object. Because B is tested first, it takes priority over every later
			' message.
			If ((compteur1 <> 1) Or (compteur2 <> 4)) Then
				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
			End If

            ' maxLevel starts from the first paragraph, so the text frame needs at least one
            ' paragraph. PreTest has already compared JALRALOR2's paragraph count with the count
            ' saved at InitComplete.
            maxLevel = presentation.Slides(2).Shapes(shapeStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs(1).IndentLevel
            For index = 1 To presentation.Slides(2).Shapes(shapeStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs.Count
                level = presentation.Slides(2).Shapes(shapeStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs(index).IndentLevel
                If (level > maxLevel) Then
                    maxLevel = level
                End If
            Next

            ' Le texte n'est pas animé jusqu'au niveau le plus bas ou il est animé par tous les niveaux
            If (presentation.Slides(2).Shapes(shapeStateJALRALOR2.ShapeIndex).AnimationSettings.TextLevelEffect < maxLevel Or presentation.Slides(2).Shapes(shapeStateJALRALOR2.ShapeIndex).AnimationSettings.TextLevelEffect = Microsoft.Office.Interop.PowerPoint.PpTextLevelEffect.ppAnimateByAllLevels) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Le candidat n'a pas fait une construction par niveau
            If (presentation.Slides(2).Shapes(shapeStateJALRALOR2.ShapeIndex).AnimationSettings.TextLevelEffect > maxLevel) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Any nonzero delay on JALRALOR2 fails, even if every earlier check passed.
            If (presentation.Slides(2).Shapes(shapeStateJALRALOR2.ShapeIndex).AnimationSettings.AdvanceTime <> 0) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

			If (isAfterEffectValid) Then
				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

			result.Score = 100
			result.Message = Me.Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim wApplicationException As Common.Exceptions.WindowsApplicationException

            wApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)

            wApplicationException.ErrorNumber = enuExceptionNumber.AU2x6518_Test_Error

            Trace.TraceError("Error : " & wApplicationException.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString, "Test")

            Throw wApplicationException

		Finally
			'rétablissement état initial UI
			If (isInitialViewModified = True) Then
				If (isTabAnimationSelected) Then
					CType(tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern), SelectionItemPattern).Select()
				End If
				My.Component.ApplicationManager.Application.CommandBars.Item("Custom Animation").Visible = isAnimationPaneVisible
			End If
		End Try

        ' Trace
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

	''' <summary>
	''' Phase de testcomplete.
	''' </summary>
	''' <returns>Une ReadyState. Si readystate n'est pas ready, les autres UA ne sont pas initialisées et l'exercice n'est pas lancé.</returns>
	''' <remarks>
	''' Phase post-test.
	''' Action :
	''' - restaure l'environnement de travail.
	''' </remarks>
	Public Overrides Function TestComplete() As ReadyState
		' Traces
		Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

		Try

			Dim readyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
			If (readyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				' When CommonTasks reports Initializing, the working files are closed before the
				' user's application settings are restored. The method then returns CommonTasks'
				' state without going through the normal cleanup below.
				If (readyState.ReadyState = ReadyState.EnuReadyState.None) Then
					Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Paths.TemplateFolder(Resources), Resources)
					If (closeState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
						My.Component.TestComplete.RestoreParamApplication(userParameters)
						Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
						Return closeState
					End If
				End If

				My.Component.TestComplete.RestoreParamApplication(userParameters)

				Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return readyState
			End If

			' The presentation settings are restored while the working file is still open.
			' CloseWorkingFile runs only after this.
			My.Component.TestComplete.RestoreParamPresentation(userParameters)

			' Fermeture du fichier créer à partir du template
			My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

			readyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
			If (readyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return readyState
			End If

			' Restaure les paramètres de l'application
			My.Component.TestComplete.RestoreParamApplication(userParameters)

			' Suppression des fichiers créés lors de l'exercice pendant la phase d'initialisation
			readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Paths.TemplateFolder(Resources), Me.Resources)
			If (readyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return readyState
			End If

			' This runs only after the working folders have been cleaned. If any earlier step
			' returns a non-Ready state, it is skipped.
			My.Component.TestComplete.QuitAppForHiddenPresentation()

			' Finalisation du testcomplete
			readyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
			If (readyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return readyState
			End If

		Catch ex As Common.Exceptions.WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw

		Catch ex As Exception
			Dim wApplicationException As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
			wApplicationException.ErrorNumber = enuExceptionNumber.AU2x6518_TestComplete_Error
			Trace.TraceError(String.Concat("Error : ", wApplicationException.ToString))
			Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw wApplicationException

		Finally
			' These references are cleared even when cleanup fails, so a later run of this unit
			' does not reuse this run's presentation or shape states.
			presentation = Nothing
			' On libère la mémoire associée à la structure du Tag

			shapeStateJALRALOR1 = Nothing
			shapeStateJALRALOR2 = Nothing
		End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

		' Initialisation du state
		Return MyBase.TestComplete

	End Function

#End Region

End Class
