' Runs one Access exercise through the plugin's six phases, from PreInit to TestComplete. Each
' phase hands its work to the matching My.Component helper and stops early when a helper returns a
' ReadyState other than Ok. PreInit prepares Access, the registry and an empty working folder,
' Init copies the source file into that folder, Test grades the database the learner leaves open,
' and TestComplete closes files and restores what PreInit saved. The userParameters and registry
' fields carry state from PreInit to TestComplete, so both phases must run on the same instance.
' Each phase rethrows WindowsApplicationException unchanged and wraps any other exception with its
' own number from enuExceptionNumber.
Option Explicit On

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.Infrastructure
Imports office = Microsoft.Office.Core
Imports PluginBase = TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools

''' <summary>
   ''' AU1x8101  : Saisir une table de données
''' </summary>
Friend Class AU1x8101
	Inherits AssignedUnitModel

	''' <summary>
	''' One error number per phase, in phase order from 74685211 to 74685216. A phase sets its
	''' number on the WindowsApplicationException it builds when it catches any other exception
	''' type.
	''' </summary>
	Private Enum enuExceptionNumber
		AU1x8101_preinit_error = 74685211
		AU1x8101_init_error = 74685212
		AU1x8101_initcomplete_error = 74685213
		AU1x8101_pretest_error = 74685214
           AU1x8101_test_error = 74685215
           AU1x8101_testcomplete_error = 74685216
	End Enum

#Region "***************************************               FIELDS               ***************************************"

	''' <summary> Contient les paramêtres du user (LinkBase, ...). </summary>
	Private userParameters As New UserParameters
	Private common As New Tools.Common    ''' <summary> Contient quelques outils pour les UA </summary>
	Private dialogbox As New DialogBox
	''' <summary>
	''' Its copyFile and existKey flags decide whether PreInit rebuilds JALRALOR.accdb and whether
	''' TestComplete deletes it. It also clears recent file and folder entries.
	''' </summary>
	Private registry As New CleanRegistry

#End Region

#Region "***************************************              PROPERTIES              ***************************************"

       ''' <summary>
       ''' Nothing converts to the default value of the System.Guid structure, so this unit returns
       ''' that value and not an identifier of its own.
       ''' </summary>
       Public Overrides ReadOnly Property Guid() As System.Guid
           Get
               Return Nothing
           End Get
       End Property

	''' <summary> Fournit une instance de Path dédié à cette UA </summary>
	Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths
		Get
               ' Reads and writes the base pioPaths field, so this property and base class code
               ' share one Paths object. The CType cast throws InvalidCastException when pioPaths
               ' holds an object that is not of the Access Paths type.
               Return CType(MyBase.pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
		End Get
		Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
			pioPaths = Value
		End Set
	End Property

#End Region

#Region "***************************************          PHASES D'INITIALISATION          ***************************************"

       ''' <summary>
       ''' Runs setup in a fixed order: component init, Access check, emptying the working folder,
       ''' saving registry values, cleaning recent entries, common tasks, optional rebuild of
       ''' JALRALOR.accdb, then saving user parameters. The two checks return their non-Ok state
       ''' before anything on disk or in the registry is changed.
       ''' </summary>
       Public Overrides Function PreInit() As PluginBase.AssignedUnit.ReadyState
           TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

           Try
               Dim rs As PluginBase.AssignedUnit.ReadyState

               'Initialisation
               rs = My.Component.PreInit.initAU(Resources)
               If rs.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                   Return rs
               End If

               '5.2. l’application Microsoft Access doit être ouverte
               rs = My.Component.PreInit.IsValidApplication()
               If rs.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                   Return rs
               End If

               'Suppression du contenu du working Folder
               common.emptyTheFolder(Paths.WorkingFolder)

               ' Registry values are saved here, before the two clean calls below change the
               ' recent file and folder entries.
               My.Component.PreInit.SaveRegistryValues(userParameters)
               ' Removes the recent-file entry for the destination file name and the recent-folder
               ' entry for the exercise folder, both read from the AU resources.
               registry.CleanRecentFiles(My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
               registry.CleanRecentFolders(My.Component.Resources.AuResources.GetStringValue("JalralorExercise_Folder"))
               'Exécution des tâches communes 4.1/4.4. Nettoyage des fichiers récents/Nettoyage des classeurs ouverts
               My.Component.PreInit.CommonTasks()

               ' When copyFile is set or the key is absent, an empty JALRALOR.accdb is created in
               ' the user's Documents folder. Any old copy is deleted first, and then the
               ' database and Access are closed. CommonTasks runs a second time because the
               ' application was closed after the first run.
               If registry.copyFile Or Not registry.existKey Then
                   If IO.File.Exists(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "JALRALOR.accdb")) Then
                       IO.File.Delete(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "JALRALOR.accdb"))
                   End If
                   ' The new database is closed before CloseApplication shuts Access, so the file
                   ' exists on disk but is not left open.
                   My.Component.ApplicationManager.Application.NewCurrentDatabase(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "JALRALOR.accdb"))
                   My.Component.ApplicationManager.Application.CloseCurrentDatabase()
                   My.Component.ApplicationManager.CloseApplication()
                   My.Component.PreInit.CommonTasks()
               End If

               ' Saves into userParameters, the same instance that TestComplete later passes to
               ' RestoreParamDatabase and RestoreParamUser.
               My.Component.PreInit.SaveParamUser(userParameters)
               My.Component.PreInit.FinalTasks(userParameters)

           Catch exApp As WindowsApplicationException
               ' A WindowsApplicationException is rethrown with Throw, so its stack trace and
               ' error number stay as the raising code set them. Every phase below follows this
               ' same pattern.
               TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
               Throw

           Catch ex As Exception
               ' Any other exception becomes the inner exception of a new
               ' WindowsApplicationException that carries this phase's error number. It is logged
               ' through Trace before being thrown.
               Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
               exApp.ErrorNumber = enuExceptionNumber.AU1x8101_preinit_error
               System.Diagnostics.Trace.TraceError("Error : " & exApp.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
               Throw exApp

           End Try

           TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
           ' Reached only when every step above succeeded, so the base class result becomes this
           ' phase's result.
           Return MyBase.PreInit()
       End Function

	Public Overrides Function Init() As PluginBase.AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
           ' Declared outside Try so the Finally block can clear it whether the copy succeeds or
           ' throws.
           Dim fi As PluginBase.Component.FileInfos

		Try
			Dim rs As PluginBase.AssignedUnit.ReadyState

			'Initialisation
               rs = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
			If rs.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "Init")
				Return rs
			End If

               ' The copy goes from SourceFilePath into WorkingFolder, which PreInit has just
               ' emptied.
               Dim fis As New PluginBase.Component.FolderInfos() With _
                   {.SourceFolder = Paths.SourceFilePath, _
                    .DestinationFolder = Paths.WorkingFolder}

               ' One FileInfos pairs the source name with the destination name from resources. The
               ' destination name is the same value Test later matches against the open database's
               ' file name.
               fi = New PluginBase.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
               fis.FileInfosList.Add(fi)
               PluginBase.Component.FileSystem.FileCopy(fis, False)
               My.Component.Init.FinalTasks()

		Catch exApp As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw

		Catch ex As Exception
               Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
               exApp.ErrorNumber = enuExceptionNumber.AU1x8101_init_error
               System.Diagnostics.Trace.TraceError("Error : " & exApp.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "Init")
               Throw exApp

           Finally
               fi = Nothing

		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "Init")
		Return MyBase.Init()
	End Function

	''' <summary>
	''' Runs the common tasks and then the final tasks, returning the first non-Ok state. The base
	''' result is used only when both are Ok.
	''' </summary>
	Public Overrides Function InitComplete() As PluginBase.AssignedUnit.ReadyState
           TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
		Try
			Dim rs As PluginBase.AssignedUnit.ReadyState

               rs = My.Component.InitComplete.CommonTasks()
			If rs.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                   Return rs
			End If

               rs = My.Component.InitComplete.FinalTasks()
               If rs.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                   Return rs
               End If

		Catch exApp As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
               Throw

		Catch ex As Exception
               Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
               exApp.ErrorNumber = enuExceptionNumber.AU1x8101_initcomplete_error
               System.Diagnostics.Trace.TraceError("Error : " & exApp.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
               Throw exApp

		End Try

           TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete()
	End Function

#End Region

#Region "***************************************                    TEST                    ***************************************"

       Public Overrides Function PreTest() As PluginBase.AssignedUnit.ReadyState
           TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

           Try
               Dim rs As PluginBase.AssignedUnit.ReadyState

               rs = My.Component.PreTest.CommonTasks()
               If rs.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return rs
               End If

               'Activer l'application avant de passer au test
               My.Component.ApplicationManager.Activate()

               ' Runs after Activate. A non-Ok state here ends PreTest before FinalTasks is
               ' called.
               rs = My.Component.PreTest.IsInEditMode(False)
               If rs.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return rs
               End If

               rs = My.Component.PreTest.FinalTasks()
               If rs.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return rs
               End If

           Catch exApp As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
               Throw

           Catch ex As Exception
               Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
               exApp.ErrorNumber = enuExceptionNumber.AU1x8101_pretest_error
               System.Diagnostics.Trace.TraceError("Error : " & exApp.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
               Throw exApp

           End Try
           TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

           Return MyBase.PreTest()
       End Function

       ''' <summary>
       ''' Grading applies four checks in order and stops at the first failure with Score 0 and a
       ''' resource message. A failed check still returns an Ok ReadyState; only Score and Message
       ''' record the outcome.
       ''' </summary>
       Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As PluginBase.AssignedUnit.ReadyState
           ' Assigned before Try, so the ByRef caller holds a fresh Result even when a later step
           ' throws.
           result = New Client.Plugin.Interfaces.AssignedUnit.Result
           TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

           Try

               '1) il y a une base Access ouverte,
               If My.Component.ApplicationManager.Application.DBEngine.Workspaces(0).Databases.Count = 0 Then
                   ' No database in the first DAO workspace means none is open, so the learner
                   ' gets the SRF message.
                   result.Score = 0
                   result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                   TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                   Return New PluginBase.AssignedUnit.ReadyState(PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If

               '2) que l’apprenant a bien laissé la base de données ouverte.
               If Strings.Right(Paths.encodePath(Paths.formatLocalSkyDrivePath(My.Component.ApplicationManager.Application.CurrentDb.Name, "")).ToLower, My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1").Length) <> My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1").ToLower Then
                   ' Reached when the normalized, lowercased name of the open database does not
                   ' end with the destination file name. For example, with a 7-character
                   ' destination name such as x.accdb, Strings.Right keeps the last 7 characters
                   ' of the path. C:\work\X.accdb then passes and C:\work\y.accdb fails.
                   result.Score = 0
                   result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                   TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                   Return New PluginBase.AssignedUnit.ReadyState(PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If

               '3) Objectif a atteindre : Ajouter une table parametres à la base de données JALRALOR_Test2.accdb
               If Paths.encodePath(Paths.formatLocalSkyDrivePath(My.Component.ApplicationManager.Application.CurrentDb.Name, "")).ToLower <> Paths("File_DestinationName_1").ToLower Then
                   ' Reached when the file name matches but the full normalized path differs from
                   ' the Paths entry for the destination file, for example a file of the same name
                   ' opened from another folder. The comparison ignores case.
                   result.Score = 0
                   result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                   TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                   Return New PluginBase.AssignedUnit.ReadyState(PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If

               ' The current database must have exactly 16 or 17 TableDefs. The DAO collection
               ' also lists system tables, so the count covers more than the tables the learner
               ' created. A count of 15 or 18 fails with Html_Response_C. And does not
               ' short-circuit, so both sides are evaluated.
               If (My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Count <> 16) And (My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Count <> 17) Then
                   result.Score = 0
                   result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                   TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                   Return New PluginBase.AssignedUnit.ReadyState(PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If

               ' Score 100 is set only when all four checks pass.
               result.Score = 100
               result.Message = My.Component.Resources.AuResources.HtmlWellDone

           Catch exApp As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "Test")
               Throw

           Catch ex As Exception
               Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
               exApp.ErrorNumber = enuExceptionNumber.AU1x8101_test_error
               System.Diagnostics.Trace.TraceError("Error : " & exApp.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "Test")
               Throw exApp
           End Try

           TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
           Return New PluginBase.AssignedUnit.ReadyState(PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
       End Function

       ''' <summary>
       ''' Restores and closes in order: database parameters, the working file, other files, the
       ''' JALRALOR.accdb copy when copyFile is set, user parameters, files in the working folders,
       ''' then final tasks.
       ''' </summary>
       Public Overrides Function TestComplete() As PluginBase.AssignedUnit.ReadyState
           TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
           Try
               Dim rs As PluginBase.AssignedUnit.ReadyState

               rs = My.Component.TestComplete.CommonTasks()
               If rs.ReadyState = PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
               Else
                   ' Any state other than Ok from CommonTasks ends the phase. When that state is
                   ' None, files in the working folder are closed first, and a non-Ok result from
                   ' that close is returned instead of rs.
                   If rs.ReadyState = PluginBase.AssignedUnit.ReadyState.EnuReadyState.None Then
                       Dim result As PluginBase.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                       If result.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                           TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                           Return result
                       End If
                   End If
                   TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return rs
               End If

               'Remettre les paramètres de prefrence de l'utilisateur
               My.Component.TestComplete.RestoreParamDatabase(userParameters)

               'Close du classeur
               My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

               'Fermeture de tous les classeurs en cours, sauf le classeur de contrôle
               rs = My.Component.TestComplete.CloseOtherFiles()
               If rs.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return rs
               End If
               ' Deletion depends on copyFile alone. File.Delete does not throw when the file is
               ' already absent, and the recent-files entry for the same full path is cleared
               ' afterwards.
               If registry.copyFile Then
                   IO.File.Delete(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "JALRALOR.accdb"))
                   registry.CleanRecentFiles(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "JALRALOR.accdb"))
               End If
               ' Passes back the userParameters instance that SaveParamUser filled during PreInit.
               My.Component.TestComplete.RestoreParamUser(userParameters)

               'Fermeture de tous les classeurs
               rs = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
               ' Closes the working folder's files again after the earlier closes and restores. A
               ' non-Ok state skips finalTasks.
               If rs.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return rs
               End If

               My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

           Catch exApp As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
               Throw

           Catch ex As Exception
               Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
               exApp.ErrorNumber = enuExceptionNumber.AU1x8101_testcomplete_error
               System.Diagnostics.Trace.TraceError("Error : " & exApp.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
               Throw exApp

           End Try
           TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

           ' Reached only after every restore and close step above has completed with Ok.
           Return MyBase.TestComplete()
       End Function

#End Region

   End Class
