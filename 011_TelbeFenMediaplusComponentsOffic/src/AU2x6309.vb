' Grades one exercise in which a grouped shape on slide 2 of a PowerPoint presentation must get a
' visible, 3-point, dashed outline. The base model's lifecycle calls the phases in this order:
' PreInit, Init, InitComplete, PreTest, Test, TestComplete. PreInit saves the user's application
' settings. Init copies the exercise file and opens it minimized. InitComplete tags the shapes on
' slide 2 and saves the file, and PreTest locates the tagged shape. Test scores that shape's line,
' and TestComplete restores the saved settings and closes the files, with the fields carrying
' state from phase to phase.
Option Explicit On 

Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit


''' <summary>
''' Keeps per-run state in instance fields, so one instance must go through the phases in order:
''' Test reads the shape found by PreTest, and TestComplete restores the settings captured in
''' PreInit.
''' </summary>
Friend Class AU2x6309
    Inherits AssignedUnitModel

    'Enumération des erreurs possibles de la classe
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' The six numbers are consecutive, one per phase. Each is set on the
        ''' WindowsApplicationException that wraps an unexpected error in that phase, so a logged
        ''' error shows which phase failed.
        ''' </summary>
        AU2x6309_PreInit_Error = 22492705
        AU2x6309_Init_Error = 22492706
        AU2x6309_InitComplete_Error = 22492707
        AU2x6309_PreTest_Error = 22492708
        AU2x6309_Test_Error = 22492709
        AU2x6309_TestComplete_Error = 22492710
    End Enum

    ' Déclaration des variables
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Filled by PreTest from the tagged shape on slide 2. Test takes its ShapeIndex to reach the
    ''' shape it grades.
    ''' </summary>
    Private returnShape As Tools.Tag.ShapeState
    ''' <summary>
    ''' Created with the instance and used only in PreTest to locate the tagged shape. TestComplete
    ''' sets it to Nothing.
    ''' </summary>
    Private tag As New Tools.Tag
    ''' <summary>
    ''' Opened in Init and used by InitComplete, PreTest and Test. It stays Nothing if Init never
    ''' ran or the open returned nothing.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing


    ''' <summary>
    ''' Permet de récupérer le GUID de l'UA.
    ''' </summary>
    ''' <value>GUID de l'UA.</value>
    ''' <returns>GUID de l'UA.</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Permet d'être assuré d'avoir le bon type de "Paths".
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' CType makes the inherited pioPaths usable as Component.Paths, so callers get
            ' SourceFilePath, WorkingFile and TemplateFolder. A value of an incompatible type
            ' raises InvalidCastException here, while Nothing passes through as Nothing.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region " PreInit "
    ''' <summary>
    ''' Vérifie que tout est OK au niveau de l'application et de l'UA.
    ''' </summary>
    ''' <returns>Retourne l'état de prêt à l'initialisation de la méthode </returns>
    ''' <remarks>
    ''' <para>Créé le : 01/06/2005</para>
    ''' <para></para>
    ''' <para>Historique : </para>
    ''' <para></para>
    ''' </remarks>
    Public Overrides Function PreInit() As ReadyState

        ' Every exit from each phase, whether an early return, a rethrow or the normal end, calls
        ' FinTrace with the same method name, so each DebutTrace stays paired with one FinTrace.
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")
       
        Try
            ' Vérifie si l'application est installée
            Dim preInitReadyState As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Each check short-circuits: the first state other than Ok is handed back to the
            ' caller unchanged, and the later steps, including saving the user parameters, are
            ' skipped.
            If preInitReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return preInitReadyState
            End If

            ' Vérifie si une boite de dialogue est ouverte
            preInitReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If preInitReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return preInitReadyState
            End If

            ' Runs only after both guards pass, so the shared setup never runs with the
            ' application missing or a dialog open.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            ' Captures the user's application settings before anything is changed. Init, and
            ' TestComplete on every path, hand this same object back, so PreInit must run first on
            ' this instance.
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            preInitReadyState = My.Component.PreInit.FinalTasks(Resources)
            If preInitReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return preInitReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown as is,
            ' keeping the error number set at its origin rather than overwriting it with this
            ' phase's number.
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and the phase number, logged
            ' through Trace.TraceError, and thrown. The caller therefore only ever sees
            ' WindowsApplicationException from this phase.
            Dim winError As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            winError.ErrorNumber = enuExceptionNumber.AU2x6309_PreInit_Error
            Trace.TraceError("Error : " & winError.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw winError
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' After this class's own checks pass, the phase's final state comes from the base model.
        ' The other phases end the same way, except Test.
        Return MyBase.PreInit()

    End Function
#End Region

#Region " Init "
    ''' <summary>
    ''' Vérifie que tout est OK au niveau de l'application et de l'UA.
    ''' </summary>
    '''<returns>Retourne l'état de prêt à l'initialisation de la méthode </returns>
    ''' <remarks>
    ''' <para>Créé le : 01/06/2005</para>
    ''' <para></para>
    ''' <para>Historique :</para> 
    ''' <para></para>
    ''' </remarks>
    Public Overrides Function Init() As ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try

            ' If the shared initialization fails, no file is copied and nothing is opened.
            Dim initReadyState As ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If initReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return initReadyState
            End If

            Dim fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
            Dim folderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            folderInfos.SourceFolder = Paths.SourceFilePath
            ' The default property indexed by Resources gives the destination folder. The copied
            ' file later opens under this folder via WorkingFile, using the same destination name.
            folderInfos.DestinationFolder = Paths(Resources)

            ' A single file pair is copied. The source name and destination name come from the
            ' resources, so the learner works on a copy placed under the destination name.
            fileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            My.Component.ApplicationManager.Application.Activate()

            ' The Presentations.Open arguments open the copy editable (ReadOnly false), under its
            ' own file name (Untitled false), and in a window (WithWindow true). The handle is
            ' kept in the field for the later phases.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            If presentation IsNot Nothing Then
                ' The window is minimized only when a presentation object came back.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMinimized
            End If

            ' Records the presentation-level settings into the same userParameters object.
            ' TestComplete restores them with RestoreParamPresentation.
            My.Component.Init.SaveParamPresentation(Me.userParameters)

            My.Component.Init.FinalTasks(Resources, Paths, Me.userParameters)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim winError As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            winError.ErrorNumber = enuExceptionNumber.AU2x6309_Init_Error
            Trace.TraceError("Error : " & winError.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw winError
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function
#End Region

#Region " InitComplete "
    ''' <summary>
    ''' Réactivation de l'application lors du mode révision.
    ''' </summary>
    '''<returns>Retourne l'état de prêt à l'initialisation de la méthode </returns>
    ''' <remarks>
    ''' <para>Créé le : 01/06/2005</para>
    ''' <para></para>
    ''' <para>Historique :</para>
    ''' <para></para>
    ''' </remarks>
    Public Overrides Function InitComplete() As ReadyState
        
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            ' Works on the presentation opened in Init, so Init must have run on this instance.
            My.Component.InitComplete.CommonTasks(presentation)

            ' Shows slide 2 in normal view. Slide 2 is the same slide index used for tagging, for
            ' the PreTest checks and for grading.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)

            ' Tags the shapes of slide 2 in the active presentation. PreTest relies on these tags
            ' to find the shape the learner must format.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)

            ' Runs the FileSave command, so the tags just placed are written into the working file
            ' before the learner starts.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Only this last step's state is checked. The earlier calls report failure only by
            ' throwing.
            Dim initCompleteReadyState As ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If initCompleteReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return initCompleteReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim winError As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            winError.ErrorNumber = enuExceptionNumber.AU2x6309_InitComplete_Error
            Trace.TraceError("Error : " & winError.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw winError
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function
#End Region

#Region " PreTest "
    ''' <summary>
    ''' Etat de prêt du test.
    ''' </summary>
    ''' <returns>Retourne l'état de prêt à l'initialisation de la méthode </returns>
    ''' <remarks>
    ''' <para>Créé le : 01/06/2005</para>
    ''' <para></para>
    ''' <para>Historique :</para>
    ''' <para></para>
    ''' </remarks>
    Public Overrides Function PreTest() As ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            ' Each following check runs only if every earlier one returned Ok. The first failing
            ' state is returned, and returnShape is not refreshed when a check fails before it.
            Dim pretestReadyState As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If pretestReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pretestReadyState
            End If

            ' Brings the application forward before the presentation is fetched and inspected.
            My.Component.ApplicationManager.Activate(False)

            ' Looks up the working presentation by the same destination file name that Init copied
            ' and opened.
            pretestReadyState = My.Component.PreTest.GetPresentation(Resources, Paths, Me.presentation, Resources.GetStringValue("File_DestinationName_1"))
            If pretestReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pretestReadyState
            End If

            pretestReadyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If pretestReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pretestReadyState
            End If

            pretestReadyState = My.Component.PreTest.TagOk(Resources, presentation)
            If pretestReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pretestReadyState
            End If

            ' Passes 4 to SlidesOk as the slide count to check against, before any shape on slide
            ' 2 is read.
            pretestReadyState = My.Component.PreTest.SlidesOk(Resources, Me.presentation, 4)
            If pretestReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pretestReadyState
            End If

            ' Finds the shape on slide 2 carrying the tag named by Var_TagLine. The returned state
            ' feeds the next two checks, and Test takes its ShapeIndex.
            Me.returnShape = tag.CheckPresentationShape(Me.presentation, 2, Resources.GetStringValue("Var_TagLine"), True)

            ' Confirms the tagged shape is still present before IsFormGrouped inspects it, so a
            ' deleted shape is reported here rather than failing later.
            pretestReadyState = My.Component.PreTest.IsFormDeleted(Resources, presentation, 2, Me.returnShape, Nothing)
            If pretestReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pretestReadyState
            End If

            pretestReadyState = My.Component.PreTest.IsFormGrouped(Resources, Me.presentation, 2, Me.returnShape)
            If pretestReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pretestReadyState
            End If

            pretestReadyState = My.Component.PreTest.FinalTasks(Resources)
            If pretestReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pretestReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim winError As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            winError.ErrorNumber = enuExceptionNumber.AU2x6309_PreTest_Error
            Trace.TraceError("Error : " & winError.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw winError
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function
#End Region

#Region " Test "
    ''' <summary>
    ''' Correction de l'UA 2.6309
    ''' </summary>
    ''' <param name="result"></param>
    '''<returns>Retourne l'état de prêt à l'initialisation de la méthode </returns>
    ''' <remarks>
    ''' <para>Créé le : 01/06/2005</para>
    ''' <para></para>
    ''' <para>Historique :</para>
    ''' <para></para>
    ''' </remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        ' Starts at 0 and is replaced by the index PreTest found, so Test depends on PreTest
        ' having run with returnShape set.
        Dim myShape As Integer = 0

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")

        'Init
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            ' If returnShape is missing, the failure lands in the catch below and becomes a
            ' Test_Error exception.
            myShape = returnShape.ShapeIndex

            'Règle 1 (la forme groupée sélectionnée doit avoir un contour visible)
            If presentation.Slides(2).Shapes(myShape).Line.Visible = Microsoft.Office.Core.MsoTriState.msoFalse OrElse presentation.Slides(2).Shapes(myShape).Line.Transparency = 1 Then
                ' The rules are checked in order and only the first failure is reported. An
                ' invisible line, or a Transparency of 1 (fully transparent), counts as no outline
                ' and gives Html_Response_A.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                ' A failed rule still returns Ok. ReadyState only says that grading ran, and the
                ' verdict is carried by result.Score and result.Message.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Règle 2 (la largeur du contour de la forme groupée sélectionnée doit mesurer 3 points )
            If presentation.Slides(2).Shapes(myShape).Line.Weight <> 3 Then
                ' Weight is compared exactly with 3 points. A visible line of 2.25 points stops
                ' here with Html_Response_B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Règle 3 (le type de trait du contour de la forme groupée sélectionnée doit être ' : tirets')
            If presentation.Slides(2).Shapes(myShape).Line.DashStyle <> Microsoft.Office.Core.MsoLineDashStyle.msoLineSysDash Then
                ' Only msoLineSysDash passes. A visible 3-point line drawn with msoLineDash still
                ' fails here with Html_Response_C.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Si toutes les conditions sont remplies alors : Objet correctement formaté
            result.Score = 100
            ' Reached only when all three rules pass, for example a visible, opaque, 3-point
            ' msoLineSysDash line, which scores 100.
            result.Message = Resources.HtmlWellDone

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim winError As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            winError.ErrorNumber = enuExceptionNumber.AU2x6309_Test_Error
            Trace.TraceError("Error : " & winError.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw winError
        End Try

        ' Unlike the other phases, Test returns its own Ok state and does not call the base
        ' model's Test.
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region " TestComplete "
    ''' <summary>
    ''' Correction de l'UA 2.6309
    ''' </summary>
    '''<returns>Retourne l'état de prêt à l'initialisation de la méthode </returns>
    ''' <remarks>
    ''' <para>Créé le : 01/06/2005</para>
    ''' <para></para>
    ''' <para>Historique :</para>
    ''' <para></para>
    ''' </remarks>
    Public Overrides Function TestComplete() As ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        
        Try

            ' A state other than Ok takes a cleanup branch. It restores the application settings
            ' before returning that state, so the user's settings come back even when closing is
            ' cut short.
            Dim testcompleteReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If testcompleteReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' When the shared tasks ask for a dialog and manual action, the folder cleanup is
                ' skipped. The settings are still restored and that state is returned.
                If testcompleteReadyState.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    ' Otherwise the application tries to close every file in the destination and
                    ' template folders. If that also fails, its state is returned instead of the
                    ' first one.
                    Dim newTestcompleteReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If newTestcompleteReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return newTestcompleteReadyState
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return testcompleteReadyState
            End If

            ' Presentation settings are restored before the working file closes, while the
            ' presentation is still open.
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources)

            ' On failure it returns at once, before the application settings are restored at the
            ' next step.
            testcompleteReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If testcompleteReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return testcompleteReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            ' Closing everything in the destination and template folders runs after the settings
            ' are restored. The copied exercise file therefore leaves nothing open there.
            testcompleteReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If testcompleteReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return testcompleteReadyState
            End If

            ' Quits the application only after every file it had open has been closed by the steps
            ' above.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            testcompleteReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If testcompleteReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return testcompleteReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim winError As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            winError.ErrorNumber = enuExceptionNumber.AU2x6309_TestComplete_Error
            Trace.TraceError("Error : " & winError.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw winError
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        presentation = Nothing
        returnShape = Nothing
        tag = Nothing

        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only after all cleanup steps return Ok and the fields are released. The final
        ' state comes from the base model.
        Return MyBase.TestComplete()

    End Function
#End Region

End Class
