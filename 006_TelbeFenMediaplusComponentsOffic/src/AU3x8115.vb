' Runs a Word-based unit through three phases, each overriding the base model's phase. PreInit
' validates the application, empties the source folder, runs common tasks and captures the user
' parameters. Init copies the source file into the working folder, opens that copy in Word and
' pushes the saved parameters into it. TestComplete restores those parameters, closes the working
' file and other files, and runs final tasks. PreInit must run first, because userParameters is
' only set there and Init and TestComplete both read it. In every phase a non-Ok state from a
' helper returns early, other exceptions are wrapped with a phase number, and success hands off to
' the base class.
Option Explicit On

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component

Friend Class AU3x8115
	Inherits AssignedUnitModel


#Region "Enumerations"

	''' <summary>
	''' Each value is cast to Integer and stored as ErrorNumber on the wrapping exception, so a
	''' failure can be traced back to the phase that raised it.
	''' </summary>
	Private Enum enuExceptionNumber
		AU3x8115_PreInit_Error = 74521320
		AU3x8115_Init_Error = 74521321
		AU3x8115_InitComplete_Error = 74521322			'unused
		AU3x8115_PreTest_Error = 74521323					'unused
		AU3x8115_Test_Error = 74521324						'unused
		AU3x8115_TestComplete_Error = 74521325
    End Enum

#End Region

#Region "Class properties"

	''' <summary>
	''' Captured by PreInit, written into the document in Init, and restored from in TestComplete;
	''' it stays Nothing until PreInit reaches the save step.
	''' </summary>
	Private userParameters As Tools.UserParameters
	''' <summary>
	''' Set in Init to the copy opened from the working folder, not to the source file.
	''' </summary>
	Private document As Microsoft.Office.Interop.Word.Document

#End Region

#Region "Class variables"
	Private documentManager As New DocumentManager()
#End Region

#Region "Property"

	Public Overrides ReadOnly Property Guid() As Guid
		Get

		End Get
	End Property

    ''' <summary>
    ''' Shadows the base property and reads and writes the same pioPaths field, so the base and this
    ''' typed view share one value; CType throws if pioPaths holds an object of another Paths type.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)

        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            pioPaths = value

        End Set
    End Property

#End Region

#Region "Methods"

	Public Overrides Function PreInit() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
		Dim oReadyState As AssignedUnit.ReadyState

		Try
			' When the application check fails, nothing else runs: the folder is not emptied and
			' no parameters are saved.
			oReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
			If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
				Return oReadyState
			End If

			' empty the folder JalralorToolbox in visual appData
            FileSystem.EmptyTheFolder(Paths.SourceFolder(Me.Resources, False))


            ' Runs the shared pre-init steps for the configured application process before the
            ' user parameters are captured.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' Sauvegarder les parametres utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch oExcept As WindowsApplicationException
			' A WindowsApplicationException from a helper is rethrown as is, so it keeps its own
			' error number instead of being rewrapped.
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
			Throw
		Catch oExcept As Exception
			Dim oException As WindowsApplicationException
			oException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oExcept)
            oException.ErrorNumber = CType(enuExceptionNumber.AU3x8115_PreInit_Error, Integer)
			Trace.TraceError("Error : " & oException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
			Throw oException
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
		' Only after all local steps succeed does the base PreInit run, and its state is what the
		' caller gets.
		Return MyBase.PreInit()
	End Function


    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim fileNameSource As FileInfos

        Try
            'Copier le fichier source dans le répertoire utilisateur
            Dim folderInfos As New FolderInfos()
            ' The file is copied from the source location into the per-user working folder, and
            ' Word later opens the copy.
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.WorkingFolder(Resources)

            ' The destination name read here is read again from the same resource key to open the
            ' file, so both places always point at the same copied file.
            fileNameSource = New FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                                      Resources.GetStringValue("File_DestinationName_1"))


            folderInfos.FileInfosList.Add(fileNameSource)

			FileSystem.FileCopy(folderInfos)

            'ouverture du document word
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Me.Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activate makes the copy Word's active document; the helpers that follow receive no
            ' document reference, only Paths or userParameters.
            document.Activate()
			' Manage initial view
            My.Component.Init.ManageInitialView(Paths)

			' Update the parameters in the document
			My.Component.Init.SaveParamDocument(userParameters)

			' Final tasks
			My.Component.Init.FinalTasks(Resources, Paths)

        Catch oExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
			Throw
		Catch except As Exception
			Dim oException As WindowsApplicationException
			oException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, except)
            oException.ErrorNumber = CType(enuExceptionNumber.AU3x8115_Init_Error, Integer)
			Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
			Throw oException
		Finally
            ' Runs on success and on failure, dropping the local file descriptor after it has been
            ' added to the copy list.
            fileNameSource = Nothing
        End Try
		TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
		Dim oReadyState As AssignedUnit.ReadyState
		Try

			'cf spec de mise au point au niveau du testcomplete
			oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
			If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Files are still open in the Jalralor folders, so they are closed here; even when
				' that works, the non-Ok state is still returned and the remaining steps are
				' skipped.
				If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
					'tous les fichiers ne sont pas fermés dans les répertoires jalralor, on ne peut pas supprimer le répertoire working, donc suppression de tous les fichiers
					Dim oCloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths.SourceFolder(Me.Resources, False), Me.Resources)
					' A failed close replaces the original state as the returned result; a
					' successful close still falls through to return the original non-Ok state.
					If oCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
						TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
						Return oCloseReadyState
					End If
				End If
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return oReadyState
			End If

			'restorer profil initial du client
			My.Component.TestComplete.RestoreParamDocument(userParameters)

			'fermer le fichier creer
			My.Component.TestComplete.CloseWorkingFile(Me.Resources)

            'Controle des fichiers fermés
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            ' If other files are still open, the method stops here, so the user parameters are not
            ' yet restored and the folders are not cleaned.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

			My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' The same folder close as in the early branch, run again now that the working file
            ' itself is closed.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths.SourceFolder(Me.Resources, False), Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            oReadyState = My.Component.TestComplete.FinalTasks(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If
		Catch oExcept As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
			Throw
		Catch except As Exception
			Dim oException As WindowsApplicationException
			oException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, except)
			oException.ErrorNumber = CType(enuExceptionNumber.AU3x8115_TestComplete_Error, Integer)
			Trace.TraceError("Error : " & oException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
			Throw oException
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
		' Reached only when every step returned Ok; the base TestComplete then decides the final
		' state.
		Return MyBase.TestComplete()
	End Function


#End Region

End Class
