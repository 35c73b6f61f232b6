' Drives one Word-based exercise through the plugin lifecycle phases of PreInit, Init, PreTest and
' TestComplete. PreInit checks the application, empties a folder and saves the user's parameters.
' Init copies a source file into the working folder, opens it in Word and prepares the view.
' PreTest checks that document in a fixed order, and TestComplete restores settings and closes
' files. The userParameters field links PreInit to Init and TestComplete, and the document field
' links Init to PreTest, so the phases must run in that order. Any step that returns a non-Ok
' ReadyState ends the phase with that result, and any other exception becomes a
' WindowsApplicationException carrying that phase's error number.
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.Exceptions

Friend Class AU3x8217
    Inherits AssignedUnitModel

    '--------------------------------------------------------------------
    'Déclarations des variables internes à la classe
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance and used only by the paragraph-numbering check in PreTest.
    ''' </summary>
    Private documentManager As New Tools.DocumentManager
    ''' <summary>
    ''' Set by Init from Word's Documents.Open and passed to the document checks in PreTest.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

    '--------------------------------------------------------------------
    'Déclarations des propriétés d'accès aux ressources
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    '--------------------------------------------------------------------
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim result As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Each phase opens with DebutTrace, and every exit path calls FinTrace before it returns
        ' or throws, so the trace calls stay paired.
        Tools.TraceHelp.DebutTrace(MyBase.GetType().ToString, "PreInit")
        Try
            ' If the application is not valid, the phase stops at once, before the folder is
            ' emptied or any parameters are saved.
            result = My.Component.PreInit.IsValidApplication(Me.Resources)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.GetType().ToString, "PreInit")
                Return result
            End If

            ' Clears the folder before the common tasks run, so nothing is left over from an
            ' earlier run.
            FileSystem.EmptyTheFolder(Me.Paths(Me.Resources))

            My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName, MyBase.Resources, Nothing)

            ' The parameters are saved before Init opens and changes the document, so TestComplete
            ' can put them back afterwards.
            userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(MyBase.GetType().ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            Const mcstrTraceError As String = "Une erreur est survenue durant la phase de pré - initialisation de la classe : "
            Dim wae As New Common.Exceptions.WindowsApplicationException(mcstrTraceError & MyBase.GetType().ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8217_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(MyBase.GetType().ToString, "PreInit")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(MyBase.GetType().ToString, "PreInit")
        ' This line is reached only when every step succeeded. The base class result is returned,
        ' not the local one.
        Return MyBase.PreInit

    End Function

    '--------------------------------------------------------------------
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(MyBase.GetType().ToString, "Init")
        ' Declared outside the Try block so the Finally block can clear it.
        Dim poFileInfos As FileInfos
        Try
            Dim poFolderInfos As New FolderInfos
            With poFolderInfos
                'ajout des fichiers
                .SourceFolder = Paths.SourceFilePath
                .DestinationFolder = Paths.WorkingFolder(Resources)
                poFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
                .FileInfosList.Add(poFileInfos)
            End With
            'copie des fichiers suivant le dossier source
            FileSystem.FileCopy(poFolderInfos)
            'Ouvre le Document de saisie
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Makes the opened copy the active document before the view and document parameter
            ' steps run.
            document.Activate()
            'Affichage des métadonnées et apSTYLES
            My.Component.Init.ManageInitialView(Paths)
            ' Depends on PreInit having already filled userParameters.
            My.Component.Init.SaveParamDocument(Me.userParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(MyBase.GetType().ToString, "Init")
            Throw
        Catch ex As System.Exception
            Const mcstrTraceError As String = "Une erreur est survenue durant la phase d'initialisation de la classe : "
            Dim wae As New Common.Exceptions.WindowsApplicationException(mcstrTraceError & MyBase.GetType().ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8217_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(MyBase.GetType().ToString, "Init")
            Throw wae
        Finally
            ' Runs on both success and failure, so the reference is dropped whatever the outcome.
            poFileInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(MyBase.GetType().ToString, "Init")
        Return MyBase.Init
    End Function

    '--------------------------------------------------------------------------------------
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim result As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(MyBase.GetType().ToString, "PreTest")
        Try
            ' The PreTest checks run one after another. Each runs only if the one before returned
            ' Ok, and the first non-Ok result is returned unchanged.
            result = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
                Return result
            End If

            ' Activates the Word application before the document is fetched and inspected.
            My.Component.ApplicationManager.Activate()

            'Récupération du document de saisie pour lancer le test complete
            result = My.Component.PreTest.GetDocument(Me.Resources, document, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' GetDocument is given the field and the working file path built from
            ' File_DestinationName_1, the same path Init opened.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
                Return result
            End If

            'Vérifie que le document n'a pas été fermé par l'utilisateur
            result = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
                Return result
            End If

            ' Runs after the document checks and before the bookmark check.
            result = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
                Return result
            End If

            'Vérification de la présence des signets ( exercice, solution et note du formateur ) dans le document de saisie
            result = My.Component.PreTest.BookmarkExists(Me.Resources, document, New String() {"e01", "s01", "t01"})
            ' All three bookmarks are checked in a single call, and any failure ends PreTest with
            ' that result.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
                Return result
            End If

            ' This is the last check, so if it passes, PreTest returns the base class result.
            result = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, document, documentManager)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
                Return result
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Const mcstrTraceError As String = "Une erreur est survenue durant la phase de pré-test de la classe : "
            Dim wae As New Common.Exceptions.WindowsApplicationException(mcstrTraceError & MyBase.GetType().ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8217_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
            Throw wae
        End Try

        Tools.TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    '--------------------------------------------------------------------
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim result As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(MyBase.GetType().ToString, "TestComplete")
        Try
            result = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            ' A None result gets extra handling: the files in the working folder are closed before
            ' returning. If that cleanup fails, its result is returned in place of None. Any other
            ' non-Ok result is returned without cleanup.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Exécuté dans le cas d'un clic sur le bouton "Précédent"
                    Dim closeResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources), Resources)
                    If closeResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(MyBase.GetType().ToString, "TestComplete")
                        Return closeResult
                    End If
                End If
                Tools.TraceHelp.FinTrace(MyBase.GetType().ToString, "TestComplete")
                Return result
            End If

            ' The document parameters are restored while working file 1 is still open. Only after
            ' that is the file closed.
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            ' The result of this call is not checked, so the sequence carries on to
            ' CloseOtherFiles either way.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            result = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.GetType().ToString, "TestComplete")
                Return result
            End If

            ' User parameters are restored only after the other files have closed successfully.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' This is the same folder-wide close used on the None path, here run at the end of a
            ' normal completion.
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths(Me.Resources), Me.Resources)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.GetType().ToString, "TestComplete")
                Return result
            End If

            ' FinalTasks runs last, after every file close and parameter restore above.
            result = My.Component.TestComplete.FinalTasks(Me.Resources)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.GetType().ToString, "TestComplete")
                Return result
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(MyBase.GetType().ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Const mcstrTraceError As String = "Une erreur est survenue durant la phase du testcomplete de la classe : "
            Dim wae As New Common.Exceptions.WindowsApplicationException(mcstrTraceError & MyBase.GetType().ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8217_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(MyBase.GetType().ToString, "TestComplete")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(MyBase.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

    '--------------------------------------------------------------------
    ''' <summary>
    ''' Définition du Guid du composant.
    ''' </summary>
    ''' <value>The read only guid of the component.</value>
    ''' <returns>The read only guid of the component.</returns>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Each value tags the WindowsApplicationException built in the matching phase's catch block.
    ''' The values run consecutively from 74521468 to 74521473.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU3x8217_PreInit_Error = 74521468
        AU3x8217_Init_Error = 74521469
        AU3x8217_InitComplete_Error = 74521470
        AU3x8217_PreTest_Error = 74521471
        AU3x8217_Test_Error = 74521472
        AU3x8217_TestComplete_Error = 74521473
    End Enum

End Class
