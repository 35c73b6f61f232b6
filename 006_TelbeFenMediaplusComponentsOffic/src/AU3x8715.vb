' Runs one Word exercise through its lifecycle: PreInit, Init, InitComplete, PreTest, Test and
' TestComplete. PreInit checks the required software, empties the working folder and saves the
' user parameters. Init copies the exercise file into the working folder and opens it.
' InitComplete records the paragraph count, which PreTest passes to its numbering check, and Test
' scores the document by its fields. TestComplete restores the saved parameters and closes files,
' sharing `document`, `userParameters` and `documentManager` across phases. Each phase rethrows a
' WindowsApplicationException unchanged and wraps any other exception with that phase's own error
' number.
Imports Microsoft.Office.Interop.Word
Imports System.Reflection.Assembly
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

Friend Class AU3x8715
    Inherits AssignedUnitModel

    ''' <summary>
    ''' One error number per lifecycle phase, consecutive from 74522002 (PreInit) to 74522007
    ''' (TestComplete), stamped on the wrapping exception so a logged failure shows which phase
    ''' raised it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8715_PreInit_Error = 74522002
        AU3x8715_Init_Error = 74522003
        AU3x8715_InitComplete_Error = 74522004
        AU3x8715_PreTest_Error = 74522005
        AU3x8715_Test_Error = 74522006
        AU3x8715_TestComplete_Error = 74522007
    End Enum

    ''' <summary>
    ''' Filled in PreInit, then handed to SaveParamDocument in Init and to RestoreParamDocument and
    ''' RestoreUserParameters in TestComplete; nothing in this class resets it, so later phases see
    ''' the value from the latest PreInit.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' The opened exercise document, set in Init and read by InitComplete, PreTest and Test; Test's
    ''' Finally sets it back to Nothing whatever the outcome.
    ''' </summary>
    Private document As Document = Nothing
    ''' <summary>
    ''' Carries the paragraph count taken in InitComplete over to the paragraph-numbering check in
    ''' PreTest.
    ''' </summary>
    Private documentManager As New Tools.DocumentManager()

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the inherited pioPaths field; every folder and file location used by the
    ''' phases comes through it.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' ---- test des logiciels requis
            Dim lioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' A non-Ok state here is returned as is, so the folder cleanup, the common tasks and
            ' the saving of user parameters are skipped, and the base PreInit is not called.
            lioReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If lioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lioReadyState
            End If

            ' ---- suppression des fichiers dans le dossier "Working"
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources, False))

            ' ---- taches communes aux classes d'Office
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            ' ---- sauvegarder les parametres utilisateurs
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As WindowsApplicationException
            ' Already a WindowsApplicationException, so it is rethrown with its own error number
            ' instead of being wrapped again.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other failure becomes the inner exception of a new WindowsApplicationException
            ' numbered AU3x8715_PreInit_Error, logged before it is thrown.
            Dim vioWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            vioWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8715_PreInit_Error
            Trace.TraceError("Error : " & vioWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw vioWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded; the base class then gives the final ready
        ' state.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim vioFileInfos As Client.Plugin.Base.Component.FileInfos
        Try
            ' ---- déposer et/ou copier les fichiers nécessaires et les ouvrir
            Dim vioFolderInfos As New Client.Plugin.Base.Component.FolderInfos
            ' The file is copied from the source path into the working folder and then opened from
            ' there, so the student's edits go to the copy.
            vioFolderInfos.SourceFolder = Paths.SourceFilePath
            vioFolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)
            ' The destination name from resource "File_DestinationName_1" is reused by PreTest to
            ' find the working file again, so both must stay the same resource.
            vioFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            vioFolderInfos.FileInfosList.Add(vioFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(vioFolderInfos)

            ' The opened document is kept in the field for InitComplete, PreTest and Test.
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activating it makes it the document in Word's active window, whose view settings
            ' Test reads and changes.
            document.Activate()

            ' ---- gerer le mode d'affichage
            My.Component.Init.ManageInitialView(Paths)

            ' ---- sauvegarder les parametres document
            My.Component.Init.SaveParamDocument(userParameters)

            ' Runs last, after the file is open, the view is set and the document parameters are
            ' saved.
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            'Libérer les ressources
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            'remonter l'erreur
            Throw

        Catch ex As Exception
            Dim vioWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            vioWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8715_Init_Error
            Trace.TraceError("Error : " & vioWindowsApplicationException.ToString)

            'remonter l'erreur
            Throw vioWindowsApplicationException

        Finally
            ' This Finally runs on success and on failure; it closes the trace indentation
            ' directly rather than through FinTrace, and clears vioFileInfos.
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Init")
            vioFileInfos = Nothing
        End Try

        ' Reached only when no exception escaped the block above.
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' The count is taken before the student works on the document. If Init failed to open
            ' it, `document` is Nothing, and the resulting exception is wrapped with
            ' AU3x8715_InitComplete_Error.
            documentManager.ParagraphsCount = document.Paragraphs.Count
        Catch ex As WindowsApplicationException
            'Libérer les ressources
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            'remonter l'erreur
            Throw

        Catch ex As Exception
            Dim vioWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            vioWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8715_InitComplete_Error
            Trace.TraceError("Error : " & vioWindowsApplicationException.ToString)
            'Libérer les ressources
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            'remonter l'erreur
            Throw vioWindowsApplicationException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim lioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' ---- verifications communes pour les logiciels Microsoft Office
            lioReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            ' Each check in this phase returns its non-Ok state at once, so later checks are
            ' skipped; the order of the calls decides which problem is reported first.
            If lioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            ' ---- s'assurer qu'Office est "au premier plan"
            ' * * * EN PREMIER LIEU SINON GESTION DES ERREURS REGROUPEE
            My.Component.ApplicationManager.Activate()

            ' ---- récupérer le document (exercice)
            lioReadyState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' GetDocument receives the field and the working file path built from the same
            ' destination name used in Init.
            If lioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If
            ' ---- s'assurer que le document est actif
            lioReadyState = My.Component.PreTest.IsDocumentActive(Resources, document)
            ' The document must be the active one before the view and content checks below.
            If lioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            lioReadyState = My.Component.PreTest.ViewIncorrect(Resources)
            ' A non-Ok state from the view check stops the phase before the bookmark and numbering
            ' checks.
            If lioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            ' ---- vérifier que les signets n'ont pas été supprimés
            ' ---- problème de x8005
            lioReadyState = My.Component.PreTest.BookmarkExists(Resources, document, "e01")
            ' The bookmark named "e01" is checked by name as given; a non-Ok state ends the phase
            ' here.
            If lioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If
            ' ---- verifier la numerotation des paragraphes
            lioReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, document, documentManager)
            ' Uses the paragraph count stored in documentManager by InitComplete.
            If lioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim vioWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            vioWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8715_PreTest_Error
            Trace.TraceError("Error : " & vioWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw vioWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every check returned Ok.
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Hold the window's original view flags so the Finally block can put them back.
        Dim ShowFieldCodes As Boolean
        Dim ShowAll As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ShowFieldCodes = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes
            ShowAll = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowAll

            ' Both marks and field codes are shown while the fields are read; the user's own
            ' settings are restored afterwards.
            My.Component.ApplicationManager.Application.ActiveWindow.View.ShowAll = True
            My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = True

            ' ---- vérification de la présence d'un champ 
            If document.Fields.Count = 0 Then
                ' No field at all scores 0 with message Html_Response_SRF. Every outcome returns
                ' an Ok state, so the verdict travels only in `result`.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf document.Fields.Count > 1 Then
                ' Two or more fields also score 0, with Html_Response_A, whatever kinds of field
                ' they are.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf document.Fields(1).Code.Text.ToLower.Contains("fillin") = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else
                ' ---- si aucune erreur n'est detectée, c'est que le travail a été bien effectue
                result.Score = 100
                ' The only path that scores 100, reached when the single field's code contains
                ' "fillin".
                result.Message = Resources.HtmlWellDone

            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim vioWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            vioWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8715_Test_Error
            Trace.TraceError("Error : " & vioWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw vioWindowsApplicationException

        Finally
            ' Runs after each early Return and each exception, so the view flags go back to what
            ' they were when read at the start; if reading them failed, both are restored as
            ' False, their default value.
            My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = ShowFieldCodes
            My.Component.ApplicationManager.Application.ActiveWindow.View.ShowAll = ShowAll
            ' Cleared after every Test run, so a later phase that needs the document must obtain
            ' it again.
            document = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Reached only on the 100-point path, since the other outcomes returned inside the Try.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim lioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' ---- verifications communes pour les logiciels Microsoft Office
            lioReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            ' A non-Ok state from the common checks ends the phase before any parameter is
            ' restored or file closed.
            If lioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' ---- en cas d'erreur, S'assurer que cette Assigned Unit
                ' ---- est la seule ouverte dans Word
                ' ---- car l'erreur ne va peut-être pas se reproduire
                If lioReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim lioCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
                    lioCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.WorkingFolder(Resources, False), Resources)
                    If lioCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return lioCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' The original non-Ok state is returned after a successful extra closing, or
                ' directly for any state other than None.
                Return lioReadyState
            End If

            ' ---- restaurer les paramètres document
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            ' ---- fermer le fichier courant (fichier utilisateur)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' ---- fermer les autres fichiers ouverts
            lioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A non-Ok state from closing the other files leaves the user parameters unrestored.
            If lioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lioReadyState
            End If

            ' ---- restaurer les parametres utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' ---- Si un fichier était déjà ouvert pour correspondre au nom de fichier
            ' ---- de cet exercice, nous venons de le fermer,
            ' ---- nous devons le rouvrir pour le rendre à l'élève dans l'état où il était
            lioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.WorkingFolder(Resources, False), Resources)
            ' Closes files found in both working-folder forms, which the French comment above ties
            ' to reopening a file the student already had open.
            If lioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lioReadyState
            End If

            ' ---- divers
            lioReadyState = My.Component.TestComplete.FinalTasks(Resources)
            ' FinalTasks runs last; its non-Ok state is returned like the others.
            If lioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lioReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim vioWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            vioWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8715_TestComplete_Error
            Trace.TraceError("Error : " & vioWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw vioWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every step returned Ok; the base class supplies the final state.
        Return MyBase.TestComplete()
    End Function

End Class
