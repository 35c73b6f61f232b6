' Runs one PowerPoint exercise through the AssignedUnitModel phases. PreInit checks the
' environment and saves user settings, and Init copies and opens the working file. InitComplete
' positions and saves it, PreTest validates it, Test scores its slide size, and TestComplete
' restores settings and closes files. The phases share two fields, so they must run in that order:
' userParameters is filled in PreInit and used until TestComplete, and presentation is opened in
' Init and read until TestComplete clears it. Each phase returns the first non-Ok ReadyState it
' meets, otherwise the base result, and wraps unexpected exceptions with a phase-specific error
' number.
Option Strict On
Option Explicit On

Imports Microsoft.Office.Core
Imports System.Windows.Automation
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Component = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports powerpoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' An instance holds state from one phase call to the next, so a single instance must serve a whole
''' run; a fresh instance starts with no opened presentation and no saved settings.
''' </summary>
Friend Class AU2x6118
    Inherits AssignedUnitModel

#Region "Proprietes"

    ''' <summary>
    ''' Snapshot of the user's PowerPoint settings taken in PreInit. Init adds presentation-specific
    ''' settings to it, and TestComplete hands it back to the restore helpers.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Working copy opened in Init; it stays Nothing before that. If Test runs while it is Nothing,
    ''' the slide-size read raises NullReferenceException, which ends up wrapped as the Test error.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get
    End Property

#Region "Paths property to public -> protected (evite avertissement OS"

    Protected Shadows Property Paths() As Component.Paths
        Get
            ' CType raises InvalidCastException if the base field holds a paths object of another
            ' type. The shadowing property only narrows type and access; the value itself still
            ' lives in the base class field, so base code sees the same object.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property

#End Region

#End Region

#Region "Methodes"

    ''' ----------------------------------------------------------------------------------------
    ''' <summary>
    ''' Methode permettant de PreInitialiser l'unite d'assimilation 
    ''' </summary>
    ''' ----------------------------------------------------------------------------------------
    Public Overrides Function PreInit() As ReadyState
        ' Every exit path, including each early return and each catch, calls FinTrace, so begin
        ' and end trace entries stay paired.
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim oResult As AssignedUnit.ReadyState
            ' Verification de la version de l'application reelement installee
            oResult = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' The checks run in order and stop at the first failure. When the application is
            ' missing or a dialog is open, the common settings and the user-parameter snapshot are
            ' never taken.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oResult
            End If
            ' Verification que les boites de dialogues de Cours à Options sont fermees
            oResult = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oResult
            End If
            ' Réglages communs, insertion en début d'unité
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Paths, Nothing)
            ' Sauvegarde des paramètres utilisateur
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
            ' Code spécifique à ce document
            oResult = My.Component.PreInit.FinalTasks(Me.Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oResult
            End If
        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack trace and the error number of exceptions the
            ' helpers already raised as WindowsApplicationException.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped, so the caller always receives a
            ' WindowsApplicationException whose ErrorNumber names the failing phase and whose
            ' inner exception keeps the cause.
            Dim wae As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU2x6118_PreInit_Error)
            Trace.TraceError("Error : " & wae.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok; the final state then comes from the base
        ' implementation.
        Return MyBase.PreInit
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Methode permettant d'Initialiser l'unite d'assimilation 
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside Try so the Finally block can clear them.
        Dim folderinfo As FileInfos
        Dim oFolderInfos As FolderInfos
        Try
            ' Common setup is checked before any copy, so a non-Ok state here returns before
            ' anything is written to the destination folder.
            Dim rReadyState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Paths)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return rReadyState
            End If
            ' Copie du dossier Source vers le dossier Destination
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) is the working folder; TestComplete passes the same expression to
            ' CloseAllFilesInJalralorFolders, so the copy and the cleanup target one folder.
            oFolderInfos.DestinationFolder = Paths(Resources)
            ' Copie du fichier 1
            folderinfo = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(folderinfo)
            FileSystem.FileCopy(oFolderInfos, False)
            ' Ouverture du fichier via PowerPoint
            My.Component.ApplicationManager.Application.Activate()
            ' Arguments follow PowerPoint's Open order of ReadOnly, Untitled and WithWindow. The
            ' copy is therefore opened editable, under its own file name and in a window.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Me.Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            If Not presentation Is Nothing Then
                ' ActiveWindow is taken to be the window just opened; maximizing is skipped when
                ' Open returned Nothing.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If
            ' Sauvegarde des paramètres utilisateur spécifiques à PowerPoint
            My.Component.Init.SaveParamPresentation(userParameters)
            ' Réglages communs, insertion en fin d'unité
            My.Component.Init.FinalTasks(Me.Resources, Paths, userParameters)
        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU2x6118_Init_Error)
            Trace.TraceError("Error : " & wae.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            ' Only these local references are dropped; the presentation field stays set for the
            ' later phases.
            oFolderInfos = Nothing
            folderinfo = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Methode permettant d'initialiser completement l'unite d'assimilation 
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Reglages communs
            My.Component.InitComplete.CommonTasks(presentation)
            ' Activation de la premiere slide en vu normal
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)
            ' Saves whatever presentation PowerPoint has active, through the ribbon command. It
            ' runs after CommonTasks and ActiveSlide, so their changes are written to the working
            ' copy.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            ' Reglages communs du document, insertion en fin d'unite
            Dim rResult As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Paths)
            ' FinalTasks is the only step in this phase whose state is checked; the earlier calls
            ' report problems only by throwing.
            If rResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rResult
            End If
        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU2x6118_InitComplete_Error)
            Trace.TraceError("Error : " & wae.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Methode permettant d'avoir un pre test permettant de valider ou pas la possibilite
    ''' d'effectuer correctement le test 
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' PreTest gates scoring. Each check returns its non-Ok state directly, and the
            ' remaining checks are skipped.
            Dim oReadyState As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Recuperation de la presentation prete a etre testee
            My.Component.ApplicationManager.Activate(False)
            ' Looks the presentation up by the same destination file name used in Init, passing
            ' the field that the following checks and Test read.
            oReadyState = My.Component.PreTest.GetPresentation(Me.Resources, Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Verification que la presentation a récupérer est bien active.
            oReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Verification du tag JALRALOR
            oReadyState = My.Component.PreTest.TagOk(Me.Resources, presentation)
            ' The tag and slide checks run only after GetPresentation and IsPresentationActive
            ' returned Ok, so they read a presentation those steps accepted.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Verification des slides
            oReadyState = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 5)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Reglages communs. Effectue toutes les verifications du PreTest, non modifiable
            oReadyState = My.Component.PreTest.FinalTasks(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU2x6118_PreTest_Error)
            Trace.TraceError("Error : " & wae.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Methode permettant d'effeectuer le test concernant l'unite d'assimilation 
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is replaced before Try, so the caller gets a fresh Result even when an exception
        ' follows.
        result = New Result
        Try
            ' The only criterion is the page setup's slide size. Anything other than A4 paper
            ' scores 0 with the Html_Response_A message, and A4 scores 100. For example, a deck
            ' set to 16:9 on-screen size is not ppSlideSizeA4Paper, so it fails.
            If presentation.PageSetup.SlideSize <> Microsoft.Office.Interop.PowerPoint.PpSlideSizeType.ppSlideSizeA4Paper Then
                ' Test echoue
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A failed check still returns Ok. ReadyState reports that the test ran, while
                ' Score and Message carry the outcome.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If
        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU2x6118_Test_Error)
            Trace.TraceError("Error : " & wae.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Reached only on the A4 branch, so the trace records Ok as the outcome.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Methode permettant de terminer le test concernez par l'unite d'assimilation
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Réglage communs liés à TestComplete
            Dim oResult As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A non-Ok state from CommonTasks takes a short cleanup path. When the state is None,
            ' the working and template folders are closed first; any other non-Ok state goes
            ' straight to restoring application settings and returning.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' S'il reste une boite de dialogue PowerPoint ouverte il faut la fermer avant de fermer PowerPoint.
                If oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Same folder pair as the normal path below. If closing fails, application
                    ' settings are still restored before the close failure is returned in place of
                    ' the CommonTasks state.
                    Dim oCloseResult As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If oCloseResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseResult
                    End If
                End If
                ' Restauration des paramètres utilisateur PowerPoint. Il faut le faire maintenant sinon nous n'avons joué que
                ' sur le BaseImplicate
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' After a successful close, the CommonTasks state is returned, not the close
                ' result.
                Return oResult
            End If
            ' Restoration des parametres utilisateur Powerpoint
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            ' Fermer de tous les fichiers
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            ' Presentation settings were restored while the working file was still open. Only
            ' CloseOtherFiles reports a state here; the CloseWorkingFile result is not checked.
            oResult = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If
            ' Restauration des paramètres utilisateur PowerPoint. Il faut le faire maintenant sinon nous n'avons joué que
            ' sur le BaseImplicate
            My.Component.TestComplete.RestoreParamApplication(userParameters)
            ' Fermer tous les fichiers PowerPoint dans le dossier de travail et Template
            oResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If
            ' En cas de test rejoué et lorsque la présentation à fermer était hidden, il ne faut pas fermer PowerPoint
            ' mais l'affichage de la présentation
            My.Component.TestComplete.QuitAppForHiddenPresentation()
            ' Reglages communs, insertion en fin d'unite
            oResult = My.Component.TestComplete.FinalTasks(Me.Resources, Paths)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If
        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU2x6118_TestComplete_Error)
            Trace.TraceError("Error : " & wae.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        Finally
            ' Ajout de pointeur, afin être sur de libérer certaines mémoires
            presentation = Nothing
        End Try
        ' The Finally block has already cleared presentation, on early returns and exceptions too,
        ' so a replayed run must go through Init again before PreTest or Test.
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

    ''' <summary>
    ''' Consecutive codes, one per phase. Each phase's general catch sets one as ErrorNumber on the
    ''' wrapping exception, so the code alone shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6118_PreInit_Error = 22492512
        AU2x6118_Init_Error = 22492513
        AU2x6118_InitComplete_Error = 22492514
        AU2x6118_PreTest_Error = 22492515
        AU2x6118_Test_Error = 22492516
        AU2x6118_TestComplete_Error = 22492517
    End Enum

End Class
