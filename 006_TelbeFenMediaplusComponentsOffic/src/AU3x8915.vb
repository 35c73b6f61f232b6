' Runs one graded Word exercise through the assigned-unit steps PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, which rely on running in that order. PreInit and Init empty and
' fill the folders, open a blank document and save the user's settings. InitComplete stores Word's
' AutoRecover save interval in a field and forces it to 0. Test grades the learner only on the
' interval value left set, and TestComplete closes documents, writes back the saved interval and
' settings, then cleans the folders. Every step keeps its start and end trace calls paired and
' wraps foreign exceptions with its own error number.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.Web
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Imports Microsoft.Office.Interop

Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

Friend Class AU3x8915
    Inherits AssignedUnitModel

#Region " Nummération des erreurs applicatives "
    ''' <summary>
    ''' Error numbers for wrapped exceptions, one per lifecycle step; by enum rules each member
    ''' after the first takes the previous value plus one.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8915_PreInit_Error = &H4711EC9
        AU3x8915_Init_Error
        AU3x8915_InitComplete_Error
        AU3x8915_PreTest_Error
        AU3x8915_Test_Error
        AU3x8915_TestComplete_Error
    End Enum
#End Region

#Region "Declarations des propriétés"

    ''' <summary>
    ''' Snapshot of user settings taken in PreInit; Init and TestComplete both pass it on, so if
    ''' PreInit has not run they receive Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters
#End Region

#Region "Win32"
#End Region

#Region "Propriétés obligatoires pour tout composant"

    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

#End Region

#Region "Propriétés"

    ''' <summary>
    ''' Shadows the base Paths member to expose the base field pioPaths typed as Component.Paths;
    ''' DirectCast throws if that field holds an incompatible type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Blank Word document opened in Init; this class never closes it itself, and Test only drops
    ''' the reference.
    ''' </summary>
    Dim document As Microsoft.Office.Interop.Word.Document = Nothing

#End Region

#Region "Etape de préinitialisation de l'UA (PreInit)"
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), NameOf(PreInit))

        Try
            Dim readyState As Base.AssignedUnit.ReadyState

            ' If the application check is not Ok, that state is handed back at once and no folder
            ' is emptied and no settings are saved.
            readyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreInit))
                Return readyState

            End If

            ' Empties the folder given by Paths(Resources, False) before the common tasks and the
            ' settings snapshot run.
            FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex1 As WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown with Throw to keep its stack trace, and only the end trace is written.
            TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreInit))
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with this step's error number and logged before being
            ' thrown.
            Dim ex1 As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré - initialisation de la classe : {0}", Me.GetType.ToString), ex)
            ex1.ErrorNumber = enuExceptionNumber.AU3x8915_PreInit_Error
            Trace.TraceError(String.Format("Error : {0}", ex1))

            TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreInit))
            Throw ex1

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreInit))
        ' The base class result is returned only after all local work has succeeded.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Etape d'initialisation de l'UA (Init)"
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), NameOf(Init))
        Try
            ' Copies the exercise source files into the working folder before the initial view is
            ' set up.
            FileSystem.FileCopy(New FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)})
            My.Component.Init.ManageInitialView(Me.Paths)

            ' Creation d'un document vierge pour eviter l'ouverture automatique d'un dialogue pour choix du modèle
            ' --> Microsoft Word 2003
            ' --> Microsoft Word 2010 et 2013
            Me.document = My.Component.ApplicationManager.Application.Documents.Add()
            ' Makes the new blank document the active one, so it is the one the learner sees
            ' first.
            Me.document.Activate()

            'Sauvegarde des options Microsoft Word
            My.Component.Init.SaveParamDocument(Me.userParameters)

            'Mise au bureau des raccourcis
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)


        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(Init))
            Throw

        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase d'initialisation de la classe : {0}", Me.GetType.ToString), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU3x8915_Init_Error
            Trace.TraceError(String.Format("Error : {0}", ex2))
            TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(Init))
            Throw ex2
        Finally


        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(Init))
        Return MyBase.Init()

    End Function

#End Region

#Region "Etape InitComplete"

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), NameOf(InitComplete))

        Try
            ' Keeps the learner's current interval before it is changed; TestComplete writes this
            ' value back.
            time = My.Component.ApplicationManager.Application.Options.SaveInterval
            My.Component.ApplicationManager.Application.Options.SaveInterval = 10
            ' The 10 written just before is overwritten at once, so the test starts with the
            ' interval at 0, the value Test scores 0 with the Html_Response_SRF message.
            My.Component.ApplicationManager.Application.Options.SaveInterval = 0
        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(InitComplete))
            Throw

        Catch ex As Exception
            Dim ex1 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex1.ErrorNumber = enuExceptionNumber.AU3x8915_InitComplete_Error
            Trace.TraceError("Error : " & ex1.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(InitComplete))
            Throw ex1
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(InitComplete))
        Return MyBase.InitComplete

    End Function


#End Region

#Region "Etape de préTest de l'UA (PreTest)"

    ''' <summary>
    ''' Holds the interval read in InitComplete; it stays 0, the Integer default, until InitComplete
    ''' reads it.
    ''' </summary>
    Private time As Integer


    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), NameOf(PreTest))

        Try
            Dim readyState As Base.AssignedUnit.ReadyState

            ' A non-Ok result from the common checks ends the step before Word is brought forward.
            readyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreTest))
                Return readyState
            End If

            ' Brings Word forward so the learner can work in it.
            My.Component.ApplicationManager.Activate()

        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreTest))
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU3x8915_PreTest_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreTest))
            Throw ex2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreTest))
        Return MyBase.PreTest

    End Function

#End Region

#Region "Etape du test de l'UA (Test)"

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState


        TraceHelp.DebutTrace(Me.GetType.ToString(), NameOf(Test))
        ' The new Result is assigned before the Try, so the caller's reference is replaced even
        ' when an exception follows.
        result = New Interfaces.AssignedUnit.Result

        Try
            ' Grading reads only the live interval. Left at 0, it gives score 0 with
            ' Html_Response_SRF. Any value other than 8, such as 5 or 10, gives score 0 with
            ' Html_Response_A. Exactly 8 gives score 100 with the well-done message. Every branch
            ' returns Ok, so the verdict lies in the score alone.
            If My.Component.ApplicationManager.Application.Options.SaveInterval = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(Test), "Html_Response_SRF")
                ' Returning from inside the Try still runs the Finally below, so the document
                ' reference is cleared on this path too.
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf My.Component.ApplicationManager.Application.Options.SaveInterval <> 8 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(Test), "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If
        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(Test))
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU3x8915_Test_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(Test))
            Throw ex2
        Finally
            ' Runs on every exit, including the early returns and thrown exceptions.
            Me.document = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(Test), "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


#End Region

#Region "Etape Test Complete"

    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), NameOf(TestComplete))

        Try
            Dim readyState As Base.AssignedUnit.ReadyState

            ' A non-Ok result from the common tasks ends the step before any restore work.
            readyState = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' For a None state the working and source folders are still cleaned; a failing
                ' clean-up result then takes the place of the None state.
                If readyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then


                    Dim closeReadyState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources),
                                                                                      Me.Paths(Me.Resources, False), Me.Resources)
                    If closeReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(TestComplete))
                        Return closeReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(TestComplete))
                ' Otherwise the original non-Ok state is returned, with the settings and interval
                ' left as the learner set them.
                Return readyState
            End If

            'Restaure des parametres utilisateur
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            'Fermeture des documents Word vide
            My.Component.TestComplete.CloseNewFiles()

            'Fermeture des documents Word restants
            readyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' If the remaining documents cannot be closed, the interval, the user parameters and
            ' the folders are all left unrestored.
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(TestComplete))
                Return readyState
            End If

            ' Rétablissement état Application
            My.Component.ApplicationManager.Application.Options.SaveInterval = Me.time

            ' User parameters are restored only after documents are closed and after the interval
            ' has been set back from the value InitComplete read.
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' Nettoyage du dossier de travail et du dossier des fichiers sources
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources),
                                                                              Me.Paths(Me.Resources, False), Me.Resources)
            ' A failed folder clean-up stops the step before FinalTasks runs.
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(TestComplete))
                Return readyState
            End If

            ' FinalTasks runs last, so it sees documents closed and settings restored.
            readyState = My.Component.TestComplete.FinalTasks(Me.Resources)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(TestComplete))
                Return readyState
            End If

        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(TestComplete))
            Throw
        Catch ex As Exception
            Dim ex1 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ex1.ErrorNumber = enuExceptionNumber.AU3x8915_TestComplete_Error
            Trace.TraceError("Error : " & ex1.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(TestComplete))
            Throw ex1
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(TestComplete))
        ' The base result is returned only when every step above reported Ok.
        Return MyBase.TestComplete
    End Function

#End Region

End Class
