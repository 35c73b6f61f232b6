' Runs one PowerPoint exercise through the base model's stages and grades what the learner did to
' the handout master. PreInit checks the application and saves its settings into userParameters.
' Init copies the exercise file into the working folder and opens it into presentation.
' InitComplete tags the handout master and saves. PreTest checks that the presentation is present
' and tagged and that SlidesOk passes. Test grades 0 or 100 from the window's view type and the
' tagged handout-master shapes, and TestComplete restores settings and closes files, so the stages
' only make sense in this order because each reads the fields earlier ones fill.
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports ResultParam = TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

Friend Class AU2x6510
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then handed to SaveParamPresentation and
    ''' FinalTasks in Init and to the restore calls in TestComplete; if PreInit returned early or
    ''' failed, those later calls receive Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Assigned in Init from Presentations.Open and read by InitComplete, PreTest and Test;
    ''' TestComplete's Finally clears it, so a Test run after TestComplete would dereference Nothing
    ''' and be wrapped as a Test_Error.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' propriétés
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' Built from the same constant string on every read, so every instance reports an
            ' identical value.
            Return New System.Guid("{C089B61C-C315-417B-AECD-0DBD5CE6A1EA}")
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member, so only code that sees this class gets the typed view;
    ''' DirectCast throws InvalidCastException if pioPaths holds an object that is not a
    ''' Component.Paths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Overridable methods"
    ''' <summary>
    ''' PreInit
    ''' </summary>
    ''' <returns>ReadyState</returns>

    Public Overrides Function PreInit() As ReadyState
        'debut de trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        ' The checks run in a fixed order and the first non-Ok ReadyState is returned as is, so
        ' settings are saved only once the application is installed and no dialog box is open.
        Try
            'test de presence application
            Dim result As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' An early return here leaves userParameters unset, which later stages still pass on.
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return result
            End If

            'Test présence de boites de dialogues ouvertes
            result = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return result
            End If

            'taches communes à toutes les cu
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            'sauvegarde des paramètres de l'application
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            'taches de fin de cu
            result = My.Component.PreInit.FinalTasks(Resources)
            ' Only the results of the install check, the dialog check and FinalTasks are tested;
            ' CommonTasks and SaveParamApplication are called for their effect.
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return result
            End If

        Catch exp As WindowsApplicationException
            ' A WindowsApplicationException is rethrown with Throw so its stack and error number
            ' stay intact; every other exception is wrapped below with this stage's number from
            ' enuExceptionNumber.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch exp As Exception
            ' The original exception becomes the inner exception, and the wrapped one is logged
            ' before being thrown so the cause is in the trace even if the caller drops it.
            Dim BaseException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), exp)
            BaseException.ErrorNumber = enuExceptionNumber.AU2x6510_PreInit_Error
            Trace.TraceError("Error : " & BaseException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw BaseException
        End Try
        ' Reached only when every checked result was Ok; the stage's final ReadyState then comes
        ' from the base class.
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialise la couche
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        ' Declared outside the Try so the Finally block can release them on success and on failure
        ' alike.
        Dim copyFileInfos As FileInfos
        Dim copyFolderInfos As FolderInfos
        Try
            'tâches initiales d'initialisation
            Dim Result As ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If Result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return Result
            End If

            'copie des fichiers dans le dossier de travail
            copyFolderInfos = New FolderInfos()
            ' Copies from the source folder into the folder given by the default property
            ' Paths(Resources).
            copyFolderInfos.SourceFolder = Paths.SourceFilePath
            copyFolderInfos.DestinationFolder = Paths(Resources)
            ' The destination name read here is the same resource key used to open the working
            ' file below and to find it again in PreTest, so the three must stay in step.
            copyFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            copyFolderInfos.FileInfosList.Add(copyFileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(copyFolderInfos, False)

            'lancement du fichier dans powerpoint
            My.Component.ApplicationManager.Application.Activate()
            ' For the interop Presentations.Open, the tri-state arguments are ReadOnly false,
            ' Untitled false and WithWindow true, so the copy opens editable and in its own
            ' window, which makes it ActiveWindow for the maximize step.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            'on agit sur le support visuel que sur la fenetre active si une presentation existe 
            If Not presentation Is Nothing Then
                ' Only maximized when Open returned a presentation, so a Nothing result does not
                ' change the active window's state.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If


            ' Enregistrement des paramètres de la présentation
            My.Component.Init.SaveParamPresentation(userParameters)


            'tâches finales d'initialisation
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch exp As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch exp As Exception
            Dim BaseException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), exp)
            BaseException.ErrorNumber = enuExceptionNumber.AU2x6510_Init_Error
            Trace.TraceError("Error : " & BaseException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw BaseException
        Finally
            ' Runs on every exit, including the early return after CommonTasks.
            copyFolderInfos = Nothing
            copyFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        ' Success ends by handing back the base class's Init state.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' InitComplete
    ''' </summary>
    ''' <returns>ReadyState</returns>

    Public Overrides Function InitComplete() As ReadyState
        ' Created before the Try so the Finally block can clear it whatever happens.
        Dim newtag As Tag = New Tag()
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            'tâches communes à toutes les couches
            My.Component.InitComplete.CommonTasks(presentation)

            'Tag des 4 objets pour le document
            newtag.TagHandoutMaster(My.Component.ApplicationManager.Application.ActivePresentation)

            ' Passes ppViewNormal and 1, while Test later gives a score of 0 unless the active
            ' window is in ppViewHandoutMaster view.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)


            'sauvegarde de la presentation
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'tâches finales de l'initialisationcomplete
            Dim Result As ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' The save above has already run, so a non-Ok FinalTasks result is returned with the
            ' file saved.
            If Result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return Result
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch exp As Exception
            Dim BaseException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), exp)
            BaseException.ErrorNumber = enuExceptionNumber.AU2x6510_InitComplete_Error
            Trace.TraceError("Error : " & BaseException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw BaseException
        Finally
            ' Cleared on every exit path, including the early return and the rethrows.
            newtag = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' PreTest
    ''' </summary>
    ''' <returns>ReadyState</returns>

    Public Overrides Function PreTest() As ReadyState
        ' Each check below returns its non-Ok ReadyState at once, so later checks assume the
        ' earlier ones passed.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            'taches communes
            Dim result As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            'activation de l'application pour eviter d'appuyer sur des boutons agissant sur l'application non testée
            My.Component.ApplicationManager.Activate(False)

            'récupèreation de la presentation
            result = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            ' Uses the same destination-name resource as Init, so PreTest looks for the file Init
            ' opened.
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            'test presence/activation de presentation

            result = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' TagOk runs after IsPresentationActive, so it is only reached once the presentation
            ' check has returned Ok.
            result = My.Component.PreTest.TagOk(Resources, presentation)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' The 5 is passed to SlidesOk together with the presentation.
            result = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            'Taches finales de pretest
            result = My.Component.PreTest.FinalTasks(Resources)
            ' Reached only when all earlier pre-test checks returned Ok.
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch exp As Exception
            Dim BaseException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), exp)
            BaseException.ErrorNumber = enuExceptionNumber.AU2x6510_PreTest_Error
            Trace.TraceError("Error : " & BaseException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw BaseException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <param name="result">Interfaces.Result</param>
    ''' <returns>ReadyState</returns>

    Public Overrides Function Test(ByRef result As ResultParam) As ReadyState
        ' Nothing until ActiveWindow is read, and cleared again in the Finally block.
        Dim docWindow As Microsoft.Office.Interop.PowerPoint.DocumentWindow = Nothing
        ' One flag per expected tag value; they start False and the loop below can only set them
        ' to True.
        Dim possede1 As Boolean = False
        Dim possede2 As Boolean = False
        Dim possede3 As Boolean = False
        Dim possede4 As Boolean = False

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' The ByRef result is replaced before any check, so the caller gets a fresh object even
        ' when a later step throws.
        result = New ResultParam()
        Try
            Try
                ' When reading ActiveWindow raises a COMException, the learner gets score 0 with
                ' Html_Response_A and the stage still reports Ok, because it is a grading outcome
                ' rather than an error.
                docWindow = My.Component.ApplicationManager.Application.ActiveWindow
            Catch comExp As Runtime.InteropServices.COMException
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End Try

            ' vérifie si la page de garde est active
            If docWindow.ViewType <> Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewHandoutMaster Then
                ' Any view other than the handout master view counts as a wrong answer and shares
                ' message A with the missing-window case.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' verifie la presence d'éléments
            For i As Integer = 1 To presentation.HandoutMaster.Shapes.Count
                ' An ArgumentOutOfRangeException from one shape is swallowed so that shape is
                ' skipped and the loop goes on; any other exception reaches the outer handlers.
                ' Shapes are read 1 to Count, and with no shapes the loop does not run, all flags
                ' stay False and message C follows.
                Try
                    ' Reads the "Identite" tag of each handout-master shape; several shapes may
                    ' carry the same value, which only sets the same flag again.
                    Dim value As String = presentation.HandoutMaster.Shapes.Item(i).Tags.Item("Identite")
                    If value = "JALRALOR1" Then possede1 = True
                    If value = "JALRALOR2" Then possede2 = True
                    If value = "JALRALOR3" Then possede3 = True
                    If value = "JALRALOR4" Then possede4 = True
                Catch ex As ArgumentOutOfRangeException
                End Try
            Next

            ' verifie la présence d'éléments non voulu
            If possede4 Then
                ' The fourth value is checked first and wins. For example, shapes tagged 1, 2, 3
                ' and 4 give message B, shapes tagged 1 and 2 give C, and shapes tagged exactly 1,
                ' 2 and 3 give 100.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' verifie la presence d'éléments essentiels
            If Not (possede1 AndAlso possede2 AndAlso possede3) Then
                ' Any of the first three tags being absent gives score 0 with message C.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' affichage du message bien joué si 0 erreurs
            result.Score = 100
            ' Full marks fall through to the Ok return after the Try block.
            result.Message = Resources.HtmlWellDone
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch exp As Exception
            Dim BaseException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), exp)
            BaseException.ErrorNumber = enuExceptionNumber.AU2x6510_Test_Error
            Trace.TraceError("Error : " & BaseException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw BaseException
        Finally
            ' Runs on every return inside the Try, including the early grading exits.
            docWindow = Nothing
        End Try
        ' The grade lives in the ByRef result, and the ReadyState is Ok for every grading outcome.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' TestComplete
    ''' </summary>
    ''' <returns>ReadyState</returns>


    Public Overrides Function TestComplete() As ReadyState
        ' Cleanup order below differs depending on whether CommonTasks returned Ok.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            'taches communes
            Dim Result As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' On a non-Ok result, the presentation settings are not restored and the working file
            ' is not explicitly closed. Folder files are closed only when the state is None, and
            ' the application settings are restored before the CommonTasks result is returned, so
            ' this branch never reaches the quit and FinalTasks steps.
            If Result.ReadyState <> ReadyState.EnuReadyState.Ok Then

                ' Tentative de fermeture de toutes les présentations ouvertes au cours de l'exécution 

                If Result.ReadyState = ReadyState.EnuReadyState.None Then

                    ' A non-Ready result here returns at once, after the application settings
                    ' are restored.
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeState
                    End If
                End If

                ' Remise en etat du skin windows 
                My.Component.TestComplete.RestoreParamApplication(userParameters)

                ' Returns the CommonTasks result, not the result of the close attempt.
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return Result
            Else

                ' Remise en état de la présentation

                My.Component.TestComplete.RestoreParamPresentation(userParameters)

                ' Fermeture du fichier de travail s'il existe 
                My.Component.TestComplete.CloseWorkingFile(Resources, 1)

                ' Fermeture des présentations contenues dans les dossiers /source et /Template

                Result = My.Component.TestComplete.CloseOtherFiles(Resources)
                ' A failure here returns before RestoreParamApplication, so on this path the
                ' application settings stay as the exercise left them.
                If Result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                    Return Result
                End If

                ' Remise en état du skin Windows
                My.Component.TestComplete.RestoreParamApplication(userParameters)

                'tâches communes
                Result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                ' Runs after the application settings are restored, so a failure here still leaves
                ' them restored.
                If Result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                    Return Result
                End If

            End If

            ' Fermeture de l'application si elle n'est pas visible

            My.Component.TestComplete.QuitAppForHiddenPresentation()


            'tâches communes de fin

            Result = My.Component.TestComplete.FinalTasks(Resources, Paths)
            ' Reached only after the Ok branch completes, because the other branch always returns.
            If Result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return Result
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch exp As Exception
            Dim BaseException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), exp)
            BaseException.ErrorNumber = enuExceptionNumber.AU2x6510_TestComplete_Error
            Trace.TraceError("Error : " & BaseException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw BaseException
        Finally
            ' Clears the shared presentation on every exit, including the early returns above.
            presentation = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Full cleanup ends with the base class's TestComplete state.
        Return MyBase.TestComplete()
    End Function

#End Region

    ''' <summary>
    ''' Consecutive numbers, one per stage, set as ErrorNumber on the wrapped exceptions so a log
    ''' entry shows which stage failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6510_PreInit_Error = 22492956
        AU2x6510_Init_Error = 22492957
        AU2x6510_InitComplete_Error = 22492958
        AU2x6510_PreTest_Error = 22492959
        AU2x6510_Test_Error = 22492960
        AU2x6510_TestComplete_Error = 22492961
    End Enum

End Class
