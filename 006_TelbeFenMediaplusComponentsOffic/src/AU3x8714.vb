#Region "Imports"


Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Word

#End Region

''' <summary>
''' Niveau 1 - L’unité assignée AU3x8714 contient l’exercice 3x8714 pour office 2016, Word et Insérer un champ
''' </summary>
''' <remarks></remarks>
Friend Class AU3x8714
	Inherits AssignedUnitModel

#Region "Enums"

	''' <summary>
	''' Each phase has its own error number, so a logged WindowsApplicationException shows which
	''' phase failed.
	''' </summary>
	Private Enum enuExceptionNumber
		AU3x8714_PreInit_Error = 74521995
		AU3x8714_Init_Error = 74521996
		AU3x8714_InitComplete_Error = 74521997
		AU3x8714_PreTest_Error = 74521998
		AU3x8714_Test_Error = 74521999
		AU3x8714_TestComplete_Error = 74522000
		AU3x8714_TestTables_Error = 74522001
	End Enum

#End Region

#Region "Fields"

	Dim userParameters As Tools.UserParameters
	Dim document As Document = Nothing

#End Region

#Region "Properties"

	Public Overrides ReadOnly Property Guid As System.Guid
		Get

		End Get
	End Property

	Protected Shadows Property Paths() As Component.Paths
		Get
			' DirectCast throws if the base paths object is not a Component.Paths.
			Return DirectCast(MyBase.pioPaths, Component.Paths)
		End Get
		Set(ByVal value As Component.Paths)
			MyBase.pioPaths = value
		End Set
	End Property

#End Region

#Region "Methods"

	''' <summary>
	''' Documentation PreInit
	''' The PreInit method is called only one time at the first loading of the exercise before the learner can run the test.  
	''' This method runs the prerequisites needed by the application - close other documents created by the user, close application, unlock specific features..
	''' When an exercise is executed several times without closing of the application, this phase is not taken in account, except for the copy of resources 
	''' The copy of the exercise on the working folder is executed every start of exercise.
	''' </summary>
	''' <returns></returns>
	''' <remarks>
	''' Les actions du PreInit :
	''' 		
	''' La méthode PreInit est exécutée uniquement au premier démarrage de l’unité assignée avant l’exécution par l’apprenant. 
	''' Cette méthode effectue les prérequis nécessaires à l’exécution d’un exercice, comme la fermeture d’application ou la configuration nécessaire à l’exercice. 
	''' Néanmoins, en cas d’exécutions multiples d’un même exercice sans fermeture de l’application, cette méthode ne sera pas exécutée. 
	''' La copie des fichiers de l’exercice vers le working Folder est toutefois exécutée à chaque démarrage de l’exercice.
	'''  </remarks>
	Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
		Try
			' An invalid application returns before the working folder is emptied or any user
			' setting is saved.
			Dim myReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
			If Not (myReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return myReadyState
			End If
			' Delete files from the precedent execution
			' Effacer les fichiers créés lors de l'exécution précédente
			Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)
			' PreInit runs only on the first start, so these saved parameters are reused by
			' Init and TestComplete on later runs in the same session.
			userParameters = My.Component.PreInit.SaveUserParameters(Resources)

		Catch ex As WindowsApplicationException
			' A WindowsApplicationException is rethrown unchanged so the error number set
			' where it was raised is kept. Other exceptions are wrapped with this phase's
			' number.
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw

		Catch ex As Exception
			Dim AppException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
				& Me.GetType.ToString, ex)
			AppException.ErrorNumber = enuExceptionNumber.AU3x8714_PreInit_Error
			Trace.TraceError("Error : " & AppException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw AppException

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
		Return MyBase.PreInit
	End Function

	''' <summary>
	''' Niveau 5 - La méthode Init est exécutée une seule fois au premier démarrage de l'exercice, après la méthode PreInit. 
	''' Cette méthode sert à initialiser les objets de l'environnement de l'apprenant, tels que : 
	''' -	Copier les fichiers/dossiers de l'exercice dans le working folder
	''' -	Adapter les paramètres nécessaires à la page html. 
	''' -	Modifier l'environnement Word tels que la vue de la fenêtre d'application ou ses options.
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
		Dim fileToCopy As Client.Plugin.Base.Component.FileInfos
		Try
			' Create a FolderInfos instance that specifies the origine and the destination file
			Dim folderToCopy As New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Resources)}
			' File 1 is the main document opened below; file 2 is the data source that
			' InitComplete attaches to it.
			fileToCopy = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			folderToCopy.FileInfosList.Add(fileToCopy)
			fileToCopy = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
			folderToCopy.FileInfosList.Add(fileToCopy)
			' Copy the resources on the working folder
			' Copier les fichiers source dans le working folder
			Client.Plugin.Base.Component.FileSystem.FileCopy(folderToCopy)
			document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
			document.Activate()

			#Region "Appel des méthodes génériques pour ce AU"
			' Manage the initial view: zoom, taskpane
			My.Component.Init.ManageInitialView(Paths)

			My.Component.Init.SaveParamDocument(userParameters)

			' Perform the final tasks : Change the flashvars params, change the page title, reset the scores
			My.Component.Init.FinalTasks(Resources, Paths)
			#End Region

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw

		Catch ex As Exception
			Dim AppException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
				& Me.GetType.ToString, ex)
			AppException.ErrorNumber = enuExceptionNumber.AU3x8714_Init_Error
			Trace.TraceError("Error : " & AppException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw AppException
		Finally
			fileToCopy = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "Init")

		'Call the base method
		Return MyBase.Init()
	End Function

	''' <summary>
	'''Documentation InitComplete
	'''The InitComplete method is called after the init method once all elements are initialized. 
	'''It can be useful in very specific cases. 
	''' </summary>
	Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

		Try
			#Region "Appel de la méthode InitComplete dans le particulière pour ce AU"
			' Works on the active document, which Init opened and activated. With no open
			' document, the merge setup is skipped.
			If (My.Component.ApplicationManager.Application.Documents.Count > 0) Then
				My.Component.ApplicationManager.Application.ActiveDocument.Content.Fields.Update()

				'Open data source
				My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.MainDocumentType = WdMailMergeMainDocType.wdMailingLabels
				My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.OpenDataSource(System.IO.Path.Combine(Paths.WorkingFolder(Resources), Resources.GetStringValue("File_DestinationName_2")))
				' Saving keeps the labels type and the data source link in the file on disk.
				My.Component.ApplicationManager.Application.ActiveDocument.Save()
			End If
			#End Region

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw

		Catch ex As Exception
			Dim AppException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
				& Me.GetType.ToString, ex)
			AppException.ErrorNumber = enuExceptionNumber.AU3x8714_InitComplete_Error
			Trace.TraceError("Error : " & AppException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw AppException

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete

	End Function

	''' <summary>
	''' Documentation PreTest 
	''' The PreTest method is the first method called before the execution of the unit assigned or when clicking on the "Check" button on the html page. 
	''' This method performs all checking before the test. Several actions are executed regarding the value of each AU:
	'''the pre test is generally used as a check stage. The result of all the checking is checked before every test. 
	'''The status and corrective action to the check are send back to the html page.
	''' </summary>
	''' <returns></returns>
	''' <remarks> 
	'''  Les actions du PreTest :
	''' 
	'''La méthode PreTest est la première méthode exécutée en cliquant sur le bouton « Corriger » dans la page html. 
	'''Ce pré test effectue toutes les vérifications préalables à la correction. 
	'''En fonction des valeurs des Aus, plusieurs actions peuvent être exécutées :
	'''Cette méthode sert normalement de contrôle préalable à la correction. La méthode Pretest est chargée de contrôler que tous les prérequis à la correction sont remplis. L’état et l’action correctrice permettant de remplir les préconditions manquantes sont alors envoyés à la page html. 
	'''  </remarks>
	Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
		Try

			Dim myReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
			If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return myReadyState
			End If
			My.Component.ApplicationManager.Activate()
			myReadyState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)

			If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return myReadyState
			End If
			myReadyState = My.Component.PreTest.IsDocumentActive(Resources, document)
			If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return myReadyState
			End If
			myReadyState = My.Component.PreTest.ViewIncorrect(Resources)

			If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return myReadyState

			End If
			myReadyState = My.Component.PreTest.BookmarkExists(Resources, document, {"e01"})

			If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return myReadyState
			End If
			myReadyState = My.Component.PreTest.isMergedDocument(Resources, document)
			If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return myReadyState
			End If
			' The table structure is checked last. It runs only once the document is found and
			' active, the view is correct, bookmark e01 exists and the merged-document check
			' passes. The first non-OK state is returned to the page.
			myReadyState = TestTables(document)
			If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return myReadyState
			End If

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw
		Catch ex As Exception
			Dim AppException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " _
				& Me.GetType.ToString, ex)
			AppException.ErrorNumber = enuExceptionNumber.AU3x8714_PreTest_Error
			Trace.TraceError("Error : " & AppException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw AppException
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
		Return MyBase.PreTest()
	End Function

	''' <summary>
	''' Documentation Test
	''' The test method is executed after the pre test method. By running this method, the evaluation of the learner is made on the current document. 
	''' Only all pre tests run successfully, this method is executed. This is the reason why there is no need to verify that the document is open and that all bookmarks are existing.
	''' This method returns a result parameter. The result parameter contains a score and a status. This score is given to the learner regarding the work done on the AU. 
	''' The status is different according to the different level of error of the exercise and give the result regarding each test.
	''' All the errors of the execution are treated in this method in order to return the score and the status of the AU. 
	''' </summary>
	''' <param name="result"> Contains the result of the unitary test</param>
	''' <returns></returns>
	''' <remarks>
	''' Documentation Test Method
	''' La méthode Test est exécutée après le PreTest qui n'a retourné aucun code erreur, c'est-à-dire le 1. 
	''' Cette méthode effectue le test de l'AU, c'est-à-dire le contrôle de la présence et du format des éléments nécessaires à la correction. 
	'''  Il n’est pas nécessaire de vérifier que le document est ouvert ou que les signets existe  car  le pretest contrôle  si le document est ouvert et que les signets existes et conserve cette vérification en mémoire. 
	''' Cette méthode retourne une note à l'apprenant, en fonction du contrôle du travail exécuté par l’apprenant.
	''' 
	''' Si toutes les pré-conditions de l'AU (pretest) ont été correctement exécutées, le Test est ensuite exécuté. 
	''' 	Cette méthode vérifie la conformité du travail de l'apprenant avec les paramètres de la classe TestContext en testant différents paramètres, tels que la Taille de la police, le Style appliqué.
	''' A la fin de la méthode, une note globale est fournie à l'apprenant, suite au contrôle de son travail dans le document, ainsi que des status et des codes d'erreurs.
	''' </remarks>
	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim dfBooleanFound As Boolean = False
		Dim dfField As Field = Nothing
		' Characters 171 and 187 are « and », the marks Word shows around a merge-field name.
		' 34 is the double quote used when the field name is quoted in the field code.
		Dim dcOpenBracket As Char = Convert.ToChar(171)
		Dim dcCloseBracket As Char = Convert.ToChar(187)
		Dim dcOpenQuote As Char = Convert.ToChar(34)
		Dim bViewFieldCodes As Boolean
		Dim iViewFieldCodes As Integer
		TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
		result = New Client.Plugin.Interfaces.AssignedUnit.Result
		Try
			' Capture the learner's view settings before they are changed below. The Finally
			' block then restores them on every exit path, including the early returns with a
			' zero score.
			bViewFieldCodes = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes
			iViewFieldCodes = document.MailMerge.ViewMailMergeFieldCodes
			' InitComplete set the main document type to mailing labels. If the learner
			' changed it, the work scores zero before any field is examined.
			If Not document.MailMerge.MainDocumentType = WdMailMergeMainDocType.wdMailingLabels Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_A")
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If
			' TestTables in PreTest already rejects fewer than five paragraphs in the first
			' cell, so together the two checks require exactly five. Six or more gives
			' Html_Response_B here instead of a structure warning.
			If document.Tables(1).Range.Cells(1).Range.Paragraphs.Count > 5 Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_B")
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If
			'Cacher les codes de champ
			My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = False
			' -1 is True for this COM property. Field codes are hidden and merge-field names
			' are shown, so a MERGEFIELD's range text reads as «name» rather than its code or
			' merged data. The bracket search below depends on this. Both settings are put
			' back in the Finally block.
			document.MailMerge.ViewMailMergeFieldCodes = -1
			' Paragraph 4 is the line that must carry the field. Both sides are lowered, so
			' the name matches regardless of case. Typed «name» text with no real field passes
			' this test but fails on the field count in the next branch.
			If Not document.Paragraphs(4).Range.Text.ToLower.Contains(dcOpenBracket + Resources.GetStringValue("Var_Field").ToLower() + dcCloseBracket) Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_SRF")
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			ElseIf document.Paragraphs(4).Range.Fields.Count = 0 Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_SRF")
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			Else
				' Accepts the field code written either as MERGEFIELD name or as MERGEFIELD
				' "name"; the same quote character closes the quoted form. The first match
				' ends the loop.
				For Each dfField In document.Paragraphs(4).Range.Fields
					If dfField.Code.Text.ToLower.Contains("mergefield " + Resources.GetStringValue("Var_Field").ToLower()) _
						Or dfField.Code.Text.ToLower.Contains("mergefield " + dcOpenQuote + Resources.GetStringValue("Var_Field").ToLower() + dcOpenQuote) Then
						dfBooleanFound = True
						Exit For
					End If
				Next
				If Not dfBooleanFound Then
					result.Score = 0
					result.Message = Resources.GetStringValue("Html_Response_SRF")
					Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
					Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
				End If
			End If
			' Checks paragraphs 4, 10, 16, 22 and so on up to the last paragraph. The field
			' must therefore sit at the same position in every six-paragraph block of the
			' label table, not only in the first label. Any block lacking either the «name»
			' text or a field gives Html_Response_C.
			For i As Integer = 4 To document.Paragraphs.Count Step 6
				If Not document.Paragraphs(i).Range.Text.ToLower.Contains(dcOpenBracket + Resources.GetStringValue("Var_Field").ToLower() + dcCloseBracket) _
			Or document.Paragraphs(i).Range.Fields.Count < 1 Then
					result.Score = 0
					result.Message = Resources.GetStringValue("Html_Response_C")
					Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
					Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
				End If
			Next
			' Runs after the per-block check, so a missing field is reported before an extra
			' one. Exactly one field on paragraph 4 is needed for the full score.
			If document.Paragraphs(4).Range.Fields.Count > 1 Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_D")
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If
			' Reached only when every check above has passed; any failure has already returned
			' with a score of zero.
			result.Score = 100
			result.Message = Resources.HtmlWellDone


		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw

		Catch ex As Exception
			Dim AppException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " _
				& Me.GetType.ToString, ex)
			AppException.ErrorNumber = enuExceptionNumber.AU3x8714_Test_Error
			Trace.TraceError("Error : " & AppException.ToString)
			Throw AppException
		Finally
			'Afficher les codes de champ s'ils étaient visibles auparavant
			My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = bViewFieldCodes
			document.MailMerge.ViewMailMergeFieldCodes = iViewFieldCodes
			' The field is cleared after every check, and Test reads it without a null check.
			' Each run therefore depends on PreTest filling it again through GetDocument.
			document = Nothing
			dfField = Nothing
		End Try
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
		Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function

	''' <summary>
	''' Documentation TestComplete
	''' The TestComplete method is normally the last method called when closing or changing the Assigned Unit. 
	''' This method is used to clean the environment of the AU and return to the state at the entrance of the test. 
	''' This method is mostly used to reset the previous initializing or user parameters changing on the Word application and to clean the folders and files copied on the working folder. 
	''' It is important to come back to the state before the beginning of the exercise. This is particularly important when the start of the exercise is in development phase since all modifications 
	''' done on the Word application are applied permanently.  
	''' </summary>
	''' <returns></returns>
	''' <remarks>
	''' Documentation TestComplete Method
	''' 	La méthode TestComplete exécute les tâches de fin de test au changement ou à la fermeture de l'AU. 
	'''Cette méthode exécute les tâches suivantes : 
	''' Dans le particulier AU3x8714
	'''- Restaurer les paramètres particuliers à l'AU, 
	'''- fermer les documents créés/ouverts dans le working folder en cours, 
	'''- fermer les documents non fermés lors des précédentes étapes de l'AU créés/ouverts dans tous les autres working folders terminés par le caractère '_', 
	''' Dans le général de tout AU:
	''' - Restaurer les paramètres utilisateur,
	''' - Fermer les documents Word créés durant l'exécution de l'AU, 
	''' - Fermer l'application Word de l'AU si elle a été ouverte par l'AU,
	''' - Effacer le contenu du working folder et des documents créés.
	''' 	Plus particulièrement pour ce AU :
	''' -Fermer le document ouvert pendant le test, 
	''' -remettre les options de la fenêtre d'application Word de l'utilisateur comme dans son état initial (avant l'exécution de l'exercice) et 
	''' -supprimer les fichiers temporaires créés dans le working folder. 
	'''  </remarks>
	Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

		Try
			Dim myReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)

			If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				If myReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
					' On NotOK, the files left open in the working folders are still closed
					' before the state is returned; other non-OK states return at once.
					Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
					If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
						TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
						Return readyState
					End If
				End If
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return myReadyState
			End If

			' Pairs with SaveParamDocument in Init, using the same parameters saved in
			' PreInit.
			My.Component.TestComplete.RestoreParamDocument(userParameters)
			My.Component.TestComplete.CloseNewFiles()

			My.Component.TestComplete.CloseWorkingFile(Resources, 1)
			myReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
			If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return myReadyState
			End If
			' Restore the user parameters
			' Remettre les options de la fenêtre d'application Word comme dans son état initial (avant l'exécution de l'exercice de l'utilisateur)
			My.Component.TestComplete.RestoreUserParameters(userParameters)


			' Delete files which have been created during the exercice
			' Effacer les fichiers créés pendant l'exécution de l'exercice
			Dim readyState2 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
			If readyState2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return readyState2
			End If

			' Perform the final tasks
			Dim readyState3 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.FinalTasks(Resources)
			If readyState3.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return readyState3
			End If
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw

		Catch ex As Exception
			Dim AppException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " _
				& Me.GetType.ToString, ex)
			AppException.ErrorNumber = enuExceptionNumber.AU3x8714_TestComplete_Error
			Trace.TraceError("Error : " & AppException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw AppException
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
		Return MyBase.TestComplete()
	End Function

#End Region

#Region "Private Member"

	Private Function TestTables(ByVal document As Document) As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim messageBox As TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent = Nothing
		TraceHelp.DebutTrace(Me.GetType.ToString, "testTables")
		Try

			' OrElse stops at a table count other than one, so Tables(1) is never read on a
			' document without tables. The inner Or terms are all evaluated. 7 rows by 5
			' columns must give 35 cells; a merged or split cell changes the cell count even
			' when the row and column counts still match. Character 11 is Word's manual line
			' break, which must appear in the first cell.
			If (document.Tables.Count <> 1 _
					OrElse (Not (document.Tables(1).Rows.Count() = 7) _
					Or Not (document.Tables(1).Columns.Count() = 5) _
					Or Not (document.Tables(1).Range.Cells.Count() = 35) _
					Or document.Tables(1).Range.Cells(1).Range.Paragraphs.Count() < 5 _
					Or Not (document.Tables(1).Range.Cells(1).Range.Text().Contains(Convert.ToChar(11)))) _
				) Then

				' A table with the wrong structure cannot be scored. The learner gets a
				' warning dialog and the ShowDialogAndStartAgain state instead of a result.
				messageBox = New Client.Plugin.Base.V1.Forms.MessageBoxContent
				messageBox.Message = Resources.GetStringValue("General_Message_D")
				messageBox.Title = Resources.GetStringValue("MessageBox_Title_Warning")
				messageBox.Buttons = System.Windows.Forms.MessageBoxButtons.OK
				messageBox.Icon = System.Windows.Forms.MessageBoxIcon.Exclamation

				Trace.TraceInformation("Retour: ShowDialogAndStartAgain")
				TraceHelp.FinTrace(Me.GetType.ToString, "TestTables", "ShowDialogAndStartAgain")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBox)
			End If

			TraceHelp.FinTrace(Me.GetType.ToString, "TestTables", "Ok")
			Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "TestTables")
			Throw
		Catch ex As Exception
			Dim AppException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode TestTables dans le Pretest de la classe" _
					& Me.GetType.ToString, ex)
			AppException.ErrorNumber = enuExceptionNumber.AU3x8714_TestTables_Error
			Trace.TraceError("Error : " & AppException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "TestTables")
			Throw AppException
		End Try

	End Function

#End Region

End Class
