' Runs one Word exercise through the host's lifecycle phases, PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. Each phase overrides the base assigned-unit model and, on
' success, returns the base implementation's ready state. PreInit checks the application, empties
' the working folder and captures user parameters. Init copies the source file into the working
' folder, opens it in Word and records document settings. PreTest runs a chain of guard checks,
' Test grades the active document's title, and TestComplete restores settings and closes files.
' Every phase rethrows WindowsApplicationException unchanged and wraps any other exception with
' its own error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component
Friend Class AU3x8315
	Inherits AssignedUnitModel
	
#Region " Inner Data Declarations "
	
	''' <summary>
	''' Captured in PreInit and carried through later phases, so PreInit must run before Init,
	''' InitComplete and TestComplete dereference it. InitComplete stores the information panel
	''' visibility here, and TestComplete writes that value and the saved parameters back.
	''' </summary>
	Private userParameters As UserParameters
	''' <summary>
	''' Word document opened in Init and checked in PreTest. Test reassigns it to the active
	''' document and clears it in its Finally block, so it is Nothing once grading ends.
	''' </summary>
	Private document As Microsoft.Office.Interop.Word.Document = Nothing
#End Region
	
#Region "Inner classes, structures, enums, constants,..."
	
	''' <summary>
	''' Error numbers attached to wrapped exceptions, one per lifecycle phase. They are consecutive
	''' in phase order, so a logged number identifies the phase that failed.
	''' </summary>
	Private Enum enuExceptionNumber
		AU3x8315_PreInit_Error = 74521596
		AU3x8315_Init_Error = 74521597
		AU3x8315_InitComplete_Error = 74521598
		AU3x8315_PreTest_Error = 74521599
		AU3x8315_Test_Error = 74521600
		AU3x8315_TestComplete_Error = 74521601
	End Enum
#End Region
	
#Region "Properties"
	Public Overloads Overrides ReadOnly Property Guid() As System.Guid
		Get
		End Get
	End Property
	
	''' <summary>
	''' Shadows the base paths member with a typed view of the shared pioPaths storage. The
	''' DirectCast throws InvalidCastException if pioPaths holds a different type.
	''' </summary>
	Protected Shadows Property Paths() As Paths
		Get
			Return DirectCast(pioPaths, Paths)
		End Get
		Set(ByVal value As Paths)
			pioPaths = value
		End Set
	End Property
#End Region
	
#Region "Methods"
	Public Overloads Overrides Function PreInit() As ReadyState
		
		TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
		Try

               'Vérification de la validité de l'application
               Dim currentState As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
               ' Any non-Ok state from the validity check is returned to the host at once,
               ' skipping the folder cleanup and parameter capture below.
               If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   Return currentState
               End If

               'Vidage du répertoire de travail
               TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))


               My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

               ' Init, InitComplete and TestComplete all dereference userParameters, so this
               ' assignment must succeed before they run.
               Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

           Catch ex As WindowsApplicationException
               Throw
           Catch ex As System.Exception
               Dim objErr As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
               objErr.ErrorNumber = enuExceptionNumber.AU3x8315_PreInit_Error
               Trace.TraceError("Error : " & objErr.ToString)
               
               TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
               
               Throw objErr
           End Try

           
           TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
           
           Return MyBase.PreInit
	End Function
	
	''' <summary>
	''' Relies on PreInit having emptied the working folder and captured userParameters, which
	''' SaveParamDocument receives below.
	''' </summary>
	Public Overloads Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		
		TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
           
		Dim objFoldersInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing
		Dim objFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos = Nothing
		Try
			' The file is copied from the source path into the working folder, and the document
			' opened below is that copy.
			objFoldersInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)}
			
			' Source and destination names come from resources. The same destination key builds
			' the working file path here and in PreTest, so those lookups must stay in step.
			objFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			objFoldersInfos.FileInfosList.Add(objFileInfos)
			
			'Copie des fichiers
			TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFoldersInfos)

               ' Opening only works after FileCopy has placed the file. Activate makes it the
               ' active document that Test later reads through ActiveDocument.
               document = ApplicationManager.Application.Documents().Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
               document.Activate()

               'Positionnement du document sur l'e-leçon
               My.Component.Init.ManageInitialView(Me.Paths)

               'Sauvegarde des paramètres du document
               My.Component.Init.SaveParamDocument(userParameters)

               'Tâches finales
               My.Component.Init.FinalTasks(Resources, Paths)
               
           Catch ex As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "Init")
               Throw
           Catch ex As System.Exception
               Dim objErr As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
               objErr.ErrorNumber = enuExceptionNumber.AU3x8315_Init_Error
               Trace.TraceError("Error : " & objErr.ToString)
               
               TraceHelp.FinTrace(Me.GetType.ToString, "Init")
               
               Throw objErr
           Finally
               ' Only the local file info is cleared here. The document field keeps its reference
               ' for PreTest.
               objFileInfos = Nothing
           End Try

           
           TraceHelp.FinTrace(Me.GetType.ToString, "Init")
           
           Return MyBase.Init
		
	End Function
	
	Public Overloads Overrides Function InitComplete() As ReadyState
		
		TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

		Try
               ' The user's panel setting is saved before the panel is hidden, so TestComplete can
               ' put it back. Swapping these two lines would save False instead.
               userParameters.IsPanelInformationVisible = ApplicationManager.Application.DisplayDocumentInformationPanel
               ApplicationManager.Application.DisplayDocumentInformationPanel = False

           Catch ex As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
               Throw
           Catch ex As System.Exception
               Dim objErr As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
               objErr.ErrorNumber = enuExceptionNumber.AU3x8315_InitComplete_Error
               Trace.TraceError("Error : " & objErr.ToString)
               
               TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
               
               Throw objErr
           End Try
           
           
           TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
           
           Return MyBase.InitComplete
	End Function
	
	Public Overloads Overrides Function PreTest() As ReadyState
		
		TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
		Try

               ' Each guard below returns the first non-Ok state to the host, which skips the
               ' remaining checks. Only when all pass does the base PreTest result come back.
               Dim currentState As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
               If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return currentState
               End If

               '=====RG_008=====
               ApplicationManager.Activate()
               '=====FIN RG_008=====

               currentState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
               If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return currentState
               End If

               ' Runs after the document has been located, since it inspects the same document
               ' field.
               currentState = My.Component.PreTest.IsDocumentActive(Resources, document)
               If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return currentState
               End If

               currentState = My.Component.PreTest.ViewIncorrect(Resources)
               If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return currentState
               End If

               ' Requires the bookmark named e01 in the document before grading is allowed.
               currentState = My.Component.PreTest.BookmarkExists(Me.Resources, document, New String() {"e01"})
               If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return currentState
               End If




           Catch ex As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")


               Throw
           Catch ex As System.Exception
               Dim objErr As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
               
               objErr.ErrorNumber = enuExceptionNumber.AU3x8315_PreTest_Error
               Trace.TraceError("Error : " & objErr.ToString)

               TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
               
               Throw objErr
           End Try

           TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

           Return MyBase.PreTest

	End Function
	
	''' <summary>
	''' When no exception occurs the ready state is always Ok; the verdict is carried in result's
	''' Score and Message.
	''' </summary>
	Public Overloads Overrides Function Test(ByRef result As Result) As ReadyState
		
		Dim objCommon As New Tools.Common
		Dim strTitle As String = String.Empty
		TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
		' A fresh Result is assigned to the ByRef parameter before the Try, so the caller holds an
		' object even if grading throws.
		result = New Result()
		Try
			' Grades whichever document Word has active rather than the field set in Init, relying
			' on PreTest's activity check.
			document = ApplicationManager.Application.ActiveDocument
			'title file
			strTitle = objCommon.GetTitleDocument(document)
			
			' An empty title scores 0 with the SRF message, and any other title that is not
			' cleanair after lowercasing scores 0 with the B message. For example, a title of
			' CleanAir lowers to cleanair and scores 100. Clean Air keeps its space and scores 0.
			If strTitle = String.Empty Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_SRF")
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
				
			ElseIf strTitle.ToLower <> "cleanair" Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_B")
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
			Else
				result.Score = 100
				result.Message = Me.Resources.HtmlWellDone
			End If
			
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw
		Catch ex As System.Exception
			Dim objErr As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			objErr.ErrorNumber = enuExceptionNumber.AU3x8315_Test_Error
			Trace.TraceError("Error : " & objErr.ToString)

			TraceHelp.FinTrace(Me.GetType.ToString, "Test")

			Throw objErr
		Finally
			' Runs on every path, including the early returns above, so the document reference is
			' dropped after each grading.
			document = Nothing
			objCommon = Nothing
		End Try

		Return New ReadyState(ReadyState.EnuReadyState.Ok)
		
		
	End Function
	
	Public Overloads Overrides Function TestComplete() As ReadyState
		
		TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
		Try
			Dim currentState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources, False)
			If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				' A None state from the common tasks still triggers closing files in the working
				' and Jalralor folders. If that cleanup fails its state is returned; otherwise the
				' original None state is returned.
				If currentState.ReadyState = ReadyState.EnuReadyState.None Then
					Dim objReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
					If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
						TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
						Return objReadyState
					End If
				End If
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return currentState
			End If

               'Restauration des paramètres utilisateur
               My.Component.TestComplete.RestoreParamDocument(userParameters)
               ' Restores the panel visibility saved in InitComplete, which is why InitComplete
               ' must have run first.
               ApplicationManager.Application.DisplayDocumentInformationPanel = userParameters.IsPanelInformationVisible

               'Fermeture du fichier de travail
               My.Component.TestComplete.CloseWorkingFile(Resources, 1)

               ' Cleanup goes from the working file to other open files and then to anything left
               ' in the folders. Any non-Ok result ends the phase before the final tasks run.
               currentState = My.Component.TestComplete.CloseOtherFiles(Resources)
               If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return currentState
               End If

               '13/08/08 - Restauration des dossiers

               My.Component.TestComplete.RestoreUserParameters(userParameters)
               currentState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
               If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return currentState
               End If

               'Tâches finales
               currentState = My.Component.TestComplete.FinalTasks(Resources)
               ' Only after the final tasks succeed does the method fall through to the base
               ' TestComplete result.
               If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return currentState
               End If

           Catch ex As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
               Throw
           Catch ex As System.Exception
               Dim objErr As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
               objErr.ErrorNumber = enuExceptionNumber.AU3x8315_TestComplete_Error
               Trace.TraceError("Error : " & objErr.ToString)


               TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")


               Throw objErr
           End Try


           TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

           Return MyBase.TestComplete
	End Function
#End Region
End Class
