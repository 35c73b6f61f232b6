' Runs one Word exercise through the assigned-unit lifecycle. PreInit checks prerequisites,
' empties the source folder and saves user parameters. Init copies the supplied file to the
' working folder and opens it in print view. PreTest validates the trainee's document, view and
' input bookmark, and Test scores whether the document is marked final without signatures.
' TestComplete restores parameters and closes files. userParameters and document carry state
' between phases, so the phases must run in that order; every unexpected error leaves as a
' WindowsApplicationException tagged with a per-phase number.
#Region " Imports "

Imports TelbeFen.Common
Imports Com = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.TestComplete
Imports Ini = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.Init
Imports Pre = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.PreInit
Imports Prt = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.PreTest
Imports Tth = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp
Imports Utp = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.UserParameters

#End Region

Friend Class AU3x8909
    Inherits AssignedUnitModel

#Region " Public Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

#Region " Protected Properties"
    ''' <summary>
    ''' Wraps the pioPaths field; every phase derives its source folder, working folder and working
    ''' file paths through it.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Private Properties"
    ''' <summary>
    ''' Filled by Pre.SaveUserParameters in PreInit, then handed to Ini.SaveParamDocument in Init
    ''' and to the restore calls in TestComplete, so those calls receive Nothing if PreInit has not
    ''' run.
    ''' </summary>
    Private userParameters As Utp
    ''' <summary>
    ''' Opened in Init, checked in PreTest, read in Test, then reset to Nothing in Test's Finally,
    ''' so a second Test without a new Init fails on document.Final and comes back wrapped as a Test
    ''' error.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Returns the first non-Ok prerequisite state as is; otherwise clears the source folder, runs
    ''' the common pre-init tasks, captures user parameters and defers to the base result.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tth.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim returnValue As Client.Plugin.Base.AssignedUnit.ReadyState

            'Vérification des prérequis
            returnValue = Pre.IsValidApplication(Me.Resources)
            ' Any non-Ok state stops the phase before the folder is emptied or parameters are
            ' saved.
            If Not returnValue.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Each early exit closes the trace opened by DebutTrace so start and end traces
                ' stay paired.
                Tth.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnValue
            End If

            'Vider le dossier jalralor
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.SourceFolder(Me.Resources, False))

            'Mises en tâches communes du préinit
            Pre.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            'Sauvegarde des paramètres utilisateurs
            userParameters = Pre.SaveUserParameters(Me.Resources)
        Catch ex As Exceptions.WindowsApplicationException
            ' An exception already of the product's type keeps its own error number, so it is
            ' rethrown with Throw, which preserves the stack, rather than wrapped again.
            Tth.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Every other exception is wrapped with the phase-specific number from
            ' enuExceptionNumber and logged before being thrown.
            Dim ex1 As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            ex1.ErrorNumber = enuExceptionNumber.AU3x8909_PreInit_Error
            Trace.TraceError("Error : " & ex1.ToString())
            Tth.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex1
        End Try
        Tth.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit result is reached only when every step above succeeded.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the source file into the working folder under its destination name, opens that copy,
    ''' brings it forward in print view, then runs the shared init steps.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tth.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so the Finally block can clear it on both the success and the
        ' failure path.
        Dim fileInfosCopy As Client.Plugin.Base.Component.FileInfos
        Try
            'Copie du fichier fourni 
            Dim folderInfosCopy As New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)}
            ' The File_DestinationName_1 resource names the copied file, the file opened below and
            ' the path PreTest hands to Prt.GetDocument; all three stay consistent only while they
            ' read the same key.
            fileInfosCopy = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfosCopy.FileInfosList.Add(fileInfosCopy)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfosCopy)

            'Ouverture du fichier de travail
            Dim fileName As String = Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            ' The opened document is kept in the field because PreTest and Test inspect this
            ' instance rather than the active document.
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(fileName)

            'Amener le document au premier plan
            Me.document.Activate()

            'Affichage en mode page
            My.Component.ApplicationManager.Application.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdPrintView

            'Instructions complementaires d'initialisation
            Ini.ManageInitialView(Me.Paths)

            'Sauvegarde des paramètres utilisateurs installés par le produit
            Ini.SaveParamDocument(Me.userParameters)

            'Mises en tâches finales de l'init
            Ini.FinalTasks(Me.Resources, Me.Paths)

        Catch ex As Exceptions.WindowsApplicationException
            Tth.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim ex1 As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            ex1.ErrorNumber = enuExceptionNumber.AU3x8909_Init_Error
            Trace.TraceError("Error : " & ex1.ToString())
            Tth.FinTrace(Me.GetType.ToString, "Init")
            Throw ex1
        Finally
            fileInfosCopy = Nothing
        End Try

        Tth.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Does no unit-specific work: it only traces and returns the base InitComplete result, with
    ''' the same exception wrapping as the other phases.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tth.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

        Catch ex As Exceptions.WindowsApplicationException
            Tth.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim ex1 As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            ex1.ErrorNumber = enuExceptionNumber.AU3x8909_InitComplete_Error
            Trace.TraceError("Error : " & ex1.ToString())
            Tth.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex1
        End Try

        Tth.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first non-Ok state. The document is fetched
    ''' before its activity, the view and its bookmark are checked, so later checks never see a
    ''' missing document.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tth.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            Dim returnValue As Client.Plugin.Base.AssignedUnit.ReadyState

            'Mises en tâches communes du pretest
            returnValue = Prt.CommonTasks(Me.Resources, False)
            ' Failure of the common pre-test tasks skips bringing the application forward and all
            ' document checks.
            If Not returnValue.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tth.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            'Ramener l'application au premier plan
            My.Component.ApplicationManager.Activate()

            'Récupération du document stagiaire
            returnValue = Prt.GetDocument(Me.Resources, Me.document, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' Prt.GetDocument works from the stored document and the working file path built from
            ' the same resource key as in Init.
            If Not returnValue.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tth.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            'Vérification du document actif
            returnValue = Prt.IsDocumentActive(Me.Resources, Me.document)
            ' Run only once a document has been obtained.
            If Not returnValue.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tth.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            'Vérification de l'affichage
            returnValue = Prt.ViewIncorrect(Me.Resources)
            ' Checks the view state, which Init set to print view.
            If Not returnValue.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tth.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            'Vérification de la présence des zones de saisie
            returnValue = Prt.BookmarkExists(Me.Resources, Me.document, New String() {"e01"})
            ' Requires the input bookmark "e01" to exist; a missing bookmark returns the failing
            ' state instead of letting Test run.
            If Not returnValue.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tth.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Tth.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim ex1 As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            ex1.ErrorNumber = enuExceptionNumber.AU3x8909_PreTest_Error
            Trace.TraceError("Error : " & ex1.ToString())
            Tth.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex1
        End Try

        Tth.FinTrace(Me.GetType.ToString, "PreTest")

        ' The base PreTest result is returned only when all four checks return Ok.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Always returns an Ok ready state when scoring finishes; the verdict lives in result.Score
    ''' and result.Message. For example, a document marked final with one signature gives score 0
    ''' and the Html_Response_A message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Tth.DebutTrace(Me.GetType.ToString, "Test")

        ' A fresh Result replaces whatever the caller passed ByRef, so no earlier score or message
        ' leaks through.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Try
            ' Final is Word's mark-as-final flag; an unmarked document scores 0 whatever its
            ' signatures.
            If Not document.Final Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tth.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf document.Signatures.Count <> 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tth.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Full marks need both conditions: marked final and zero signatures.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If
        Catch ex As Exceptions.WindowsApplicationException
            Tth.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ex1 As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            ex1.ErrorNumber = enuExceptionNumber.AU3x8909_Test_Error
            Trace.TraceError("Error : " & ex1.ToString())
            Tth.FinTrace(Me.GetType.ToString, "Test")
            Throw ex1
        Finally
            ' Finally also runs on the two early Returns, so the document reference is released on
            ' every path out of Test.
            Me.document = Nothing
        End Try

        Tth.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes out the exercise: common tasks, then parameter restore, saving and closing the
    ''' working file, closing other files, restoring user parameters, closing files in the working
    ''' and source folders, and final tasks. The first failing step returns its state.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tth.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Mises en tâches communes du testcomplete
            Dim returnValue As Client.Plugin.Base.AssignedUnit.ReadyState
            returnValue = Com.CommonTasks(Me.Resources, False)
            If Not returnValue.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a None state from the common tasks triggers closing the files in the
                ' working and source folders before returning; other non-Ok states return straight
                ' away.
                If returnValue.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Fermeture des documents ouverts dans les répertoires Jalralor
                    Dim viewReady As Client.Plugin.Base.AssignedUnit.ReadyState = Com.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.SourceFolder(Me.Resources, False), Me.Resources)
                    ' If that cleanup fails, its state is returned instead of the None state.
                    If Not viewReady.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tth.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return viewReady
                    End If
                End If
                Tth.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Returns the original common-task state, so the remaining cleanup below is
                ' skipped.
                Return returnValue
            End If

            'Restauration des paramètres du document
            Com.RestoreParamDocument(Me.userParameters)

            'Enregistrer la version actuelle du document, lance la SaveAs et ferme le doc
            Com.CloseWorkingFile(Me.Resources, 1)

            'Fermer les autres fichiers
            returnValue = Com.CloseOtherFiles(Me.Resources)
            ' Runs after the working file has been saved and closed, which the document-parameter
            ' restore must precede.
            If Not returnValue.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tth.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnValue
            End If

            'Restauration des paramètres utilisateurs pour permettre la fermeture des fichiers
            Com.RestoreUserParameters(Me.userParameters)

            'Fermeture des documents ouverts dans les répertoires Jalralor
            returnValue = Com.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.SourceFolder(Me.Resources, False), Me.Resources)
            ' User parameters are restored just before this sweep because, per the step's comment,
            ' files cannot close without them.
            If Not returnValue.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tth.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnValue
            End If

            'Exécuter les instructions de fin de test complémentaires
            returnValue = Com.FinalTasks(Me.Resources)
            ' Final tasks run last, after every file has been closed.
            If Not returnValue.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tth.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnValue
            End If


        Catch ex As Exceptions.WindowsApplicationException
            Tth.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ex1 As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            ex1.ErrorNumber = enuExceptionNumber.AU3x8909_TestComplete_Error
            Trace.TraceError("Error : " & ex1.ToString())
            Tth.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex1
        End Try
        Tth.FinTrace(Me.GetType.ToString, "TestComplete")

        ' The base TestComplete result is reached only when every step returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Private Enumerations"

    ''' <summary>
    ''' Values count up by one from the first: PreInit is 74522269, Init 74522270, InitComplete
    ''' 74522271, PreTest 74522272, Test 74522273 and TestComplete 74522274. Inserting a member
    ''' shifts every later number.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU3x8909_PreInit_Error = 74522269
        AU3x8909_Init_Error
        AU3x8909_InitComplete_Error
        AU3x8909_PreTest_Error
        AU3x8909_Test_Error
        AU3x8909_TestComplete_Error
    End Enum

#End Region

End Class
