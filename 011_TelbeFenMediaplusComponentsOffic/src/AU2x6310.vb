' Drives one graded PowerPoint exercise through the assigned-unit lifecycle. PreInit checks the
' host application and saves its user settings. Init copies a source presentation into the working
' folder and opens it, and InitComplete tags its shapes and saves it. PreTest re-checks that
' presentation and locates the tagged rectangle, Test scores that rectangle's 3D camera and
' lighting, and TestComplete restores settings and closes files. The phases share state through
' the userParameters, presentation and returnShape fields, so they must run in that order. Every
' phase returns the first non-Ok state it meets, wraps unexpected exceptions with its own error
' number, and otherwise returns the base class result.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base


''' <summary>
''' Each override writes a trace start, runs its steps in a fixed order and writes a trace end by
''' hand on every exit, because none of them uses a Finally block for tracing.
''' </summary>
Friend Class AU2x6310 : Inherits AssignedUnitModel

#Region " Declarations "

    Public Sub New()

    End Sub

#Region " Ensemble des propriétés devant être impérativement redéfinies dans cette classe "

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then passed to SaveParamPresentation and
    ''' FinalTasks in Init, and read back by the Restore calls in TestComplete, so it has to survive
    ''' the whole lifecycle of one instance.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set only in PreTest by CheckPresentationShape. Test reads its ShapeIndex, so Test relies on
    ''' PreTest having reached that step.
    ''' </summary>
    Private returnShape As Tools.Tag.ShapeState
    ''' <summary>
    ''' Helper that is created with the instance and used only in PreTest. It is set to Nothing at
    ''' the end of a TestComplete that gets through all its steps.
    ''' </summary>
    Private tag As New Tools.Tag
    ''' <summary>
    ''' Opened in Init and then handed to InitComplete, to every PreTest check and to Test. A
    ''' TestComplete that gets through all its steps sets it back to Nothing.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#End Region

#Region " Enumérations - Constantes - Variables "

    ''' <summary>
    ''' One number per lifecycle phase. It is stored in WindowsApplicationException.ErrorNumber only
    ''' when a non-application exception is wrapped, so the number tells which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU2x6310_PreInit_Error = 22492711
        AU2x6310_Init_Error = 22492712
        AU2x6310_InitComplete_Error = 22492713
        AU2x6310_PreTest_Error = 22492714
        AU2x6310_Test_Error = 22492715
        AU2x6310_TestComplete_Error = 22492716

    End Enum

#End Region

    ''' <summary>
    ''' Gives the pioPaths storage the type Component.Paths. The default indexed form
    ''' Paths(Resources) is the working folder that Init copies into and that TestComplete closes
    ''' files in.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region " Constructeur(s) - Destructeur(s) "

#End Region

#Region " Méthodes/Fonctions Publiques à l'exécution "

#Region " Access "

#End Region

#End Region

#Region " Méthodes/Fonctions Publiques à la conception "

#Region " Access "

#End Region

#End Region

#Region " Méthodes/Fonctions Protégées "

#Region " Access "

#End Region

#End Region

#Region " Méthodes/Fonctions Privées "

    ''' <summary>
    ''' Checks run from the cheapest to the most involved: installation first, then open dialog
    ''' boxes, then CommonTasks and the settings snapshot. A failed check returns before
    ''' userParameters is assigned.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        ' A WindowsApplicationException is rethrown unchanged so that an error number set deeper
        ' keeps its value. Any other exception is wrapped with the phase's own number and written
        ' with Trace.TraceError, and the same pattern repeats in every phase.
        Try

            Dim readyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            readyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return readyState
            End If

            readyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return readyState
            End If

            ' Runs only after both checks above are Ok. The process name comes from Resources, and
            ' no extra argument is passed in the last position.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            'On sauvegarde les paramètres utilisateurs de l'application
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            ' userParameters is already saved by this point, so a non-Ok FinalTasks still leaves a
            ' settings snapshot behind for TestComplete.
            readyState = My.Component.PreInit.FinalTasks(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return readyState
            End If

        Catch appEx As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As System.Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x6310_PreInit_Error
            Trace.TraceError("Error : " & appEx.ToString)

            Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw appEx
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when every check returned Ok. The state then comes from the base class, not
        ' from the checks.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Init copies file 1 from Paths.SourceFilePath into the working folder, then opens the copy
    ''' through Paths.WorkingFile. It uses the File_DestinationName_1 key for both steps, and
    ''' PreTest's GetPresentation uses the same key, so the key must be the same everywhere.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos

        Try

            Dim readyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            readyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                Return readyState
            End If

            'on alloue la File To Copy 1
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' The destination is the same Paths(Resources) folder that TestComplete later passes
            ' to CloseAllFilesInJalralorFolders as the working folder.
            oFolderInfos.DestinationFolder = Paths(Resources)
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)

            ' The application is activated before Open, so the opened copy is the one the
            ' ActiveWindow and ActivePresentation calls in this method and in InitComplete act on.
            My.Component.ApplicationManager.Application.Activate()
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' If Open returns Nothing the window is not maximized, but Init still goes on to save
            ' the presentation settings.
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If


            ' On sauvegarde les paramètres utilisateurs de la présentation
            My.Component.Init.SaveParamPresentation(userParameters)

            My.Component.Init.FinalTasks(Me.Resources, Paths, userParameters)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                Return readyState
            End If

        Catch appEx As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As System.Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x6310_Init_Error
            Trace.TraceError("Error : " & appEx.ToString)

            Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw appEx
        Finally
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Slide 1 is shown in normal view and the shapes of the active presentation are tagged. The
    ''' file is then saved, so the tags are in the working file that PreTest's TagOk checks.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try

            Dim readyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            My.Component.InitComplete.CommonTasks(presentation)

            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            ' The active presentation is used here rather than the field, so the file opened in
            ' Init must still be the active one.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

            ' Runs the ribbon FileSave command on the active presentation, which writes the tags
            ' added above to disk.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            readyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return readyState
            End If

        Catch appEx As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x6310_InitComplete_Error
            Trace.TraceError("Error : " & appEx.ToString)

            Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw appEx
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Each check depends on the one before it: the presentation must be found, active and still
    ''' tagged before its slides and shapes are examined. The first check that fails returns its
    ''' state, and the later checks never run.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim readyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim formType As Microsoft.Office.Core.MsoAutoShapeType = Nothing


        Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try

            readyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            'Activation de l'application JALRALOR à l'avant-plan
            My.Component.ApplicationManager.Activate(False)

            'On récupère la 1ère  présentation détectée dont l'intitulé est passé en paramètre de la fonction
            readyState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            'Controle que la présentation récupéré précédemment est active
            readyState = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            'Controle que la valeur du tag JALRALOR est toujours présente
            readyState = My.Component.PreTest.TagOk(Me.Resources, presentation)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            'Controle d'un slide
            readyState = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 4)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            ' Looks on slide 1 for the shape carrying the tag named by Var_TagRectangle. The
            ' result is kept in the field because both form checks below and Test rely on it.
            returnShape = tag.CheckPresentationShape(presentation, 1, Me.Resources.GetStringValue("Var_TagRectangle"), True)

            'Controle si l'objet rectangle a été supprimé sur le slide
            formType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle
            ' Compares the located shape against the rectangle type set just above. A non-Ok state
            ' means the tagged rectangle is gone from slide 1.
            readyState = My.Component.PreTest.IsFormDeleted(Me.Resources, presentation, 1, returnShape, formType)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            'Controle si l'objet samtype=picture n'est pas groupé
            readyState = My.Component.PreTest.IsFormGrouped(Me.Resources, presentation, 1, returnShape)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If


            readyState = My.Component.PreTest.FinalTasks(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

        Catch appEx As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As System.Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x6310_PreTest_Error
            Trace.TraceError("Error : " & appEx.ToString)

            Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw appEx
        Finally
            formType = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' The result is replaced with a new object before the Try, so the caller never sees an earlier
    ''' score. A wrong answer still returns Ok: the grade is carried in result.Score and
    ''' result.Message, not in the ready state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim index As Integer = 0
        'Test
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' ShapeIndex comes from PreTest's CheckPresentationShape, so Test reads the exact
            ' shape that passed the deletion and grouping checks.
            index = returnShape.ShapeIndex
            ' Or evaluates both sides. Example: a PerspectiveFront camera with a light rig other
            ' than Soft makes the second side True, so the score is 0. Both the camera and the
            ' lighting must match for the score to be 100.
            If presentation.Slides(1).Shapes(index).ThreeD.PresetCamera <> Microsoft.Office.Core.MsoPresetCamera.msoCameraPerspectiveFront Or presentation.Slides(1).Shapes(index).ThreeD.PresetLighting <> Microsoft.Office.Core.MsoLightRigType.msoLightRigSoft Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only when both the camera and the lighting match the expected presets.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch appEx As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As System.Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x6310_Test_Error
            Trace.TraceError("Error : " & appEx.ToString)

            Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw appEx
        End Try

        ' The extra Ok argument appears only on this passing path. A failed answer returns from
        ' inside the If and never reaches this trace.
        Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)


    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try

            ' A non-Ok state skips everything below that touches the presentation. On that path
            ' only the application settings are restored, and the presentation settings and
            ' working file 1 are not handled.
            Dim readyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only on KO are the working and template folders closed here; any other
                ' non-OK state goes straight on to restoring the application settings. If that
                ' close itself fails, the application settings are restored and closeState is
                ' returned.
                If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' The working folder and the template folder are the same pair that the normal
                    ' path closes further down.
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeState
                    End If
                End If
                ' On restitue les paramètres utilisateurs de l'application
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyState
            End If
            ' ----------cas presentation visible---------

            ' On restitue les paramètres utilisateurs de la présentation
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            'Fermeture du fichier de travail 1
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Fermeture des autres fichiers
            readyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyState
            End If

            ' On restitue les paramètres utilisateurs de l'application
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            'Fermeture des fichiers dans les dossiers working et template
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyState
            End If

            'Permet de fermer l'application hote si un fichier a été ouvert en arrière-plan
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' A non-Ok FinalTasks returns before the three fields below are cleared.
            readyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyState
            End If

        Catch appEx As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x6310_TestComplete_Error
            Trace.TraceError("Error : " & appEx.ToString)

            Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw appEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        presentation = Nothing
        returnShape = Nothing
        tag = Nothing

        Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' Reached only when every step returned Ok. The base class result is the final state of
        ' the lifecycle.
        Return MyBase.TestComplete
    End Function

#End Region

End Class
