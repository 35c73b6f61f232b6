' Runs one Word-based assigned unit through its lifecycle phases. PreInit checks the application,
' empties the source folder and saves the user's display parameters. Init copies the source file
' into the working folder and opens it as the tested document. PreTest runs a chain of checks on
' that document and returns the first state that is not Ok. TestComplete restores the saved
' parameters and closes files. userParameters is filled in PreInit and read by Init and
' TestComplete, and document is opened in Init and read by PreTest, so the phases must run in that
' order. Each phase wraps unexpected exceptions in a WindowsApplicationException carrying a
' phase-specific error number.
Partial Friend Class AU3x8602
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveUserParameters in PreInit, then handed to SaveParamDocument in Init and to
    ''' both restore calls in TestComplete. If PreInit throws before that call, the field stays
    ''' Nothing for the later phases.
    ''' </summary>
    Private userParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Set by Documents.Open in Init. PreTest passes it to GetDocument, IsDocumentActive,
    ''' hasShapesOk and isEllipseOk, so it must be opened before PreTest runs.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing 'document à tester
    Private heightInitShape As Single
    Private widthInitShape As Single

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name, so the Paths used inside this class reads
    ''' and writes pioPaths directly. A call made through a base-typed reference reaches the base
    ''' member instead.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Pre-Init, Init"

    ''' <summary>
    ''' Returns the validation state unchanged when the application is not valid, skipping every
    ''' later step. Only a fully successful run falls through to MyBase.PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            ' Efface tous les fichiers du répertoire de travail + teste chemin et fichier source = Ecrit.trace...
            Dim preinitState As Client.Plugin.Base.AssignedUnit.ReadyState
            preinitState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' The check comes before EmptyTheFolder, so no file is deleted when the application
            ' validation fails.
            If preinitState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return preinitState
            End If
            ' Clearing this folder here leaves it empty before Init copies files and opens the
            ' working document.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.SourceFolder(Me.Resources, False))
            ' Reset le fichier "word.xml"
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)
            ' Sauvegarde des options d'Affichage de Word
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)
        Catch ex1 As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' A WindowsApplicationException is rethrown as is, keeping its stack and its own error
            ' number rather than being wrapped a second time. The end trace is written first so
            ' every start trace still has a matching end.
            Throw
        Catch ex As System.Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' tagged with the PreInit error number, and it is logged before being thrown.
            Dim ex2 As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU3x8602_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", ex2.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw ex2
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        ' Declared outside the Try so the Finally block can clear it on every exit path.
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        ' Copie le fichier source dans le répertoire de travail
        ' Ouvre le fichier word à tester issu du répertoire de travail
        Try

            Dim oFolderInfos As New Client.Plugin.Base.Component.FolderInfos
            ' Builds a copy request for a single file: the name read from File_SourceName_1 is
            ' copied into the working folder under the name read from File_DestinationName_1.
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)

            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' The opened path uses the same File_DestinationName_1 key as the copy, and PreTest
            ' rebuilds this path from that key too. The copy, the open and the later lookup only
            ' agree while these keys stay consistent.
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' The document is activated before ManageInitialView, which receives only Paths and no
            ' reference to the document.
            Me.document.Activate()
            ' Manage View
            My.Component.Init.ManageInitialView(Me.Paths)
            ' Save Param Document
            My.Component.Init.SaveParamDocument(Me.userParameters)

            ' Final Initialisation
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex1 As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim ex2 As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU3x8602_Init_Error
            Trace.TraceError(String.Concat("Error : ", ex2.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw ex2
        Finally
            ' Runs on success and also after either catch block has rethrown.
            oFileInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        ' Reached only when the copy, the open and all three Init component calls succeed.
        Return MyBase.Init()
    End Function

#End Region

#Region "Pre-Test, Test, TestComplete"

    ''' <summary>
    ''' Each check returns its state as soon as it is not Ok, so the first failing check decides the
    ''' result. The order matters: GetDocument and IsDocumentActive run before the bookmark, shape
    ''' and ellipse checks that read the document.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            ' One variable is reused for every check, and each result is tested right after its
            ' call.
            Dim pretestState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Contrôles Communs

            pretestState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If pretestState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pretestState
            End If

            ' The application is brought forward before the document is fetched and tested for
            ' activity.
            My.Component.ApplicationManager.Activate()

            ' Open the file to test
            pretestState = My.Component.PreTest.GetDocument(Me.Resources, Me.document, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If pretestState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pretestState
            End If

            ' Test if the working document is active
            pretestState = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)
            If pretestState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pretestState
            End If

            '1 VIEW INCORRECT
            pretestState = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If pretestState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pretestState
            End If

            '2 bookmarks
            pretestState = My.Component.PreTest.BookmarkExists(Me.Resources, Me.document, New String() {"e01"})
            If pretestState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pretestState
            End If

            'Tester qu'il y a bien 2 éléments dans le document
            pretestState = My.Component.PreTest.hasShapesOk(Me.Resources, Me.document)
            If pretestState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pretestState
            End If

            'Tester qu'il s'agit bien d'1 ellipse qui n'est pas celle du modèle
            pretestState = isEllipseOk(Me.document)
            If pretestState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pretestState
            End If


        Catch ex1 As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim ex2 As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType().ToString), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU3x8602_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", ex2.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw ex2
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        ' Reached only when every check above returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' On success the steps run in this order: restore the document parameters, close the working
    ''' file, close the other files, restore the user parameters, close the files in the working and
    ''' source folders, then run the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            Dim testCompleteState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Contrôles Communs
            testCompleteState = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            ' Every state other than Ok stops the phase. Only the None state first triggers
            ' closing the files in the working and source folders.
            If testCompleteState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If testCompleteState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Fermeture de tous les fichiers qui se trouve dans le répertoire de travail et les répertoires modèles
                    Dim closeAllFilesState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.SourceFolder(Me.Resources, False), Me.Resources)
                    ' When closing fails, the close state is returned in place of the None state.
                    If closeAllFilesState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return closeAllFilesState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return testCompleteState
            End If

            ' Restore Param Document
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            ' DDA 8550/8552 : Fermeture du document de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Fermeture de tous les fichiers des modules externes utilisés (sauf Write)
            testCompleteState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If testCompleteState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return testCompleteState
            End If

            ' Restore User Parameters
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)
            ' Fermeture de tous les fichiers qui se trouve dans le répertoire de travail et les répertoires modèles
            testCompleteState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.SourceFolder(Me.Resources, False), Me.Resources)
            If testCompleteState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return testCompleteState
            End If
            ' FinalTasks runs only after every close step above has returned Ok.
            testCompleteState = My.Component.TestComplete.FinalTasks(Me.Resources)
            If testCompleteState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return testCompleteState
            End If
        Catch ex1 As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim ex2 As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType().ToString), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU3x8602_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", ex2.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw ex2
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' Reached only when the common checks and every close step returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

    ''' <summary>
    ''' Each catch block tags its wrapped exception with one member of this enum. The values are
    ''' consecutive integers running from 74521815 for PreInit to 74521822, so each member maps to a
    ''' distinct error number.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU3x8602_PreInit_Error = 74521815
        AU3x8602_Init_Error = 74521816
        AU3x8602_InitComplete_Error = 74521817
        AU3x8602_PreTest_Error = 74521818
        AU3x8602_Test_Error = 74521819
        AU3x8602_TestComplete_Error = 74521820
        AU3x8602_isEllipseOk_Error = 74521821
        AU3x8602_ReturnSizeValues_Error = 74521822
    End Enum

End Class
