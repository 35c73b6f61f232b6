' Drives a Word exercise through its phases. It empties a working folder, copies a source document
' into it and opens it in Word. Before each test it checks that the expected document is open,
' active, in a correct view and holds a given bookmark, then it scores and cleans up. User
' parameters captured in PreInit are stored into the document in Init and restored in
' TestComplete, so PreInit must run first. InitComplete records the working file's last write
' time, and Test gives 100 only if the file on disk has been written since then, otherwise 0.
' Every method pairs a start trace with an end trace on each exit, rethrows
' WindowsApplicationException unchanged and wraps any other exception with a phase-specific error
' number.
Imports System.Reflection
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

''' <summary>
''' AU3x8109 : Adaptation d'un document Word à un mobile
''' </summary>
Friend Class AU3x8109
    Inherits AssignedUnitModel

#Region "Constants"

    ''' <summary>
    ''' Les exceptions qui peuvent être levées dans cette AU.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Error numbers attached to wrapped exceptions, one per lifecycle phase plus one for
        ''' GetDocument109; the values run consecutively from 74521280 to 74521286 and each is
        ''' assigned in exactly one Catch block below.
        ''' </summary>
        AU3x8109_PreInit_Error = 74521280
        AU3x8109_Init_Error = 74521281
        AU3x8109_InitComplete_Error = 74521282
        AU3x8109_PreTest_Error = 74521283
        AU3x8109_Test_Error = 74521284
        AU3x8109_TestComplete_Error = 74521285
        AU3x6109_GetDocument109_Error = 74521286
    End Enum

#End Region

#Region "Fields"
    ' Le document de travail
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set by Init when the working copy is opened, read by InitComplete, and re-assigned in
    ''' PreTest through GetDocument109's ByRef argument; Test's Finally block sets it back to
    ''' Nothing, so it holds a reference only from Init until the end of Test.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

    ' Date de dernière sauvegarde
    Private fileLastSaveDate As Date

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Backs onto pioPaths; the methods below use it both as an object (SourceFilePath,
    ''' WorkingFolder, WorkingFile, encodePath) and in the call form Paths(Resources, False) for the
    ''' folder that is emptied and closed.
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

#Region "Methods"

    ''' <summary>
    ''' Stops early with the application-validity state if it is not Ok; otherwise it empties the
    ''' working folder, runs the common tasks and captures the user parameters, and only after all
    ''' of this succeeds does it defer to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
        Try
            ' Tester si applicattion valide
            Dim lrdyState As AssignedUnit.ReadyState
            lrdyState = My.Component.PreInit.IsValidApplication(Resources)
            If (lrdyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
                Return lrdyState
            End If

            ' Cleanup working folder
            FileSystem.EmptyTheFolder(Paths(Resources, False))

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            ' Init and TestComplete both read userParameters, so this phase has to run before them
            ' or they would work with Nothing.
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch exp As WindowsApplicationException
            ' Exceptions already wrapped by lower layers pass through unchanged so their own error
            ' number is kept; only the end trace is added.
            TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with this class name and the PreInit error number,
            ' logged, and rethrown, with the original as the inner exception.
            Dim waExcept As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            waExcept.ErrorNumber = enuExceptionNumber.AU3x8109_PreInit_Error
            Trace.TraceError("Error : " + waExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw waExcept
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialise la classe (tâches lourdes).
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
        ' Declared outside the Try so the Finally block can release it on both the success and the
        ' failure path.
        Dim fileInfos As FileInfos
        Try
            ' Copies the file named by File_SourceName_1 from the source folder into the working
            ' folder under the name File_DestinationName_1; Word then opens the copy in the
            ' working folder, not the source file.
            Dim folders As New FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Resources)}
            fileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folders.FileInfosList.Add(fileInfos)
            FileSystem.FileCopy(folders)

            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activating makes this the ActiveDocument, which InitComplete relies on when it
            ' clears the Saved flag.
            document.Activate()

            My.Component.Init.ManageInitialView(Paths)

            ' Save user parameters
            My.Component.Init.SaveParamDocument(userParameters)

            My.Component.Init.FinalTasks(Resources, Paths)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim waExcept As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            waExcept.ErrorNumber = enuExceptionNumber.AU3x8109_Init_Error
            Trace.TraceError("Error : " + waExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw waExcept
        Finally
            fileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Méthode de finalisation de la phase d'initialisation de la classe.
    ''' </summary>
    ''' <returns>Le résultat de la phase d'initialisation de la classe.</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
        Try
            ' Stores the working file's current last write time in fileLastSaveDate as the
            ' baseline for Test; Word's FullName is first passed through formatLocalSkyDrivePath
            ' and encodePath to get a path the file system call can read. Example: if the copy was
            ' last written at time T here, Test later gives 100 only if the file's write time is
            ' strictly after T.
            fileLastSaveDate = IO.File.GetLastWriteTime(Paths.encodePath(Paths.formatLocalSkyDrivePath(Me.document.FullName, Resources, "")))
            ' Marking the active document as unsaved makes Word treat it as modified, so a save by
            ' the user writes the file and moves its write time past the baseline.
            My.Component.ApplicationManager.Application.ActiveDocument.Saved = False

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim waExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            waExcept.ErrorNumber = enuExceptionNumber.AU3x8109_InitComplete_Error
            Trace.TraceError("Error : " + waExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw waExcept
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Méthode de traitement spécifique au pretest de la classe.
    ''' </summary>
    ''' <returns>Le résultat du prétest de la classe.</returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' Each check runs only if the previous one returned Ok, and the first non-Ok state is
        ' returned unchanged to the caller; the order matters because the active, view and
        ' bookmark checks come after GetDocument109 has filled document.
        TraceHelp.DebutTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)

        Try
            Dim rdyState As AssignedUnit.ReadyState

            ' Tâches communes
            rdyState = My.Component.PreTest.CommonTasks(Resources, False)
            If (rdyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
                Return rdyState
            End If

            ' Brings Word forward before the document lookup and the active-document check below.
            My.Component.ApplicationManager.Activate()

            ' Récupérer le document à évaluer
            rdyState = GetDocument109(Resources, document, Resources.GetStringValue("File_DestinationName_1"))
            ' GetDocument109 writes the found document, or Nothing, into the document field
            ' through its ByRef parameter; a missing document yields ShowDialogAndStartAgain,
            ' which is returned here as is.
            If (rdyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
                Return rdyState
            End If

            ' Tester si document actif
            rdyState = My.Component.PreTest.IsDocumentActive(Resources, document)
            If (rdyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
                Return rdyState
            End If

            ' Tester si vue incorrecte
            rdyState = My.Component.PreTest.ViewIncorrect(Resources)
            If (rdyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
                Return rdyState
            End If

            ' Tester les signets
            rdyState = My.Component.PreTest.BookmarkExists(Resources, document, {"e01"})
            ' The only document-specific requirement checked here is a bookmark named e01, passed
            ' as a one-element array.
            If (rdyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
                Return rdyState
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim waExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            waExcept.ErrorNumber = enuExceptionNumber.AU3x8109_PreTest_Error
            Trace.TraceError("Error " + waExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw waExcept
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
        ' Reached only when every check above returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Teste que les actions demandées ont bien été appliquées.
    ''' </summary>
    ''' <param name="result">Résultat du test.</param>
    ''' <returns>Le statut prêt ou non prêt.</returns>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)

        ' result is replaced before the Try so the ByRef caller receives a fresh object even on
        ' the early-return and exception paths.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            ' Scores by file time alone: a write time equal to or earlier than the baseline from
            ' InitComplete means the working file was not saved since then, giving 0 and the
            ' Html_Response_SRF message; otherwise 100 with the well-done message. Example:
            ' baseline T and write time T gives 0; write time one second after T gives 100. The
            ' document's content is not inspected.
            If IO.File.GetLastWriteTime(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1"))) <= fileLastSaveDate Then
                result.Score = 0

                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name, "Html_Response_SRF")
                ' A zero score is still a completed test, so the state returned is Ok.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            result.Score = 100

            result.Message = Resources.HtmlWellDone

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim waExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            waExcept.ErrorNumber = enuExceptionNumber.AU3x8109_Test_Error
            Trace.TraceError("Error : " + waExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw waExcept
        Finally
            ' Libération des ressources
            document = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name, "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Libération des ressources allouées pour cette AU.
    ''' </summary>
    ''' <returns>Le statut prêt ou non prêt.</returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        ' Cleans up in a fixed order: document parameters are restored before the working file is
        ' closed, other documents are closed before user parameters are restored, and the
        ' folder-wide close and final tasks come last; any non-Ok state stops the sequence and is
        ' returned.
        TraceHelp.DebutTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
        Try

            Dim rdyState As AssignedUnit.ReadyState

            ' Tâches communes
            rdyState = My.Component.TestComplete.CommonTasks(Resources, False)
            If (rdyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' A None state from the common tasks still closes every file in the working
                ' folders before None is returned, and a failure of that close is returned
                ' instead; any other non-Ok state returns at once without closing anything.
                If rdyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As AssignedUnit.ReadyState
                    closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If (closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
                        Return closeState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
                Return rdyState
            End If

            ' Restaurer les paramètres du document utilisateur
            My.Component.TestComplete.RestoreParamDocument(userParameters)
            ' Runs after RestoreParamDocument, so those parameters are put back while the working
            ' file is still open.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermer les autres documents ouverts
            rdyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If (rdyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
                Return rdyState
            End If

            ' Restaurer les paramètres de l'utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' The same folder-wide close as in the None branch above, here as part of the normal
            ' cleanup.
            rdyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If (rdyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
                Return rdyState
            End If

            ' Tâches finales (afficher réponse, ...)
            rdyState = My.Component.TestComplete.FinalTasks(Resources)
            If (rdyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
                Return rdyState
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim waExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            waExcept.ErrorNumber = enuExceptionNumber.AU3x8109_TestComplete_Error
            Trace.TraceError("Error : " + waExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw waExcept
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Récupère une référence vers le document de travail de l'AU en cours.
    ''' </summary>
    ''' <returns>Le statut prêt ou non prêt.</returns>
    Public Function GetDocument109(ByVal resources As Client.Plugin.Base.V1.ResourceManager, _
                                    ByRef document As Microsoft.Office.Interop.Word.Document, ByVal documentName As String) As AssignedUnit.ReadyState
        ' Searches the open Word documents for one whose Name equals documentName, so only the
        ' file name is compared, not the full path, and returns it through the ByRef document
        ' parameter.
        Dim msgContent As New Forms.MessageBoxContent
        Dim tmpDocument As Microsoft.Office.Interop.Word.Document
        TraceHelp.DebutTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
        Try
            ' S'il n'y a aucun document à tester (ex : click sur Test des actions de l'AU dans la barre d'outils de l'application)
            If My.Component.ApplicationManager.Application.Documents.Count = 0 Then
                ' With no document open, document is cleared so the not-found branch below runs.
                document = Nothing
            Else
                With My.Component.ApplicationManager.Application
                    For Each tmpDocument In .Documents
                        If tmpDocument.Name = documentName Then
                            document = tmpDocument
                            Exit For
                        End If
                        ' Reset after each non-matching document, so the loop ends with Nothing
                        ' when there is no match; on a match, Exit For skips this line and keeps
                        ' the found reference.
                        document = Nothing
                    Next
                End With
            End If

            ' Si le document de travail n'est pas trouvé.
            If document Is Nothing Then
                ' On renvoi un état non prêt avec la possibilité de relancer la fonction GetDocument109 (via un MessageBox)
                msgContent.Message = resources.GetStringValue("General_Message_C")
                ' A missing document is not treated as an error: the method returns the
                ' ShowDialogAndStartAgain state carrying a warning message box with a single OK
                ' button, whose text comes from General_Message_C.
                msgContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                msgContent.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                msgContent.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name, "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgContent)
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name, "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            ' Wrapped with the GetDocument109 error number, logged, and rethrown like the phase
            ' methods, with the original as the inner exception.
            Dim waExcept As New WindowsApplicationException("Une erreur est survenue durant la récupération de la référence au document de travail de l'AU en cours", ex)
            waExcept.ErrorNumber = enuExceptionNumber.AU3x6109_GetDocument109_Error
            Trace.TraceError("Error : " + waExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw waExcept
        End Try
    End Function

#End Region

End Class
