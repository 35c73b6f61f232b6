Imports TelbeFen.Common.CoreExceptions
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component.Paths
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Messenger
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports BaseComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' Exercise step with four phases: PreInit checks the application, clears the working folder
''' and saves user settings. Init copies and opens the exercise document. PreTest validates the
''' open document. TestComplete restores settings and closes files.
''' </summary>
Friend Class AU3x8107
    Inherits AssignedUnitModel

#Region " Variables locales "

#Region " Constantes "

#End Region

#Region " Modules "

#End Region

#Region " Variables "

    ''' <summary>
    ''' Liste des paramètres utilisateurs
    ''' </summary>
    ''' <remarks></remarks>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Document manipulé lors du test
    ''' </summary>
    ''' <remarks></remarks>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing


    ''' <summary>
    ''' Module securisant l'accès aux pages
    ''' </summary>
    ''' <remarks></remarks>
    Private documentManager As Tools.DocumentManager = New Tools.DocumentManager()

#End Region

#Region " Exceptions "
    ''' <summary>
    ''' Each wrapped exception carries one of these values, so a logged error number shows which
    ''' phase of this class failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8107_PreInit_Error = &H4711AB3
        AU3x8107_Init_Error = &H4711AB4
        AU3x8107_InitComplete_Error = &H4711AB5
        AU3x8107_PreTest_Error = &H4711AB6
        AU3x8107_Test_Error = &H4711AB7

        AU3x8107_TestComplete_Error = &H4711AB8
    End Enum
#End Region

#End Region

#Region " Propriétés "

    ''' <summary>
    ''' Identifiant unique de 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Repertoires du composants
    ''' </summary>
    ''' <remarks></remarks>
    Protected Property Paths() As Component.Paths
        Get
            ' DirectCast throws if pioPaths holds an object of another type. Nothing passes
            ' through as Nothing, and every Paths access below then fails.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methodes "

    ''' <summary>
    ''' Prétraitement de la classe
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' A WindowsApplicationException is rethrown unchanged and keeps its own ErrorNumber.
        ' Any other exception is wrapped and tagged with this phase's number. The same pattern
        ' is used in every phase below.
        Try

            ' Traitement spécifique à 'AU3x8107'  
            ' ---------------------------------------------
            Dim rs As AssignedUnit.ReadyState

            ' -- Je vérifie sommairement que l'application 'X' utilisée par la classe est 
            '    bien la dernière version disponible
            rs = My.Component.PreInit.IsValidApplication(Resources)
            ' Returning here skips emptying the working folder, so nothing is deleted when the
            ' application check fails.
            If rs.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rs
            End If

            'Clean working folder
            BaseComponent.FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))

            ' Traitement spécifique à 'AU1x101'
            ' -----------------------------------------
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, au101)


            ' PreInit must run before Init and TestComplete. Otherwise userParameters is still
            ' Nothing when SaveParamDocument and the two restore calls receive it.
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Fwk_Exception
            Throw
        Catch ex As Exception
            ' Exception
            Dim fwkEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            fwkEx.ErrorNumber = enuExceptionNumber.AU3x8107_PreInit_Error
            Trace.TraceError("Error : " & fwkEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw fwkEx
        End Try

        ' Every exit path, early returns and catch blocks included, closes the trace exactly
        ' once.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Retourne le statut d'erreur
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialisation de la classe
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' Traitement spécifique à 'AU3x8107' 
            ' ---------------------------------------------

            Dim copyInfos As New BaseComponent.FolderInfos
            ' The working folder was emptied in PreInit. The copy has to complete before the
            ' document is opened from that folder.
            With copyInfos
                .SourceFolder = Paths.SourceFilePath
                .DestinationFolder = Paths.WorkingFolder(Resources)

                ' SourceFile(s) will be copied in the destination Folder
                Dim sourceFile As New BaseComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
                ' The destination name from File_DestinationName_1 is the one later opened and
                ' looked up again in PreTest. All three must resolve to the same working file.
                .FileInfosList.Add(sourceFile)

                ' Execute copy file
                BaseComponent.FileSystem.FileCopy(copyInfos)


                ' on utilise le fichier de travail

                document = My.Component.ApplicationManager.Application.Documents.Open(FileName:=Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

                ' The opened document is made active before the initial view is set, so the
                ' view settings apply to it.
                document.Activate()


                My.Component.Init.ManageInitialView(Paths) 'set the initial view (header, footer, text boundaries)

                ' The document settings recorded here go into userParameters, and
                ' RestoreParamDocument puts them back in TestComplete.
                My.Component.Init.SaveParamDocument(userParameters)


                ' Execute common final tasks
                My.Component.Init.FinalTasks(Resources, Paths)

            End With

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            ' Fwk_Exception
            Throw
        Catch ex As Exception
            ' Exception
            Dim fwkEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            fwkEx.ErrorNumber = enuExceptionNumber.AU3x8107_Init_Error
            Trace.TraceError("Error : " & fwkEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw fwkEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Retourne le statut d'erreur
        Return MyBase.Init()

    End Function


    ''' <summary>
    ''' Prétraitement de la classe
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Traitement spécifique à 'AU3x8107'
            ' ---------------------------------------------

            Dim rs As AssignedUnit.ReadyState

            ' -- Je vérifie sommairement que l'application 'X' utilisée par la classe est 
            '    bien la dernière version disponible
            rs = My.Component.PreTest.CommonTasks(Resources, False)
            ' PreTest stops at the first check that is not Ready and returns that state. The
            ' base PreTest runs only when every check passes.
            If rs.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If


            ' Traitement spécifique à 'AU1x101' 
            ' ---------------------------------------------

            ' activer l'application

            My.Component.ApplicationManager.Activate()

            ' Activer un document

            rs = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If rs.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            rs = My.Component.PreTest.IsDocumentActive(Resources, document)
            If rs.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If


            ' On failure the view check runs a second time to build the return value, so the
            ' state returned comes from that second call, not from the one tested here.
            If My.Component.PreTest.ViewIncorrect(Resources).ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return My.Component.PreTest.ViewIncorrect(Resources)
            End If

            'verifier que le fichier de controle contien TOUT les signets

            If My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01"}).ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01"})
            End If


            ' Numbering is checked through documentManager, the same instance for the whole
            ' life of this object. A failing result is again produced by a second call.
            If My.Component.PreTest.IsNumberparagraphOK(Resources, document, documentManager).ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return My.Component.PreTest.IsNumberparagraphOK(Resources, document, documentManager)
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            ' Fwk_Exception
            Throw
        Catch ex As Exception
            ' Exception
            Dim fwkEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            fwkEx.ErrorNumber = enuExceptionNumber.AU3x8107_PreTest_Error
            Trace.TraceError("Error " & fwkEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw fwkEx
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Retourne le statut d'erreur
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Nettoyage de la classe en fin de test
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState



        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim rs As AssignedUnit.ReadyState

            ' -- Je Vérifie si l'application X utilisée par la classe est bien active
            rs = My.Component.TestComplete.CommonTasks(Resources)
            ' Restoring settings and closing files below is skipped whenever the common checks
            ' are not Ready.
            If rs.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' Only NotReady closes the files left in the working and source folders before
                ' returning. Any other non-Ready state returns at once and leaves them open.
                If rs.ReadyState = AssignedUnit.ReadyState.enuReadyState.None Then
                    ' -- Le traitement de fin de classe est bloqué par le test du développeur
                    ' je referme tous les documents dans le dossier de travail
                    ' Executons les actions de fermeture des fichiers et dossier créés
                    Dim rsClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
                    If rsClose.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rsClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If

            ' Traitement spécifique à 'AU3x8107'
            ' ---------------------------------------------

            My.Component.TestComplete.RestoreParamDocument(userParameters)


            ' Document settings are restored before this close, while the working document is
            ' still open. Only afterwards are the other files closed and the window settings
            ' restored.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1) 'close the working document 

            rs = My.Component.TestComplete.CloseOtherFiles(Resources)
            If rs.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If

            'restore the user windows size
            My.Component.TestComplete.RestoreUserParameters(userParameters)


            ' Executons les actions de fermeture des fichiers et dossier créés
            rs = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
            If rs.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If

            ' Final tasks run last, only after every file in the working and source folders
            ' has been closed.
            rs = My.Component.TestComplete.FinalTasks(Resources)
            If rs.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            ' Fwk_Exception
            Throw
        Catch ex As Exception
            ' Exception
            Dim fwkEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            fwkEx.ErrorNumber = enuExceptionNumber.AU3x8107_TestComplete_Error
            Trace.TraceError("Error : " & fwkEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw fwkEx
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Retourne le statut d'erreur
        Return MyBase.TestComplete()
    End Function

#End Region


End Class
