Imports System
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports System.Resources
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports word = Microsoft.Office.Interop.Word

''' <summary>
''' Traitement de l'unité habillage 3x8609
''' </summary>
''' <remarks>Traitements spécifiques réalisés</remarks>
Partial Friend Class AU3x8609
	Inherits AssignedUnitModel

	''' <summary>
	''' Filled at the end of PreInit and read again by Init and TestComplete. It stays Nothing if
	''' PreInit exits early or fails before SaveUserParameters.
	''' </summary>
	Private userParameters As Tools.UserParameters
	''' <summary>
	''' Set by Init when the working copy is opened. PreTest then checks this same instance. It
	''' stays Nothing if Init failed before the Open call.
	''' </summary>
	Private document As Microsoft.Office.Interop.Word.Document = Nothing

#Region " Enumerations "

	''' <summary>Objets surveillant les erreurs spécifiquement générées par Others.dll</summary>
	Private Enum enuExceptionNumber

		''' <summary>Erreur de preinit</summary>
		AU3x8609_PreInit_Error = 74521869

		''' <summary>Erreur de init</summary>
		AU3x8609_Init_Error = 74521870

		''' <summary>Erreur de initComplete</summary>
		AU3x8609_InitComplete_Error = 74521871

		''' <summary>Erreur de pretest</summary>
		AU3x8609_PreTest_Error = 74521872

		''' <summary>Erreur de test</summary>
		AU3x8609_Test_Error = 74521873

		''' <summary>Erreur de testcomplete</summary>
		AU3x8609_TestComplete_Error = 74521874

		''' <summary>Erreur de isPreTest609Ok</summary>
		AU3x8609_isPreTest609Ok_Error = 74521875

		''' <summary>Erreur de isCorrectDistance</summary>
		AU3x8609_isCorrectDistance_Error = 74521876
	End Enum

#End Region 'Enumerations

#Region " Propriétés d'instance "

	Public Overrides ReadOnly Property Guid() As Guid
		Get
		End Get
	End Property

	''' <summary>Propriété pour la classe component chemin</summary>
	Protected Overloads Property Paths() As Component.Paths

		Get
			' The value is stored in the base class field, so the base class and this class share
			' one Paths instance.
			Return CType(pioPaths, Component.Paths)
		End Get
		Set(ByVal value As Component.Paths)
			pioPaths = value
		End Set

	End Property

#End Region 'Propriétés d'instance

#Region " Méthodes d'instance "
#Region " Constructeurs D'AU "

#End Region 'Constructeurs D'AU

#Region " Méthodes D'AU "

	''' <summary>Méthode PreInit</summary>
	''' <returns>ReadyState</returns>
	''' <remarks>Traitements spécifiques réalisés</remarks>
	Public Overrides Function PreInit() As AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

		Try

			' On success PreInit returns the base implementation's state, not this variable.
			Dim reponse As AssignedUnit.ReadyState

			'Contrôles avant l'exécution de l'UO
			'=========================================
			'Pour contrôles génériques (Cf. : Component.PreInit )
			'La variable Resources est définie dans la classe mère (plugin)
			'=========================================
			reponse = My.Component.PreInit.IsValidApplication(resources)

			If reponse.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				'Sortie anticipée 
				'Sortie avant la fin traçée
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
				' The folder is not emptied and no file is copied when the application check
				' fails. The caller gets the check's own ReadyState, not the base one.
				Return reponse
			End If

			'Suppression du contenu du répertoire de traitement Jalralor
			'==========================================================
			'=========================================
			'Pour la suppression de fichiers (Cf. : Component.Fso)
			'La variable Resources est définie dans la classe mère (plugin)
			'=========================================

			FileSystem.EmptyTheFolder(Paths(resources, False))

			'Tâches communes au traitement
			'inclut la copie du fichier dans le répertoire de travail
			'===========================

			My.Component.PreInit.CommonTasks(resources.ApplicationProcessName, resources, Nothing)

			'Sauvegarde des parammètres de travail utilisateur
			'==========================================================
			'=========================================
			'Pour la sauvegarde de paramètres utilisateurs (Cf. : Component.Instance.PreInit)
			' Récupère les paramètres
			' Mets en forme les paramètres voulus
			' Affecte les paramètres mis en forme
			'La variable Resources est définie dans la classe mère (plugin)
			'=========================================

			userParameters = My.Component.PreInit.SaveUserParameters(resources)

		Catch ex As WindowsApplicationException
			'Traitement des exceptions trappées par le composant Process pour remonter jusqu'au serveur
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
			' A WindowsApplicationException is rethrown as is, keeping its original ErrorNumber
			' and stack. Only other exceptions get wrapped with this phase's number. The same
			' pattern is used in every phase below.
			Throw
		Catch ex As Exception
			' The original exception is kept as the inner exception, so the underlying cause is
			' not lost when the wrapper goes to the server.
			Dim objWindowsApplicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString()), ex)
			objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8609_PreInit_Error
			Trace.TraceError(String.Concat("Error : ", objWindowsApplicationException.ToString()))
			' Every exit path, including errors and early returns, calls FinTrace so each
			' DebutTrace has a matching end trace.
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit") ' remarque création des traces car ce n'est pas une traitement de la base d'UO sur cd installé. La ligne de trace écrase les traces du reste du code.
			Throw objWindowsApplicationException
		End Try

		'Sortie
		'========
		TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

		'La valeur par défaut de la fonction du composant cible est retournée par défaut
		Return MyBase.PreInit()

	End Function

	''' <summary>Méthode Init</summary>
	''' <returns>ReadyState</returns>
	''' <remarks>Traitements spécifiques réalisés</remarks>
	Public Overrides Function Init() As AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

		' Declared outside the Try so the Finally block can clear it on both the success and the
		' error path.
		Dim fileInfo As FileInfos

		Try

			'Ouverture de l'article dans le répertoire de traitement
			'==========================================================

			'Pour un article Incorrect
			Dim sourceFolder As New FolderInfos() With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(resources)}
			fileInfo = New FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
			sourceFolder.FileInfosList.Add(fileInfo)
			FileSystem.FileCopy(sourceFolder)

			' The copy made just above is opened, not the source file. The key
			' "File_DestinationName_1" must match the one PreTest uses to find the working file.
			Me.document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(resources, resources.GetStringValue("File_DestinationName_1")))
			' InitComplete works on ActiveWindow and ActiveDocument, so the working copy has to be
			' the active document at this point.
			Me.document.Activate()


			'Les tâches de cette situation
			'==================================================
			'===========================
			'Gère l'affichage dans Word
			'===========================

			My.Component.Init.ManageInitialView(Paths)

			'Sauvegarde des préférences utilisateur utiles
			'==============================================================
			'=========================================
			'Pour la sauvegarde de paramétres utilisateur (Cf. : Component.Instance.Init)
			' Récupère les paramètres
			' Mets en forme les paramètres voulus
			' Affecte les paramètres mis en forme
			'La variable Resources est définie dans la classe mère (plugin)
			'=========================================

			My.Component.Init.SaveParamDocument(userParameters)

			'Tâches communes au processus Init
			'===========================

			My.Component.Init.FinalTasks(resources, Paths)

		Catch ex As WindowsApplicationException
			'Traitement des exceptions trappées par le composant Process pour remonter jusqu'au serveur
			TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
			Throw
		Catch ex As Exception
			Dim objWindowsApplicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), ex)
			objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8609_Init_Error
			Trace.TraceError(String.Concat("Error : ", objWindowsApplicationException.ToString()))
			TraceHelp.FinTrace(Me.GetType.ToString(), "Init") ' remarque création des traces car ce n'est pas une traitement de la base d'UO sur cd installé. La ligne de trace écrase les traces du reste du code.
			Throw objWindowsApplicationException
		Finally
			fileInfo = Nothing
		End Try

		'Sortie
		'========
		TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

		'La valeur par défaut de la fonction du composant cible est retournée par défaut
		Return MyBase.Init()

	End Function

	''' <summary>Méthode InitComplete</summary>
	''' <returns>ReadyState</returns>
	''' <remarks>Traitements spécifiques réalisés</remarks>
	Public Overrides Function InitComplete() As AssignedUnit.ReadyState

		Dim objWindow As Microsoft.Office.Interop.Word.Window

		TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

		Try

			' This relies on Init having activated the working copy. Otherwise the view and
			' proofing settings below apply to whichever document is active.
			objWindow = My.Component.ApplicationManager.Application.ActiveWindow

			'Affichage en haut des pages
			objWindow.SmallScroll(4)

			'Place l'affichage dans la fenêtre
			My.Component.ApplicationManager.Application.ActiveWindow.View.ShowPicturePlaceHolders = False

			'Pas de soulignent bleu + rouge
			My.Component.ApplicationManager.Application.ActiveDocument.ShowSpellingErrors = False
			My.Component.ApplicationManager.Application.ActiveDocument.ShowGrammaticalErrors = False

		Catch ex As WindowsApplicationException
			'Traitement des exceptions trappées par le composant Process pour remonter jusqu'au serveur
			TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
			Throw
		Catch ex As Exception
			Dim objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
			objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8609_InitComplete_Error
			Trace.TraceError("Error : " + objWindowsApplicationException.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete") ' remarque création des traces car ce n'est pas une traitement de la base d'UO sur cd installé. La ligne de trace écrase les traces du reste du code.
			Throw objWindowsApplicationException
		End Try

		'Sortie
		'========
		TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

		'La valeur par défaut de la fonction du composant cible est retournée par défaut
		Return MyBase.InitComplete()

	End Function

	''' <summary>Méthode PreTest</summary>
	''' <returns>ReadyState</returns>
	''' <remarks>Traitements spécifiques réalisés</remarks>
	Public Overrides Function PreTest() As AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

		Try

			Dim reponse As ReadyState

			'Contrôles Avant Tests de l'UO
			'=========================================
			'Pour contrôles génériques (Cf. : Component.Test.PreInit_TestCommonTasks )
			'La variable Resources est définie dans la classe mère (plugin)
			'=========================================

			reponse = My.Component.PreTest.CommonTasks(resources, False)

			If reponse.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				'Sortie anticipée 
				'Sortie avant la fin traçée
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				' The checks run in a fixed order, and the first non-Ready response is returned as
				' it is. The later checks use the document and the active window, so Word must be
				' activated and the document found first.
				Return reponse
			End If

			'Active l'application Word
			'==========================================================
			My.Component.ApplicationManager.Activate()


			'Retourne le type article et l'objet
			'=========================================
			'Pour retourner le document Word actif (Cf. : Component.PreTest.Pretest_isCTDocumentActive)
			' Vérifie que le document active Word est de type article
			' Récupére le document actif
			'La variable Resources est définie dans la classe mère (plugin)
			'=========================================

			reponse = My.Component.PreTest.GetDocument(resources, document, Paths.WorkingFile(resources, resources.GetStringValue("File_DestinationName_1")), Paths)

			' The working file path here is built from the same resource key as in Init. If the
			' two keys differ, the document is not recognised.
			If reponse.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				'Sortie anticipée 
				'Sortie avant la fin traçée
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return reponse
			End If

			'Controle qu'il y a bien un document et active.
			'=========================================
			'Pour contrôler que le document est actif
			' Evalue la variable Microsoft.Office.Interop.Word.Document.Name
			' Si le document est pas actif sort du programme avec un message utilisateur
			'La variable Resources est définie dans la classe mère (plugin)
			'=========================================

			reponse = My.Component.PreTest.IsDocumentActive(resources, document)

			If reponse.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				'Sortie anticipée 
				'Sortie avant la fin traçée
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return reponse
			End If

			'Affiche en mode lecture
			'=========================================
			'Pour passer en mode lecture (Cf. : Component.Pretest.Pretest_ViewIncorrect)
			'=========================================
			reponse = My.Component.PreTest.ViewIncorrect(resources)

			If reponse.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				'Sortie anticipée 
				'Sortie avant la fin traçée
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return reponse
			End If

			'Controle et sélection du signet
			'========================================
			'Controle de la présence des signets s01, e01
			'La variable Resources est définie dans la classe mère (plugin)
			'=========================================

			reponse = My.Component.PreTest.BookmarkExists(resources, document, New String() {"e01", "s01"})

			' Both bookmarks "e01" and "s01" are required. The figure check below runs only once
			' they exist.
			If reponse.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				'Sortie anticipée 
				'Sortie avant la fin traçée
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return reponse
			End If

			'Controle de la figure JALRALOR 
			'=========================================

			reponse = isPreTest609Ok(document)

			If reponse.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				'Sortie anticipée 
				'Sortie avant la fin traçée
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return reponse
			End If

		Catch ex As WindowsApplicationException
			'Traitement des exceptions trappées par le composant Process pour remonter jusqu'au serveur
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
			Throw
		Catch ex As Exception
			Dim objWindowsApplicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString()), ex)
			objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8609_PreTest_Error
			Trace.TraceError(String.Concat("Error : ", objWindowsApplicationException.ToString()))
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest") ' remarque création des traces car ce n'est pas une traitement de la base d'UO sur cd installé. La ligne de trace écrase les traces du reste du code.
			Throw objWindowsApplicationException
		End Try

		'Sortie
		'========
		TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

		'La valeur par défaut de la fonction du composant cible est retournée par défaut
		Return MyBase.PreTest()

	End Function


#Region " Private area "

	''' <summary>Fonction pour vérifier la distance entre le texte et le graphique</summary>
	''' <remarks>Traitements spécifiques réalisés</remarks>
	Private Function isCorrectDistance(ByVal shape As Microsoft.Office.Interop.Word.Shape) As Boolean

		Dim DistanceRef As Single = 0

		TraceHelp.DebutTrace(Me.GetType.ToString(), "isCorrectDistance")

		Try

			' The reference value depends on the unit set in Word's options: 14.2 when centimeters
			' are selected, 14.4 for any other unit.
			If My.Component.ApplicationManager.Application.Options.MeasurementUnit = Microsoft.Office.Interop.Word.WdMeasurementUnits.wdCentimeters Then
				DistanceRef = Convert.ToSingle(14.2)
			Else
				DistanceRef = Convert.ToSingle(14.4)
			End If

			If shape Is Nothing = False Then
				' Equality is exact, with no tolerance, so the wrap distance must match the
				' reference value as Word reports it. A missing shape returns False rather than
				' throwing.
				If shape.WrapFormat.DistanceRight = DistanceRef Then

					TraceHelp.FinTrace(Me.GetType.ToString(), "isCorrectDistance", "True")
					Return True
				End If
			End If
			TraceHelp.FinTrace(Me.GetType.ToString(), "isCorrectDistance", "False")
			Return False

		Catch ex As WindowsApplicationException
			' Cela permet de tracer l'erreur la première fois qu'elle est levée. Inutile de tracer l'exception 
			' à chaque niveau du code par lequel elle remonte.
			TraceHelp.FinTrace(Me.GetType.ToString(), "isCorrectDistance")
			Throw
		Catch ex As Exception
			Dim objWindowsApplicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la vérification de la distance de l'habillage par rapport au texte"), ex)
			objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8609_isCorrectDistance_Error
			Trace.TraceError("Error : " & objWindowsApplicationException.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString(), "isCorrectDistance")
			Throw objWindowsApplicationException
		End Try

	End Function

#End Region 'Private area

#Region " Test_* "

	''' <summary>Méthode TestComplete</summary>
	''' <returns>ReadyState</returns>
	''' <remarks>Traitements spécifiques réalisés</remarks>
	Public Overrides Function TestComplete() As AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

		Try

			Dim reponse As ReadyState

			'Dans tous les cas, les tâches dans la méthode "TestComplete" dans le composant "Test" sont exécutées
			'=========================================
			'Pour les tâches communes (Cf. : Component.Instance.TestComplete)
			'La variable Resources est définie dans la classe mère (plugin)
			'=========================================

			reponse = My.Component.TestComplete.CommonTasks(resources, False)

			If reponse.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				If reponse.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

					'=========================================
					'Pour la sauvegarde de la position de la fenêtre (Cf. : Component.Instance.TestComplete)
					'La variable Resources est définie dans la classe mère (plugin)
					'=========================================

					Dim reponseClose As ReadyState

					' On FalseStop the files in the working folders are still closed, so Word does
					' not keep them open. If closing fails, its response replaces the FalseStop
					' one. Any other non-Ready state returns without closing anything.
					reponseClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(resources), Paths(resources, False), resources)

					If reponseClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
						TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
						Return reponseClose
					End If
				End If

				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return reponse
			End If

			'Remet le modèle "Normal" par défaut
			'=========================================

			My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

			'Dans le cas ou il considéré OK
			'=========================================
			'Pour Fermeture du fichier Word (Cf. : Component.Instance.TestComplete)
			'La variable Resources est définie dans la classe mère (plugin)
			'=========================================

			My.Component.TestComplete.CloseWorkingFile(resources, 1)

			reponse = My.Component.TestComplete.CloseOtherFiles(resources)

			If reponse.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return reponse
			End If

			'Restaure les propriétés modifiées de l'application Word
			'=========================================
			'Pour la restauration des paramètres utilisateur (Cf. : Component.Instance.TestComplete)
			'La variable Resources est définie dans la classe mère (plugin)
			'=========================================

			My.Component.TestComplete.RestoreUserParameters(userParameters)
			'Ferme l'article dans "_Correct"
			'=========================================
			'=========================================
			'Pour déplacement de fichier (Cf. : Component.Fso)
			'La variable Resources est définie dans la classe mère (plugin)
			'=========================================

			reponse = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(resources), Paths(resources, False), resources)

			If reponse.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return reponse
			End If

			'Libère la mémoire des objets
			'========================================
			'=========================================
			'Pour la libération des objets (Cf. : Component.Instance.TestComplete
			'La variable Resources est définie dans la classe mère (plugin)
			'=========================================

			reponse = My.Component.TestComplete.FinalTasks(resources)

			If reponse.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				'Sortie anticipée 
				'Sortie avant la fin traçée
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return reponse
			End If

		Catch ex As WindowsApplicationException
			'Traitement des exceptions trappées par le composant Process pour remonter jusqu'au serveur
			TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
			Throw
		Catch ex As Exception
			Dim objWindowsApplicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString()), ex)
			objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8609_TestComplete_Error
			Trace.TraceError(String.Concat("Error : ", objWindowsApplicationException.ToString()))
			TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
			Throw objWindowsApplicationException
		End Try

		'Sortie
		'========
		TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

		'La valeur par défaut de la fonction du composant cible est retournée par défaut
		Return MyBase.TestComplete()

	End Function

#End Region 'Test_*

#End Region 'Méthodes D'AU

#End Region '"Méthodes d'instance "

End Class
