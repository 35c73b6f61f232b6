' Runs one Word exercise unit in three phases that the base class calls: PreInit, Init and
' TestComplete. PreInit checks the application, empties a folder, runs common tasks and captures
' the user parameters. Init copies one source file into the working folder, opens the copy in Word
' and sets up the view. TestComplete checks that the work is finished, restores parameters and
' closes the files. userParameters is set only in PreInit, so PreInit has to complete before the
' other two phases can pass it on. Each phase traces its start and end and rethrows a
' WindowsApplicationException as it is; any other exception is wrapped with that phase's number.
Option Explicit On 

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component


Friend Class AU3x8301
    Inherits AssignedUnitModel

#Region "Constantes"

    ''' <summary>
    ''' Error numbers given to the wrapping WindowsApplicationException, so the phase that failed
    ''' can be told from the number alone.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU3x8301_PreInit_Error = 74521502
        AU3x8301_Init_Error = 74521503
        AU3x8301_InitComplete_Error = 74521504
        AU3x8301_PreTest_Error = 74521505
        AU3x8301_Test_Error = 74521506
        AU3x8301_TestComplete_Error = 74521507
    End Enum

#End Region

#Region "Membres privés"
    ''' <summary>
    ''' Filled by PreInit and handed to SaveParamDocument in Init and to both restore calls in
    ''' TestComplete; it stays Nothing if PreInit did not get that far.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set by Init to the copy opened from the working folder.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    Private documentManager As Tools.DocumentManager
#End Region

#Region "Constructeurs & Finaliseurs"

    Public Sub New()
        MyBase.New()
        documentManager = New Tools.DocumentManager()
    End Sub

#End Region

#Region "Proprietes d 'instance"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Dim e As System.Guid
            Return e
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the base field pioPaths; DirectCast throws InvalidCastException if that field
    ''' holds an object of another type.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return DirectCast(Me.pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property


#End Region

#Region "Méthodes d 'instance"


    ''' <summary>
    ''' Méthode qui est appeler automatiquement lors de l 'instance de AU3x8301
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyClass.GetType().ToString(), "PreInit")
        Try
            Dim readyState As AssignedUnit.ReadyState
            readyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Any state other than Ok is returned as it is, and the base PreInit is skipped.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.GetType().ToString(), "PreInit")
                Return readyState
            End If

            'Assurer la propreté du dossier Working
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Resources, False))


            'recuperation du nom de l'application
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)
            userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyClass.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyClass.GetType().ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU3x8301_PreInit_Error
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(MyClass.GetType().ToString(), "PreInit")
            Throw e
        End Try
        TraceHelp.FinTrace(MyClass.GetType().ToString(), "PreInit")
        ' Reached only when validation returned Ok and nothing threw; the final state comes from
        ' the base class.
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyClass.GetType().ToString(), "Init")
        Dim lstrFilesToDownload As FileInfos
        Try
            Dim folderInfos As New FolderInfos
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            folderInfos.DestinationFolder = Me.Paths.WorkingFolder(Resources)
            lstrFilesToDownload = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(lstrFilesToDownload)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            ' Ouverture du document Word
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' ManageInitialView and SaveParamDocument get no document reference, so this
            ' activation comes before them.
            document.Activate()
            'Arrangement de la page
            My.Component.Init.ManageInitialView(Me.Paths)
            'Sauvegarde des parametres utilisateur
            My.Component.Init.SaveParamDocument(Me.userParameters)
            'tache finale
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyClass.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyClass.GetType().ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU3x8301_Init_Error
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(MyClass.GetType().ToString(), "Init")
            Throw e
        Finally
            ' Runs whether the copy and open succeeded or threw.
            lstrFilesToDownload = Nothing
        End Try
        TraceHelp.FinTrace(MyClass.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' contrôler que traitement est terminé correctement
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyClass.GetType().ToString(), "TestComplete")
        Try

            Dim state As AssignedUnit.ReadyState
            state = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            ' Any state other than Ok ends the method here, before any restore or close step.
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' que ce passera - t'il si le livre est encore ouverte
                If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As AssignedUnit.ReadyState
                    closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
                    If Not closeState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(MyClass.GetType().ToString(), "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(MyClass.GetType().ToString(), "TestComplete")
                Return state
            End If

            'restaure param doc 
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)
            'Fermer le Working FIle
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Fermer les autres documents non enregistrés
            state = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A failure here returns before RestoreUserParameters, so the user parameters are
            ' restored only once the other documents have closed.
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.GetType().ToString(), "TestComplete")
                Return state
            End If

            'restaure les parametres utilisateur modifié pas jalralor 
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' Second sweep of the same two folders, done after the user parameters are back in
            ' place.
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.GetType().ToString(), "TestComplete")
                Return state
            End If

            ' Last check of the phase; its non-Ok state reaches the caller directly.
            state = My.Component.TestComplete.FinalTasks(Me.Resources)
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.GetType().ToString(), "TestComplete")
                Return state
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyClass.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyClass.GetType().ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU3x8301_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(MyClass.GetType().ToString(), "TestComplete")
            Throw e
        End Try
        TraceHelp.FinTrace(MyClass.GetType().ToString(), "TestComplete")
        ' Reached only when every step above returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
