' Runs one assigned unit through a staged lifecycle on a Word document. PreInit validates the
' application, empties the work folders and saves the user settings. Init copies a source file
' into a working folder, then opens and activates the copy. InitComplete records its paragraph
' count, and PreTest re-checks focus, document, view, bookmarks and that count. TestComplete
' restores settings, closes files and runs the final cleanup. The fields carry state between
' stages, so the stages must run in that order, and each overridden stage wraps unexpected
' exceptions with its own error number and closes its trace on every exit path.
Imports TelbeFen.Mediaplus.Client.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.Identity
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.MiseEnPage.Word
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports System.Web
Imports TelbeFen.Common.Identity
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.My
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Friend Class AU3x8404
    Inherits AssignedUnitModel
#Region "Constantes"
    ''' <summary>
    ''' One error number per stage. The generic catch block of each stage stamps its own value on
    ''' the wrapping exception, so a caller can tell which stage failed even where the message text
    ''' is shared.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8404_PreInit_Error = 74521620
        AU3x8404_Init_Error = 74521621
        AU3x8404_InitComplete_Error = 74521622
        AU3x8404_PreTest_Error = 74521623
        AU3x8404_Test_Error = 74521624
        AU3x8404_TestComplete_Error = 74521625
    End Enum
#End Region
#Region "Déclaration des variables"
    ''' <summary>
    ''' Stays Nothing until PreInit reaches SaveUserParameters. It is then handed to
    ''' SaveParamDocument in Init and to both restore calls in TestComplete.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance. InitComplete writes ParagraphsCount into it, and PreTest passes
    ''' it to IsNumberparagraphOK together with the current document.
    ''' </summary>
    Private documentManager As New Tools.DocumentManager
    ''' <summary>
    ''' Nothing until Init opens the working copy. InitComplete dereferences it without a check, so
    ''' calling InitComplete before a successful Init ends in the generic catch and an
    ''' InitComplete_Error.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

#End Region
#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property
    ''' <summary>
    ''' Reads and writes the inherited pioPaths field. This property takes no parameters, so calls
    ''' written as Paths(Resources, False) pass their arguments to the returned Component.Paths
    ''' object.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property


#End Region

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Préinit commune
            Dim enuReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Any non-Ok state from the application check is returned before anything on disk is
            ' touched. The folder emptying and the saving of user settings are then skipped, and
            ' userParameters stays Nothing.
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReadyState
            End If

            'Creation des dossiers de travail dans le répertoire EcoDev et suppression de leurs contenus
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

            'preinit commune 2
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'sauvegarder les paramètres utilisateurs
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown as is,
            ' keeping its own error number. Only other exception types are wrapped below.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim wae As WindowsApplicationException
            wae = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8404_PreInit_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only when every step above finished without an early return
        ' or an exception.
        Return MyBase.PreInit

    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so that the Finally block can reach it.
        Dim fileInfos As FileInfos
        Try

            'Copie source
            Dim folderInfos As New FolderInfos
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.WorkingFolder(Resources)
            ' The destination name comes from the same resource key that is used again to open the
            ' copy and to locate it in PreTest. That key therefore decides which file every later
            ' stage works on.
            fileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            'Ouverture du fichier depuis un dossier jalralor (destination)
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activation comes before the view and document-parameter steps, and neither of those
            ' steps is given the document object.
            document.Activate()

            ' Gestion de la vue d'initialisation
            My.Component.Init.ManageInitialView(Paths)

            'sauvegarder les paramètres du document
            My.Component.Init.SaveParamDocument(userParameters)

            'init finale commune
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As WindowsApplicationException
            wae = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8404_Init_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            ' Runs on success and on failure, so the local reference is cleared in both cases.
            fileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Takes the baseline paragraph count right after initialisation, so that PreTest can compare
    ''' against it. The error message is the same as Init's, and only the error number tells the two
    ''' stages apart.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Récupérer le nombre de paragraphes
            documentManager.ParagraphsCount = document.Paragraphs.Count

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As WindowsApplicationException
            wae = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8404_InitComplete_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' The checks run in a fixed sequence, and the first non-Ok state is returned at once without
    ''' running the later checks. For example, if the view check fails, the bookmark and paragraph
    ''' checks never run.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            'Vérifications pretest
            Dim enuReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            'Redonner le focus au bon document avant de commencer le pretest 
            'le user peut avoir remis le focus vers un autre document qui n ' est pas concerné
            My.Component.ApplicationManager.Activate()

            ' Given the document field and the expected path of the working copy, which is built
            ' from the same destination resource key as in Init.
            enuReadyState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            'Controler si le document est l'actif via la methode commune IsActiveDocument
            enuReadyState = My.Component.PreTest.IsDocumentActive(Resources, document)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            'verifier que la vue est ok
            enuReadyState = My.Component.PreTest.ViewIncorrect(Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            'Présence du bookmark e01, s01 et s02
            enuReadyState = My.Component.PreTest.BookmarkExists(Resources, document, {"e01", "s01", "s02"})
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            'Verifier que le nombre de paragraphe est le même dans la copie
            enuReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, document, documentManager)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As WindowsApplicationException
            wae = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8404_PreTest_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every check returned Ok.
        Return MyBase.PreTest

    End Function

    Function Test() As Client.Plugin.Base.AssignedUnit.ReadyState ' ne pas supprimer

    End Function
    ''' <summary>
    ''' Runs the teardown in order: restore the document settings, close the working file, close the
    ''' other files, restore the user settings, close the work-folder files, then run FinalTasks. It
    ''' stops at the first non-Ok state.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim enuReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            ' A non-Ok state from CommonTasks ends the stage. Only a None state first closes every
            ' file in the work folders. If that close fails, its own state is returned instead of
            ' None. Any other non-Ok state is returned without closing anything.
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If enuReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Fermer tous les fichiers des dossiers jalralor et avancé
                    Dim closeReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If closeReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            'Restaurer les paramètres du document
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            'Fermer le fichier jalralor de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermer tous les fichiers restants
            enuReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            'Restaurer les paramètres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(userParameters)


            'Fermer tous les fichiers des dossiers jalralor et avancé
            enuReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If


            'Suppression des dossiers dans EcoDev
            enuReadyState = My.Component.TestComplete.FinalTasks(Resources)

            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As WindowsApplicationException
            wae = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8404_TestComplete_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every teardown step returned Ok.
        Return MyBase.TestComplete
    End Function


End Class
