Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

''' <summary>
''' Each phase below follows one pattern. A WindowsApplicationException is rethrown unchanged so
''' it keeps its own ErrorNumber. Any other exception is wrapped with the error number for that
''' phase. A state other than ReadyToInit is returned as is, and the base method is then not
''' called.
''' </summary>
Friend Class AU3x8411
    Inherits AssignedUnitModel

#Region "Exceptions Enum"
    ''' <summary>
    ''' One distinct number per phase, so a failure can be traced to the phase that raised it.
    ''' Keep the values unique.
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Une erreur est survenue durant la phase pre-Initialisation de l'UM
        ''' </summary>
        AU3x8411_PreInit_Error = 74521663

        ''' <summary>
        ''' Une erreur est survenue durant la phase d'Initialisation de l'UM
        ''' </summary>
        AU3x8411_Init_Error = 74521664

        ''' <summary>
        ''' Une erreur est survenue durant la phase InitComplete de l'UM
        ''' </summary>
        AU3x8411_InitComplete_Error = 74521665

        ''' <summary>
        ''' Une erreur est survenue durant la phase de pré-test de l'UM
        ''' </summary>
        AU3x8411_PreTest_Error = 74521666

        ''' <summary>
        ''' Une erreur est survenue durant la phase de test de l'UM
        ''' </summary>
        AU3x8411_Test_Error = 74521667

        ''' <summary>
        ''' Une erreur est survenue durant la phase de testcomplete de l'UM
        ''' </summary>
        AU3x8411_TestComplete_Error = 74521668
    End Enum
#End Region

    ''' <summary>
    ''' Assigned only in PreInit, and only once the application check has passed. Init saves
    ''' document settings into it, and TestComplete restores from it.
    ''' </summary>
    Private userParameters As UserParameters
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

#Region "Propriétés"
    ''' <summary>
    ''' Propriété protégée pour que les héritiers puissent
    ''' redéfinir les valeurs.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            ' DirectCast throws InvalidCastException if pioPaths holds another type.
            Return DirectCast(Me.pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Retourne le GUID de cette classe
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim emptyGuid As System.Guid
            Return emptyGuid
        End Get
    End Property
#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Les différentes taches pour l'étape PreInit
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Tache PreInit 
            Dim state As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' An early return here skips emptying the folder and saving user parameters, so
            ' nothing is deleted or recorded for a rejected application.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            ' Emptied before Init copies files, so no leftovers from an earlier run stay
            ' beside the fresh copies.
            FileSystem.EmptyTheFolder(Me.Paths(Resources, False))

            'tache CommonTasks PreInit
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, _
                                Resources, Nothing)             'Réalise les tâches communes a tout/plusieurs AU pour le PreInit


            'Sauvegarde des paramètres sensibles de l'utilisateur (registre)
            'On en profitera pour les passer en paramètre à l'AU 
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Throw without an argument keeps the original stack trace and error number.
            Throw
        Catch ex As Exception
            ' The original exception is kept as the inner exception.
            Dim exc As New WindowsApplicationException( _
                                                        "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                                        Me.GetType.ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x8411_PreInit_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only after user parameters were saved. The trace is closed before the base
        ' result is returned.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Les différentes taches pour l'étape Init
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so that the Finally block can clear them.
        Dim fileToCopy As FileInfos
        Dim fileToCopy2 As FileInfos
        Try
            'Copie les fichiers de l'AU dans le répertoire de travail
            Dim folderToCopy As New FolderInfos With {
                                                .SourceFolder = Me.Paths.SourceFilePath,
                                                .DestinationFolder = Me.Paths.WorkingFolder(Resources)}
            fileToCopy = New FileInfos( _
                                                Resources.GetStringValue("File_SourceName_2"), _
                                                Resources.GetStringValue("File_DestinationName_2"))
            folderToCopy.FileInfosList.Add(fileToCopy)
            FileSystem.FileCopy(folderToCopy)

            ' A new FolderInfos is built so the first file is not copied a second time into
            ' the Coremedia folder.
            folderToCopy = New FolderInfos With {
                                                .SourceFolder = Me.Paths.SourceFilePath,
                                                .DestinationFolder = Me.Paths.SourceFolder(Resources, False)}
            fileToCopy2 = New FileInfos( _
                                                Resources.GetStringValue("File_SourceName_1"), _
                                                Resources.GetStringValue("File_DestinationName_1"))
            folderToCopy.FileInfosList.Add(fileToCopy2)
            FileSystem.FileCopy(folderToCopy)


            'Ajout de l'instrumentation : Forcer la vue Web
            My.Component.Init.ManageInitialView(Me.Paths)

            'Ouvre un document Word vierge pour pouvoir appliquer des paramètres (vue, etc.)
            Me.document = My.Component.ApplicationManager.Application.Documents.Add()
            ' SaveParamDocument takes no document argument and runs next, so the blank
            ' document is made active first.
            Me.document.Activate()

            'Paramètre l'Instrumentation : Vue web
            My.Component.Init.SaveParamDocument(Me.userParameters)

            'Tâches finales
            My.Component.Init.FinalTasks(Resources, Me.Paths)


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                Me.GetType.ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x8411_Init_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exc
        Finally
            ' Runs whether the copies succeed or throw.
            fileToCopy = Nothing
            fileToCopy2 = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Les différentes taches pour l'étape InitComplete
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim exc As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                Me.GetType.ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x8411_InitComplete_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function


    ''' <summary>
    ''' Les différentes taches pour l'étape PreTest
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Tache CommonTasks PreTest
            Dim state As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            ' ReadyToInit is the value meaning "continue" in every phase, including this one.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Runs only when the common tasks allowed the phase to continue.
            My.Component.ApplicationManager.Activate()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & _
                Me.GetType.ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x8411_PreTest_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Les différentes taches pour l'étape TestComplete
    ''' </summary>
    Public Overrides Function TestComplete() _
        As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Tache CommonTasks du TestComplete
            Dim state As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' In the Init state, files in the working and Coremedia folders are closed
                ' before returning. If that close fails, its state is returned instead of
                ' state. Any other non-ready state is returned without closing anything.
                If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders( _
                        Me.Paths.WorkingFolder(Resources), _
                        Me.Paths.SourceFolder(Resources, False), _
                        Resources _
                    )

                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If


            'Restaure les paramètres IHM du document
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            'Fermer le document si il est encore ouvert
            My.Component.TestComplete.CloseWorkingFile(Resources, 2)

            'Fermer tous les autres
            My.Component.TestComplete.CloseNewFiles()

            ' Order matters from here. Document settings are restored while the application is
            ' still open. Then working, new and other files are closed, user parameters are
            ' restored, and the application quits.
            state = My.Component.TestComplete.CloseOtherFiles(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Returning here leaves the user parameters unrestored and the application
                ' running.
                Return state
            End If

            'Restaure les paramètres utilisateurs sur lequel on a travaillé
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Quitte l'application
            My.Component.ApplicationManager.QuitApplication()

            ' A second pass over both folders after quitting. It uses the same call as the
            ' Init-state branch above.
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders( _
                Me.Paths.WorkingFolder(Resources), _
                Me.Paths.SourceFolder(Resources, False), _
                Resources _
            )

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            'Tache finale pour l'état d'initialisation TESTCOMPLETE
            state = My.Component.TestComplete.FinalTasks(Resources)
            ' Final tasks run only when every earlier step returned ReadyToInit.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                Me.GetType.ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x8411_TestComplete_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete is reached only when all the steps above returned ReadyToInit.
        Return MyBase.TestComplete()
    End Function


#End Region
End Class
