' Runs a staged check of one Access exercise through PreInit, Init, InitComplete, PreTest, Test
' and TestComplete, which the host calls in that order. PreInit validates the application, empties
' the working folder and saves user parameters. Init copies one source file into that folder and
' opens it in Access, and InitComplete opens a form from it in design view. Test scores 100 or 0
' from the database theme, and TestComplete restores the parameters saved in PreInit and closes
' the files. Every stage traces its start and end, stops early on a non-Ok ready state and tags
' unexpected exceptions with its own error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces


''' <summary>
''' Each stage calls shared My.Component helpers in a fixed order and finishes by calling the base
''' implementation. The exception is Test, which builds its own ready state.
''' </summary>
Friend Class AU1x8423
    Inherits AssignedUnitModel

    Public Overrides ReadOnly Property [Guid]() As System.Guid
        Get

        End Get
    End Property

#Region " Exception numbers"
    ''' <summary>
    ''' Enumeration of this class exceptions
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Later members count up from this base: init_error is 74685565, initcomplete_error is
        ''' 74685566, pretest_error is 74685567, test_error is 74685568 and testcomplete_error is
        ''' 74685569.
        ''' </summary>
        AU1x8423_preinit_error = 74685564
        AU1x8423_init_error
        AU1x8423_initcomplete_error
        AU1x8423_pretest_error
        AU1x8423_test_error
        AU1x8423_testcomplete_error
    End Enum
#End Region

    ''' <summary>
    '''   les parmètres de l'utilisateur 
    ''' </summary>
    ''' <remarks></remarks>
    Private userParameters As New Tools.UserParameters

    ''' <summary>
    '''   les methodes communes à toutes les cle
    ''' </summary>
    ''' <remarks></remarks>
    Private common As New Tools.Common

    ''' <summary>
    '''   les methodes concernant les boites de dialogue
    ''' </summary>
    ''' <remarks></remarks>
    Private dialogbox As New Tools.DialogBox

    ''' <summary>
    ''' Exposes the inherited pioPaths field as Component.Paths. CType throws InvalidCastException
    ''' if the stored object is neither Nothing nor that type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#Region " PREINIT "
    ''' <summary>
    '''  Pre - Initialisation de la cle
    ''' </summary>
    ''' <returns>fin sans erreur</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Each DebutTrace is paired with a FinTrace on every exit, whether early return, rethrow
        ' or normal return, so the trace stays balanced.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' appel des méthodes génériques
            Dim rdyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' Non-Ok states are handed back unchanged, so the host sees the helper's own reason
            ' and none of the later preparation runs.
            If rdyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rdyState
            End If

            rdyState = My.Component.PreInit.IsValidApplication()
            If rdyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rdyState
            End If
            ' vidage du dossier de travail .
            common.emptyTheFolder(Paths.WorkingFolder)

            ' sauvegarder les parametres de base pour office
            My.Component.PreInit.SaveRegistryValues(userParameters)

            ' appel des methode pre init 
            My.Component.PreInit.CommonTasks()

            ' sauvegrader les parametres user 
            My.Component.PreInit.SaveParamUser(userParameters)

            ' finaliser les methodes de preinit
            My.Component.PreInit.FinalTasks(userParameters)


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException already carries an error number, so it is rethrown as
            ' is and not wrapped a second time.
            Throw
        Catch srcEx As Exception
            ' Any other exception is wrapped with this class's type name and the stage error
            ' number, logged with Trace.TraceError, then thrown.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, srcEx)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8423_preinit_error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
#End Region

#Region " INIT "

    ''' <summary>
    '''  Initialisation de la cle 
    ''' </summary>
    ''' <returns>retournement sans erreur</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can clear it on every path.
        Dim copyinfo As Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos = Nothing
        Try

            ' appel des methodes communes 
            Dim readyState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return readyState
            End If

            ' copier les fichiers 
            Dim copyinfos As New Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths.WorkingFolder}
            ' Builds one source and destination name pair from resources. The folder pair makes
            ' the copy go from SourceFilePath into WorkingFolder.
            copyinfo = New Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            copyinfos.FileInfosList.Add(copyinfo)
            Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(copyinfos, False)

            ' ouverture du fichier de travail 
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths("File_DestinationName_1"))


            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch srcEx As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, srcEx)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8423_init_error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' Runs whether the copy succeeded or threw, before the trace end or rethrow.
            copyinfo = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region " INIT COMPLETE "
    ''' <summary>
    ''' Post - Initialisation de la cle 
    ''' </summary>
    ''' <returns>retournement sans erreur</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' post init pour pratique
            Dim readyState As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readyState
            End If

            ' Selects the form named by Var_Form in the opened database, then opens it in design
            ' view. This needs the database that Init opened.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcFormView.acDesign)

            ' Unlike PreInit and Init, the final tasks here return a ready state, and it is
            ' checked before the base call.
            readyState = My.Component.InitComplete.FinalTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch srcEx As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, srcEx)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8423_initcomplete_error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region " PRETEST"
    ''' <summary>
    ''' Pre - Test pour la defi
    ''' </summary>
    ''' <returns><c>AssignedUnit.ReadyState</c></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' faire les taches communs 
            Dim readyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' Activates the managed application before checking that the working database, located
            ' by the same key as in Init, is still open.
            My.Component.ApplicationManager.Activate()

            ' la base de travail doit être ouverte 
            readyState = My.Component.PreTest.IsDatabaseOpened(Me.Paths("File_DestinationName_1"), Me.Paths)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.FinalTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch srcEx As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, srcEx)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8423_pretest_error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region " TEST "
    ''' <summary>
    ''' Test principal
    ''' </summary>
    ''' <param name="result">Result ByRef, contenant le score et le message Html. </param>
    ''' <returns><c>AssignedUnit.ReadyState</c></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        ' Assigns a fresh result before anything else, so the caller never keeps a result from an
        ' earlier call, even if this one throws.
        result = New AssignedUnit.Result
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' verifie le thème appliqué à la base de travail
            If My.Component.ApplicationManager.Application.CurrentDb.Properties("Theme Resource Name").Value.ToString.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_ThemeName").ToLower _
            And Not My.Component.ApplicationManager.Application.CurrentDb.Properties("Theme Resource Name").Value.ToString.ToLower.Contains("_" & My.Component.Resources.AuResources.GetStringValue("Var_ThemeName").ToLower) Then
                ' A wrong theme is a graded outcome rather than an error: the score is 0 with the
                ' Html_Response_SRF message, and the ready state is still Ok.
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the theme matches. Test returns its own Ok state and does not call
            ' MyBase.Test.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch srcEx As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, srcEx)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8423_test_error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region " TEST COMPLETE "
    ''' <summary>
    ''' Nettoyage des données utilisateur
    ''' </summary>
    ''' <returns>Retourne Fin sans erreur</returns>
    ''' <remarks>Nettoyage générique avec les méthodes de Common.TestComplete</remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' A non-Ok result from CommonTasks skips every restore step below.
            Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only for the None state are the files in the working folder still closed. If
                ' that close fails, its state is returned in place of None.
                If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim Rep As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If Rep.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return Rep
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' Database parameters are restored before the working file is closed. User parameters
            ' are restored only after the other files are closed.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            readyState = My.Component.TestComplete.CloseOtherFiles()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Closes the files left in the working folder after the named working file and the
            ' other files. A failure here stops the sequence before finalTasks runs.
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' Runs last, with the same working folder that PreInit emptied and Init copied into.
            ' Its result is not checked before the base call.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch srcEx As Exception
            ' Same wrapping as the other stages, tagged with testcomplete_error (74685569) so that
            ' cleanup failures can be told apart from test failures.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, srcEx)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8423_testcomplete_error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
