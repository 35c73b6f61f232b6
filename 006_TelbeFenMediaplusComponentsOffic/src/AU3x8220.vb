#Region " Imports "

Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

#End Region

''' -----------------------------------------------------------------------------
''' Project							:	Plugin.Client.Components.Office.Word
''' Class								:	Au3X8220
''' -----------------------------------------------------------------------------
''' <summary>
''' Cette classe représente l'unité 3x8220 - Créez un pied de page
''' </summary>
'''-----------------------------------------------------------------------------
Friend Class AU3x8220 : Inherits AssignedUnitModel

#Region " Enums "

	''' <summary>
	''' There is one error number per phase. They are set only on exceptions this class wraps. A
	''' WindowsApplicationException that is already raised passes through with its own number.
	''' </summary>
	Private Enum enuExceptionNumber
		AU3x8220_PreInit_Error 	= 74521490
		AU3x8220_Init_Error		= 74521491
		AU3x8220_InitComplete_Error = 74521492
		AU3x8220_PreTest_Error = 74521493
		AU3x8220_Test_Error = 74521494
		AU3x8220_TestComplete_Error = 74521495
	End Enum

#End Region


#Region " Members "

	''' <summary>
	''' Tableau des utilisateurs paramètres
	''' </summary>
	Private userParams As Tools.UserParameters

	''' <summary>
	''' Classe utiliser pour manipuler les documents
	''' </summary>
	Private docManager As New DocumentManager()

	''' <summary>
	''' Set by Init, fetched again by PreTest, used by Test, and cleared when Test ends.
	''' </summary>
	Private document As Microsoft.Office.Interop.Word.Document = Nothing

#End Region

#Region " Properties "

	Public Overrides ReadOnly Property Guid As Guid
		Get

		End Get
	End Property

	''' <summary>
	''' Permet de faire un retour de la propriété mais dans le bon type
	''' </summary>
	Protected Shadows Property Paths As Component.Paths
		Get
			' DirectCast throws if the base paths object is not a Component.Paths. Shadows hides
			' the base property only when accessed through this class's type.
			Return DirectCast(MyBase.pioPaths, Component.Paths)
		End Get
		Set(ByVal value As Component.Paths)
			MyBase.pioPaths = value
		End Set
	End Property

#End Region


#Region " Methods "

	''' <summary>
	''' Préparation de l'environnement de travail
	''' </summary>
	Public Overrides Function PreInit() As AssignedUnit.ReadyState
		' Permet de tracer l'entrée dans le programme
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

		Try
            ' Vérification que l'application nécessaire à l'unité est bien présente
            Dim verificationReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Returning here skips folder clearing and saving the user parameters, so userParams
            ' stays unset for this run.
            If verificationReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return verificationReadyState
            End If

			' Efface la totalités des fichiers dans le dossier de l'unité
			Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources))

            ' The user parameters are saved after the common tasks. Init and TestComplete later
            ' restore from this saved copy.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            ' Sauvegarde des paramétres utilisateur par sécurité
            userParams = My.Component.PreInit.SaveUserParameters(Resources)
		Catch ex As Exceptions.WindowsApplicationException
			' Permet de tracer l'entrée dans le programme
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			' Permet de transmettre l'exception au programme principal
			Throw
		Catch ex As Exception
			' Création de mon exception
			Dim myBaseException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			' The original exception is kept as the inner exception of the wrapper.
			myBaseException.ErrorNumber = CInt(enuExceptionNumber.AU3x8220_PreInit_Error)

			' Trace le message d'erreur
			Trace.TraceError("Error : " & myBaseException.ToString)
			' Permet de transmettre l'exception au programme principal
			Throw myBaseException
		End Try


		' Permet de tracer l'entrée dans le programme
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
		' Appel à la méthode de la classe père (AssignedUnitModel)
		Return MyBase.PreInit()
	End Function

	''' <summary>
	''' Initialisation de l'environnement de travail
	''' </summary>
	Public Overrides Function Init() As AssignedUnit.ReadyState
		' Permet de tracer l'entrée dans le programme
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Déclare les variables objets
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos

		Try
            ' Déclare les variables d'objets array
            Dim folderInfos As Client.Plugin.Base.Component.FolderInfos

            ' Instancie les variables objets
            folderInfos = New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Resources)}
            ' The destination name read here is the same key used to open the working file below
            ' and to find it again in PreTest. All three must stay in step.
            fileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            ' Ajoute les infos du fichier dans la variable Array
            folderInfos.FileInfosList.Add(fileInfos)

            ' Copie le fichier dans le dossier de travail
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            ' Ouverture du document dans le dossier de travail
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' Force l'activation du document
            document.Activate()

			' Gestion de l'affichage
			My.Component.Init.ManageInitialView(Paths)

			' Sauvegarde des paramètres utilisateur par sécurité
			My.Component.Init.SaveParamDocument(userParams)

			' Affichage des informations dans le pan utilisateur
			My.Component.Init.FinalTasks(Resources, Paths)
		Catch ex As Exceptions.WindowsApplicationException
			' Permet de tracer l'entrée dans le programme
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			' Permet de transmettre l'exception au programme principal
			Throw
		Catch ex As Exception
			' Création de mon exception
			Dim myBaseException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			myBaseException.ErrorNumber = CInt(enuExceptionNumber.AU3x8220_Init_Error)

			' Trace le message d'erreur
			Trace.TraceError("Error : " & myBaseException.ToString)
			' Permet de transmettre l'exception au programme principal
			Throw myBaseException
		Finally
			' Runs on success and failure alike, so the file description is never kept after Init.
			fileInfos = Nothing
		End Try


		' Permet de tracer l'entrée dans le programme
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
		' Appel à la méthode de la classe père (AssignedUnitModel)
		Return MyBase.Init()
	End Function


	''' <summary>
	''' Initialisation complémentaire
	''' </summary>
	Public Overrides Function InitComplete() As AssignedUnit.ReadyState
		' Permet de tracer l'entrée dans le programme
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

		' This phase has no unit-specific work, so it goes straight to the base InitComplete.
		Try
		Catch ex As Exceptions.WindowsApplicationException
			' Permet de transmettre l'exception au programme principal
			Throw
		Catch ex As Exception
			' Création de mon exception
			Dim myBaseException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			myBaseException.ErrorNumber = CInt(enuExceptionNumber.AU3x8220_InitComplete_Error)

			' Trace le message d'erreur
			Trace.TraceError("Error : " & myBaseException.ToString)
			' Permet de tracer l'entrée dans le programme
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			' Permet de transmettre l'exception au programme principal
			Throw myBaseException
		End Try

		' Permet de tracer l'entrée dans le programme
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
		' Appel à la méthode de la classe père (AssignedUnitModel)
		Return MyBase.InitComplete
	End Function

	''' <summary>
	''' Phase de pré-traitement avant utilisation de la méthode de test
	''' </summary>
	Public Overrides Function PreTest() As AssignedUnit.ReadyState
		' Permet de tracer l'entrée dans le programme
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

		Try
			' ********************************************************************************************
			' Code spécifique pour cette unité
			' ********************************************************************************************

			' Vérification du focus dans la bonne fenêtre
			' Permet de contrôler que la fenêtre active est la bonne dans le cas d'un test par Open Office
			Dim returnState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
			' Each pre-test check returns its own non-Ok state. The base PreTest runs only when
			' the window, the document, the view and the bookmark all pass.
			If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Permet de tracer l'entrée dans le programme
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                ' Retour de la ressource créée
                Return returnState
            End If

            ' Active le traitement de texte
            My.Component.ApplicationManager.Activate()

            ' Récupération du document à tester
            returnState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Permet de tracer l'entrée dans le programme
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                ' Retour du test de preread
                Return returnState
            End If

            ' Vérification que le document est actif
            returnState = My.Component.PreTest.IsDocumentActive(Resources, document)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Permet de tracer l'entrée dans le programme
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                ' Retour de la ressource créée
                Return returnState
            End If

            ' Test de la vue active dans le traitement de texte
            returnState = My.Component.PreTest.ViewIncorrect(Resources)

            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Permet de tracer l'entrée dans le programme
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                ' Retour de la ressource créée
                Return returnState
            End If


            ' Vérification de la présence des bookmarks
            returnState = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01"})
            ' The exercise file must still contain bookmark "e01". Otherwise the missing-bookmark
            ' state is returned before the test runs.
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Retour de la ressource créée
                Return returnState
            End If


		Catch ex As Exceptions.WindowsApplicationException
			' Permet de tracer l'entrée dans le programme
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			' Permet de transmettre l'exception au programme principal
			Throw
		Catch ex As Exception
			' Création de mon exception
			Dim myBaseException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			myBaseException.ErrorNumber = CInt(enuExceptionNumber.AU3x8220_PreTest_Error)

			' Trace le message d'erreur
			Trace.TraceError("Error : " & myBaseException.ToString)
			' Permet de tracer l'entrée dans le programme
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			' Permet de transmettre l'exception au programme principal
			Throw myBaseException
		End Try

		' Permet de tracer l'entrée dans le programme
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
		' Appel à la méthode de la classe père (AssignedUnitModel)
		Return MyBase.PreTest
	End Function


	''' <summary>
	''' Test des données
	''' </summary>
	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
		' Declared before the Try so the footer variable exists for the whole method.
		Dim footer As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
		' Permet de tracer l'entrée dans le programme
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
		' Initialise le résultat du test
		result = New Client.Plugin.Interfaces.AssignedUnit.Result

		' The checks run in a fixed order, and the first failure sets a score of 0 and its own
		' feedback key. A page number must exist before Fields(1) is read below.
		Try
			' ********************************************************************************************
			' Code spécifique pour cette unité
			' ********************************************************************************************

			' Affectation
			footer = document.Sections(1).Footers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)

			'CQU - 2175
			If (footer.PageNumbers.Count = 0 AndAlso footer.Shapes.Count > 0) Then
				' This case is a footer with shapes but no page number element. It gets the same
				' feedback as a wrong footer layout, whereas an empty footer gets its own message
				' below. Keep this check before the next one, or this case would fall into the
				' next branch.
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_D")
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

			End If

			If footer.PageNumbers.Count = 0 Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_SRF")
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			'CQU - 2175 - Fin


			If footer.Range.Text.ToLower().IndexOf(Resources.GetStringValue("Var_TextFooter").ToLower()) = -1 Then
				' This check is case-insensitive and looks only for the text somewhere in the
				' footer. Order and extra content are checked by the exact comparison further
				' down.
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_B")
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' The view's field-code setting is saved, then forced on. With it on, the footer text
			' holds each field's code between its start and end markers, and the exact comparison
			' below relies on that. The saved value is put back on both the failing branch and the
			' passing path.
			Dim showCodeField As Boolean = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes
			My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = True

			' With field codes shown, the footer text must equal, ignoring case, exactly the
			' required text, then character 19 (field start), the code of the first field,
			' character 21 (field end) and character 13 (the final paragraph mark). Any extra
			' space, text or paragraph fails. For example, a required text "page " followed by a
			' PAGE field reads "page " & Chr(19) & " page " & Chr(21) & Chr(13).
			If footer.Range.Text.ToLower() <> Resources.GetStringValue("Var_TextFooter").ToLower() & Convert.ToChar(19) & footer.Range.Fields(1).Code.Text.ToLower() & Convert.ToChar(21) & Convert.ToChar(13) Then
				result.Score = 0
				My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = showCodeField
				result.Message = Resources.GetStringValue("Html_Response_D")
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = showCodeField

			' Alignment is read over all footer paragraphs at once. When they differ, Word reports
			' a mixed value, which is not right-aligned and so fails.
			If footer.Range.Paragraphs.Alignment <> Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphRight Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_C")
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' This line is reached only when every check above has passed.
			result.Score = 100
			result.Message = Resources.HtmlWellDone

		Catch ex As Exceptions.WindowsApplicationException
			' Permet de tracer l'entrée dans le programme
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			' Permet de transmettre l'exception au programme principal
			Throw
		Catch ex As Exception
			' Création de mon exception
			Dim myBaseException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			myBaseException.ErrorNumber = CInt(enuExceptionNumber.AU3x8220_Test_Error)

			' Trace le message d'erreur
			Trace.TraceError("Error : " & myBaseException.ToString)
			' Permet de transmettre l'exception au programme principal
			Throw myBaseException
		Finally
			' The document reference is cleared on every exit from Test, including the early
			' returns. Any later use needs it assigned again, as Init and PreTest do.
			document = Nothing
		End Try


		' Permet de tracer l'entrée dans le programme
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
		' Ok means the test ran to the end. The trainee's outcome is carried by result.Score and
		' result.Message, including on the early returns.
		Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

	End Function


	''' <summary>
	''' Phase de TestComplete avant utilisation de la méthode de test
	''' </summary>
	Public Overrides Function TestComplete() As AssignedUnit.ReadyState
		' Permet de tracer l'entrée dans le programme
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

		Try


			' ********************************************************************************************
			' Code spécifique pour cette unité
			' ********************************************************************************************

			' Vérification du focus dans la bonne fenêtre
			' Permet de contrôler que la fenêtre active est la bonne dans le cas d'un test par Open Office
			Dim returnResult As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
			' If the common checks fail with KoContinue, every file in the working and source
			' folders is closed first. If that closing fails, its state is returned instead of the
			' original one. Any other failing state is returned with nothing closed.
			If returnResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				If returnResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
					Dim returnResultTestCompleteClose As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources), Resources)
					If returnResultTestCompleteClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
						' Permet de tracer l'entrée dans le programme
						Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
						Return returnResultTestCompleteClose
					End If
				End If
				' The failing common state is returned as is, without restoring the user
				' parameters.
				Return returnResult
			End If

			' Réinitialise les paramétres dans leurs valeurs initiales
			My.Component.TestComplete.RestoreParamDocument(userParams)

            ' Gestion du document
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Permet de fermer les autres fichiers ouverts
            returnResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The cleanup steps run in order: restore the document settings, close the working
            ' file, close the other files, restore the user options, close the folder files, then
            ' final tasks. The first failing step returns at once and skips the steps after it.
            If returnResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Permet de tracer l'entrée dans le programme
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnResult
            End If

            ' Restaure les options utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParams)

			' Gestion de la fermeture de l'ensemble des fichiers contenus dans les dossiers de travail et source
			returnResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources), Resources)
			If returnResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Permet de tracer l'entrée dans le programme
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return returnResult
			End If


			returnResult = My.Component.TestComplete.FinalTasks(Resources)
			If returnResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Permet de tracer l'entrée dans le programme
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return returnResult
			End If

		Catch ex As Exceptions.WindowsApplicationException
			' Permet de transmettre l'exception au programme principal
			Throw
		Catch ex As Exception
			' Création de mon exception
			Dim myBaseException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			myBaseException.ErrorNumber = CInt(enuExceptionNumber.AU3x8220_TestComplete_Error)

			' Trace le message d'erreur
			Trace.TraceError("Error : " & myBaseException.ToString)
			' Permet de tracer l'entrée dans le programme
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			' Permet de transmettre l'exception au programme principal
			Throw myBaseException
		End Try


		' Permet de tracer l'entrée dans le programme
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
		' Appel à la méthode de la classe père (AssignedUnitModel)
		Return MyBase.TestComplete()

	End Function

#End Region

End Class
