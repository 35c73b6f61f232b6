' Runs one PowerPoint exercise step through the plugin lifecycle and scores whether the learner
' set a specific built-in document property of the working presentation to an expected text.
' PreInit checks the environment and saves the user's application settings in userParameters. Init
' copies the source file to a working folder and opens it into the presentation field. PreTest and
' Test read that shared state, and TestComplete restores the saved settings, closes files and
' releases the presentation. Each phase returns early with a non-Ok ReadyState on a failed check,
' and wraps unexpected exceptions in WindowsApplicationException with a phase-specific
' ErrorNumber.
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component


''' <summary>
''' Phases share two fields, so their order matters: userParameters is filled in PreInit and read in
''' Init and TestComplete, and presentation is set in Init and read in InitComplete, PreTest and
''' Test.
''' </summary>
Friend Class AU2x8606
    Inherits AssignedUnitModel

#Region " Déclaration des enumerations "
    ''' <summary>
    ''' Holds one code per phase, consecutive from 74532116 to 74532122, each assigned to
    ''' ErrorNumber only when that phase wraps a non-WindowsApplicationException error.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x8606_preinit_error = 74532116
        AU2x8606_init_error = 74532117
        AU2x8606_initcomplete_error = 74532118
        AU2x8606_pretest_error = 74532119
        AU2x8606_test_error = 74532120
        AU2x8606_testcomplete_error = 74532121
        AU2x8606_getpropertycontentstate_error = 74532122
    End Enum
#End Region

#Region "Déclaration des variables"
    ''' <summary>
    ''' Holds the settings captured by SaveParamApplication in PreInit. Init, InitComplete's callers
    ''' and TestComplete pass this same instance back to the save and restore helpers.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the opened working copy. It stays Nothing until Init, and TestComplete's Finally
    ''' resets it to Nothing on every exit.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
#End Region

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    '----------------------------------------------------------------------
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths
        Get
            ' Reads and writes the inherited pioPaths field, so this typed view and the base class
            ' share the same object. Shadows hides the base member only when it is reached through
            ' this type.
            Paths = Me.pioPaths
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region "Méthodes"
#Region "Les méthodes standards"

    ''' <summary>
    ''' Phase de pré - initialisation du composant.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every exit below, including early returns and rethrows, calls FinTrace so each
        ' DebutTrace has a matching end trace.
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            'Vérifications 
            Dim resultat As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' A failed installation check returns at once, so the dialog check and the preparation
            ' work never run.
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return resultat
            End If

            ' Runs only once the application is known to be installed.
            resultat = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return resultat
            End If

            'Travaux
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)
            ' The settings must be captured here, before later phases change them, because
            ' TestComplete restores them from this field.
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
            resultat = My.Component.PreInit.FinalTasks(Me.Resources)
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return resultat
            End If

        Catch e As WindowsApplicationException
            ' Rethrows an existing WindowsApplicationException unchanged, so the ErrorNumber set
            ' deeper in the call chain is kept.
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch e As Exception
            ' Any other exception is wrapped with the original as inner exception, and the error
            ' is traced before it is thrown.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), e)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8606_preinit_error
            Trace.TraceError("Error : " + newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw newEx
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base result is returned only when every check above gave Ok.
        Return MyBase.PreInit()
    End Function

    '----------------------------------------------------------------------
    ''' <summary>
    ''' Phase d'initialisation du composant
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")
        ' Declared outside the Try so that the Finally block can clear it on both the success and
        ' the failure paths.
        Dim FileManage As FileInfos

        Try

            'Tâches communes               
            Dim Resultat As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            ' If the common tasks fail, nothing is copied and presentation stays Nothing.
            If Resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return Resultat
            End If

            'On déclare qu'il y aura une copie ou UN fichier
            Dim FolderManage As New FolderInfos
            ' A single copy job is built from the source folder to the working folder, holding
            ' exactly one file pair.
            FolderManage.SourceFolder = Me.Paths.SourceFilePath
            FolderManage.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

            ' Both names come from resources, and the destination key File_DestinationName_1 is
            ' the same key that openFile and PreTest use later.
            FileManage = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            FolderManage.FileInfosList.Add(FileManage)

            ' The copy must finish before openFile below, which opens the destination file.
            FileSystem.FileCopy(FolderManage, False)

            'Executer ici toutes les tâches sur le composant
            My.Component.ApplicationManager.Application.Activate()
            ' openFile is given the resource key, not a file name. When it returns Nothing, the
            ' window is not maximized, but the remaining steps still run.
            Me.presentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)
            If Not IsNothing(Me.presentation) Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            ' Passes the same settings object that PreInit filled.
            My.Component.Init.SaveParamPresentation(Me.userParameters)

            'Tâches finales
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)

        Catch e As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch e As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), e)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8606_init_error
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw newEx
        Finally
            ' Runs on every exit from the Try, including rethrows.
            FileManage = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function


    '----------------------------------------------------------------------
    ''' <summary>
    ''' Combinaison initialisation et début d'exercice (condition de réalisation)
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            'Tâches communes
            My.Component.InitComplete.CommonTasks(Me.presentation)
            ' ExecuteMso on a pressed toggle control switches it off. So the FileProperties
            ' control is toggled only when it reports pressed, and is never opened by this step.
            If My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("FileProperties") Then
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileProperties")
            End If
            ' Saves the working presentation after the property control has been closed.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Tâches finales
            Dim Resultat As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            ' A non-Ok result from the final tasks is returned instead of the base result.
            If Resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return Resultat
            End If

        Catch e As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch e As Exception
            Dim newEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), e)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8606_initcomplete_error
            Trace.TraceError("Error : " + newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw newEx

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    '----------------------------------------------------------------------
    ''' <summary>
    ''' Phase de pré - test du composant par l'apprenant.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            'Tâches communes               
            Dim resultat As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultat
            End If

            'Specifique
            My.Component.ApplicationManager.Activate(False)
            ' Looks up the working presentation again using the same destination resource key as
            ' Init. A non-Ok result stops the remaining checks.
            resultat = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultat
            End If
            ' The checks run in a fixed order: active presentation, then tag, then slides. The
            ' first non-Ok result is returned and the later checks are skipped.
            resultat = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultat
            End If

            resultat = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultat
            End If

            ' The literal 4 is passed to SlidesOk as given.
            resultat = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 4)
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultat
            End If

            'Tâches finales
            resultat = My.Component.PreTest.FinalTasks(Me.Resources)
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultat
            End If

        Catch e As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch e As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), e)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8606_pretest_error
            Trace.TraceError("Error : " + newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw newEx
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    '----------------------------------------------------------------------
    ''' <summary>
    ''' Phase de test du composant par l'apprenant.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' Assigned before the Try, so the caller's ByRef variable holds a fresh Result even when
        ' an exception escapes.
        result = New AssignedUnit.Result()

        Try
            'Tache Spécifique
            Dim oValue As String = Me.GetPropertyContentState(presentation)
            ' A property with no value scores 0 but still returns Ok. A wrong answer is a normal
            ' result, not an error.
            If oValue Is Nothing Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The comparison ignores case because both sides are lowered. For example, a value of
            ' "Projet A" matches an expected "projet a" and reaches score 100, while "Projet B"
            ' scores 0 with the same message as the no-value case.
            If oValue.ToLower() <> Resources.GetStringValue("Var_TextToInsert").ToLower Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Tout est Ok
            result.Score = 100
            ' Reached only when both early exits were passed.
            result.Message = Me.Resources.HtmlWellDone

        Catch e As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch e As Exception
            Dim newEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), e)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8606_test_error
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw newEx
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    '----------------------------------------------------------------------
    ''' <summary>
    ''' Phase de fin du test du composant par l'apprenant.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            'Tâches communes
            Dim Resultat As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If Resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If Resultat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' When CommonTasks reports None, files left open in the component folders are
                    ' closed before returning. A failure of that close takes priority and its
                    ' result is returned instead.
                    Dim oResultat As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If oResultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        ' Application settings are restored on every early-return path of this
                        ' block, so the user's configuration is put back even when cleanup stops.
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oResultat
                    End If
                End If

                ' Restores the settings and returns the original CommonTasks result. For None,
                ' this happens after the folder cleanup above succeeded.
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return Resultat
            End If

            'Executer ici toutes les tâches sur le composant
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)
            ' Presentation settings are restored before the working file is closed. The literal 1
            ' is passed as given.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            ' If closing other files fails, the method returns here and skips
            ' RestoreParamApplication below, unlike the early-return block above.
            Resultat = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If Resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return Resultat
            End If
            ' Application settings are restored after the files are closed and before the folder
            ' sweep.
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
            Resultat = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If Resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return Resultat
            End If
            ' Runs only after all the closing steps have returned Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Tâches finales
            Resultat = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If Resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return Resultat
            End If

        Catch e As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch e As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), e)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8606_testcomplete_error
            Trace.TraceError("Error : " + newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw newEx
        Finally
            ' Clears the shared presentation on every exit, so a later phase on this instance sees
            ' Nothing until Init runs again.
            Me.presentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Specifiques"

    '----------------------------------------------------------------------
    ''' <summary>
    ''' obtenir l'état de la propriété
    ''' </summary>
    ''' <remarks></remarks>
    Private Function GetPropertyContentState(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation) As String
        Tracehelp.DebutTrace(Me.GetType().ToString(), "GetPropertyContentState")
        Dim oPropertyList As Object
        Dim oProperty As Object

        Try
            ' Reads the property through late-bound reflection calls rather than typed interop
            ' members, going from the presentation to its BuiltInDocumentProperties collection.
            oPropertyList = presentation.GetType().InvokeMember("BuiltInDocumentProperties", Reflection.BindingFlags.GetProperty _
                , Nothing, presentation, New Object() {})
            ' Item is called with the index 32 exactly as written. The exercise checks the
            ' property at that index.
            oProperty = oPropertyList.GetType().InvokeMember("Item", Reflection.BindingFlags.GetProperty, Nothing _
                , oPropertyList, New Object() {32})
            ' The property's Value is converted to String on assignment. A property that has no
            ' value produces Nothing, which Test treats as a wrong answer.
            Dim oValue As String = oProperty.GetType().InvokeMember("Value", Reflection.BindingFlags.GetProperty, Nothing _
                                                                   , oProperty, New Object() {})

            Tracehelp.FinTrace(Me.GetType().ToString(), "GetPropertyContentState", "Retour oValue : " & oValue)
            Return oValue

        Catch e As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "GetPropertyContentState")
            Throw

        Catch e As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du GetPropertyContentState de la classe : " & Me.GetType().ToString(), e)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8606_getpropertycontentstate_error
            Trace.TraceError("Error : " + newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "GetPropertyContentState", """")
            ' Unlike the other methods, this failure path does not throw. It builds and traces the
            ' wrapped exception, then returns an empty string, so Test scores 0 instead of
            ' failing.
            Return String.Empty
        Finally
            ' Runs on every exit, after the FinTrace calls in the Try and Catch blocks. It writes
            ' its own end line and drops the two late-bound references.
            Trace.Unindent()
            Trace.WriteLine("FIN function " + Me.GetType().ToString() + ".GetPropertyContentState")
            oPropertyList = Nothing
            oProperty = Nothing
        End Try
    End Function
#End Region

#End Region

End Class
