' Grades one PowerPoint exercise through the assigned-unit lifecycle PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, each overriding the base and passing most work to the
' My.Component phase helpers. PreInit saves the user's application parameters, and Init copies the
' exercise file into the destination folder and opens it. InitComplete tags the shapes of slide 1,
' finds the triangle by its tag and records its first adjustment value. PreTest finds that shape
' again and checks that the presentation is still usable, then Test scores the shape's type, size,
' position, rotation and changed adjustment. TestComplete restores the saved parameters and closes
' files; the fields carry state between phases, so the phases rely on being called in that order
' on one instance.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports Interface_AssignedUnit = TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Component_Assigned_Unit = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Client_Plugin_Base_V1 = TelbeFen.Mediaplus.Client.Plugin.Base.V1


''' <summary>
''' Every phase follows one pattern: it returns at once with any non-Ok ReadyState from a helper,
''' rethrows WindowsApplicationException untouched, and wraps any other exception with its own
''' number from enuExceptionNumber. MyBase's result is returned only when every step of the phase
''' passes.
''' </summary>
Friend Class AU2x8307
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by PreInit before the exercise changes anything; Init passes it to
    ''' SaveParamPresentation and FinalTasks, and TestComplete hands it back to
    ''' RestoreParamPresentation and RestoreParamApplication.
    ''' </summary>
    Private savedUserParameters As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.UserParameters

    ''' <summary>
    ''' Baseline value of the triangle's first adjustment handle, read in InitComplete before the
    ''' user works on the file; Test fails the answer while the value still equals it.
    ''' </summary>
    Private adjustment As Double

    ''' <summary>
    ''' Result of Tag.CheckPresentationShape for the triangle tag on slide 1: set in InitComplete,
    ''' refreshed in PreTest, and its ShapeIndex is the index Test uses in Slides(1).Shapes.
    ''' </summary>
    Private returnShape As Tools.Tag.ShapeState
    ''' <summary>
    ''' Helper whose CheckPresentationShape locates the tagged shape for InitComplete and PreTest;
    ''' set to Nothing at the end of a completed TestComplete.
    ''' </summary>
    Private shapeTag As New Tag
    ''' <summary>
    ''' Presentation returned by openFile in Init, or Nothing if the open returned nothing; it is
    ''' passed to the PreTest checks and read directly by Test.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    ''' <summary>
    ''' Set as ErrorNumber on the wrapped exception by the catch block of the matching phase, so a
    ''' trace shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x8307_preinit_error = 74531718
        AU2x8307_init_error = 74531719
        AU2x8307_initcomplete_error = 74531720
        AU2x8307_pretest_error = 74531721
        AU2x8307_test_error = 74531722
        AU2x8307_testcomplete_error = 74531723
        AU2x8307_isformdeleted307_error = 74531724
    End Enum


    Public Overrides ReadOnly Property Guid() As Guid

        Get

            Return New Guid()
        End Get

    End Property

#Region "Paths"
    ''' <summary>
    ''' Shadows the base Paths with the PowerPoint-specific type over the same pioPaths field; CType
    ''' throws InvalidCastException if pioPaths holds an object of another type.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths
        Get
            Return CType(Me.pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region "Phase de pré-initialisation (Méthode PreInit)"
    Public Overrides Function PreInit() As Component_Assigned_Unit.ReadyState
        ' Every exit from this phase, whether an early return, a rethrow or the normal end, calls
        ' FinTrace, so DebutTrace and FinTrace stay paired.
        Tracehelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            ' Vérification de la présence de l'application
            Dim readyStateReturned As Component_Assigned_Unit.ReadyState
            ' The checks run in order and stop at the first non-Ok state, so the dialog-box test
            ' and the parameter saving only happen once the application is found.
            readyStateReturned = My.Component.PreInit.isApplicationInstalled(Me.Resources)

            If (readyStateReturned.ReadyState <> Component_Assigned_Unit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return readyStateReturned
            End If

            ' Teste si une boite de dialogue est déjà ouverte
            readyStateReturned = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)

            If (readyStateReturned.ReadyState <> Component_Assigned_Unit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return readyStateReturned
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            ' Sauvegarde des paramètres utilisateur (modifiés par les AU)
            savedUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            ' FinalTasks runs after the parameters are saved, so even a non-Ok state here leaves
            ' savedUserParameters filled.
            readyStateReturned = My.Component.PreInit.FinalTasks(Me.Resources)

            If (readyStateReturned.ReadyState <> Component_Assigned_Unit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return readyStateReturned
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' Exceptions already of the plugin's type keep their own ErrorNumber; only other
            ' exceptions are wrapped below.
            Throw
        Catch ex As Exception
            Dim wrappedException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString, ex)
            wrappedException.ErrorNumber = enuExceptionNumber.AU2x8307_preinit_error
            Trace.TraceError("Error : " & wrappedException.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw wrappedException
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only when every check returned Ok, so the base class decides the final state.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Phase d'initialisation (Méthode  initialize)"
    ''' <summary>
    ''' Runs after PreInit has filled savedUserParameters, which SaveParamPresentation and
    ''' FinalTasks receive here.
    ''' </summary>
    Public Overrides Function Init() As Component_Assigned_Unit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString, "Init")

        Try

            Dim readyStateReturned As Component_Assigned_Unit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)

            If (readyStateReturned.ReadyState <> Component_Assigned_Unit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "Init")
                Return readyStateReturned
            End If

            ' Copy Files
            Dim folderInfos As New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths(Me.Resources)}
            ' One file is copied, with source and destination names taken from the resources, from
            ' Paths.SourceFilePath into the folder the default Paths indexer gives for these
            ' resources; openFile below and PreTest use the same File_DestinationName_1 key.
            Dim fileInfos As Client.Plugin.Base.Component.FileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            ' The application is activated before the open; the maximise below targets
            ' ActiveWindow, so it acts on whichever window is active after openFile.
            My.Component.ApplicationManager.Application.Activate()

            presentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If
            My.Component.Init.SaveParamPresentation(savedUserParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, savedUserParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wrappedException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            wrappedException.ErrorNumber = enuExceptionNumber.AU2x8307_init_error
            Trace.TraceError("Error : " & wrappedException.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw wrappedException
        Finally
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "Init")

        Return MyBase.Init()

    End Function
#End Region

#Region "Phase d'initialisation finale (Méthode InitComplete)"
    ''' <summary>
    ''' Needs the presentation from Init and sets the two fields Test depends on, returnShape and
    ''' adjustment.
    ''' </summary>
    Public Overrides Function InitComplete() As Component_Assigned_Unit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try

            ' From the next line on, this phase works on the application's ActivePresentation
            ' rather than the presentation field, so the baseline read below assumes the file
            ' opened by Init is the active one.
            My.Component.InitComplete.CommonTasks(presentation)
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)
            ' Slide 1 is tagged first, because CheckPresentationShape then searches it for the
            ' Var_TagTriangle tag.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation(), 1, False)

            returnShape = shapeTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation(), 1, Me.Resources.GetStringValue("Var_TagTriangle"), False)

            ' Read after the lookup so that ShapeIndex points at the tagged triangle; PowerPoint
            ' interop indexes Adjustments from 1.
            adjustment = My.Component.ApplicationManager.Application.ActivePresentation.Slides(1).Shapes(returnShape.ShapeIndex).Adjustments(1)

            ' Saves the active presentation through the FileSave ribbon command after tagging and
            ' before FinalTasks runs.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim readyStateReturned As Component_Assigned_Unit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)

            If (readyStateReturned.ReadyState <> Component_Assigned_Unit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return readyStateReturned
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception

            Dim wrappedException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, ex)
            wrappedException.ErrorNumber = enuExceptionNumber.AU2x8307_initcomplete_error
            Trace.TraceError("Error : " & wrappedException.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw wrappedException
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function
#End Region

#Region "Pré-test (Méthode PreTest)"
    Public Overrides Function PreTest() As Component_Assigned_Unit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try

            ' Each helper returns a state that the caller acts on, for example
            ' ShowDialogAndStartAgain from IsFormDeleted307, and the first non-Ok state stops the
            ' chain.
            Dim readyStateReturned As Component_Assigned_Unit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            If (readyStateReturned.ReadyState <> Component_Assigned_Unit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyStateReturned
            End If

            My.Component.ApplicationManager.Activate(False)

            ' Looked up with the same File_DestinationName_1 key that Init used to copy and open
            ' the file.
            readyStateReturned = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))

            If (readyStateReturned.ReadyState <> Component_Assigned_Unit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyStateReturned
            End If

            readyStateReturned = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If (readyStateReturned.ReadyState <> Component_Assigned_Unit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyStateReturned
            End If

            readyStateReturned = My.Component.PreTest.TagOk(Me.Resources, presentation)

            If (readyStateReturned.ReadyState <> Component_Assigned_Unit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyStateReturned
            End If

            ' Runs before the shape lookup, so the shape checks only see a presentation that
            ' passed the slide check.
            readyStateReturned = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 4)

            If (readyStateReturned.ReadyState <> Component_Assigned_Unit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyStateReturned
            End If

            ' The triangle is looked up again, now with True, so that ShapeIndex and LessShape
            ' describe slide 1 as it is now rather than at InitComplete; IsFormDeleted307,
            ' IsFormGrouped and Test all read this refreshed state.
            returnShape = shapeTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation(), 1, Me.Resources.GetStringValue("Var_TagTriangle"), True)


            ' Runs before IsFormCopied and IsFormGrouped, so a missing triangle is reported with
            ' its dialog before those checks look at slide 1.
            readyStateReturned = IsFormDeleted307(Me.Resources, presentation, 1, returnShape)

            If (readyStateReturned.ReadyState <> Component_Assigned_Unit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyStateReturned
            End If

            ' Unlike the checks around it, IsFormCopied takes the tag name instead of returnShape.
            readyStateReturned = My.Component.PreTest.IsFormCopied(Me.Resources, presentation, 1, Me.Resources.GetStringValue("Var_TagTriangle"))
            If (readyStateReturned.ReadyState <> Component_Assigned_Unit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyStateReturned
            End If

            readyStateReturned = My.Component.PreTest.IsFormGrouped(Me.Resources, presentation, 1, returnShape)
            If (readyStateReturned.ReadyState <> Component_Assigned_Unit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyStateReturned
            End If

            readyStateReturned = My.Component.PreTest.FinalTasks(Me.Resources)

            If (readyStateReturned.ReadyState <> Component_Assigned_Unit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyStateReturned
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wrappedException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString, ex)
            wrappedException.ErrorNumber = enuExceptionNumber.AU2x8307_pretest_error
            Trace.TraceError("Error : " & wrappedException.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw wrappedException
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Fonction de test  (Méthode Test)"
    Public Overrides Function Test(ByRef result As Interface_AssignedUnit.Result) As Component_Assigned_Unit.ReadyState

        Dim num As Integer = 0

        Tracehelp.DebutTrace(Me.GetType().ToString, "Test")

        ' Assigned before the Try, so the caller's result already holds a fresh Result even if a
        ' later step throws.
        result = New Interface_AssignedUnit.Result()

        Try

            ' Every check below reads slide 1 at this index from the last CheckPresentationShape
            ' call, which is PreTest's.
            num = returnShape.ShapeIndex


            ' Shape different
            If presentation.Slides(1).Shapes(num).Type <> Microsoft.Office.Core.MsoShapeType.msoAutoShape OrElse presentation.Slides(1).Shapes(num).AutoShapeType <> Microsoft.Office.Core.MsoAutoShapeType.msoShapeIsoscelesTriangle Then
                ' Noté comme faux
                result.Score = 0
                ' Message d'erreur
                result.Message = Me.Resources.GetStringValue("Html_Response_D")

                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                ' A wrong answer is a score, not an error: each failing check sets Score 0 and its
                ' own message and still returns Ok. The first failing check wins, so the order
                ' type, size, position, rotation, adjustment decides which message the user sees.
                Return New Component_Assigned_Unit.ReadyState(Component_Assigned_Unit.ReadyState.EnuReadyState.Ok)
            End If

            ' Width and height are rounded to three decimals before the exact comparison, so
            ' 170.0794 becomes 170.079 and passes, while 170.0796 becomes 170.08 and fails. Or
            ' does not short-circuit, so both properties are read even when the first already
            ' differs.
            If Math.Round(CDbl(presentation.Slides(1).Shapes(num).Width), 3) <> 170.079 Or Math.Round(CDbl(presentation.Slides(1).Shapes(num).Height), 3) <> 170.079 Then
                ' Noté comme faux
                result.Score = 0
                ' Message d'erreur
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New Component_Assigned_Unit.ReadyState(Component_Assigned_Unit.ReadyState.EnuReadyState.Ok)
            End If

            ' Position uses the same three-decimal rounding, with Top and Left checked against
            ' different targets.
            If Math.Round(CDbl(presentation.Slides(1).Shapes(num).Top), 3) <> 56.693 Or Math.Round(CDbl(presentation.Slides(1).Shapes(num).Left), 3) <> 737.008 Then
                ' Noté comme faux
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New Component_Assigned_Unit.ReadyState(Component_Assigned_Unit.ReadyState.EnuReadyState.Ok)
            End If

            ' Rotation is compared exactly, with no rounding, so any non-zero angle, however
            ' small, fails.
            If presentation.Slides(1).Shapes(num).Rotation <> 0.0F Then
                ' Noté comme faux
                result.Score = 0
                ' Message d'erreur
                result.Message = Me.Resources.GetStringValue("Html_Response_C")

                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New Component_Assigned_Unit.ReadyState(Component_Assigned_Unit.ReadyState.EnuReadyState.Ok)
            End If

            ' Compared exactly with the InitComplete baseline: the answer fails only when the
            ' handle is unchanged, and a change in either direction passes this check.
            If presentation.Slides(1).Shapes(num).Adjustments(1) = adjustment Then
                ' Noté comme faux
                result.Score = 0
                ' Message d'erreur
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")

                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New Component_Assigned_Unit.ReadyState(Component_Assigned_Unit.ReadyState.EnuReadyState.Ok)
            End If


            ' Notation
            result.Score = 100
            ' Affecter un message de réussite
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wrappedException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString, ex)
            wrappedException.ErrorNumber = enuExceptionNumber.AU2x8307_test_error
            Trace.TraceError("Error : " & wrappedException.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw wrappedException
        Finally

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        ' Reached only after every check passed, with Score 100 and the HtmlWellDone message
        ' already set.
        Return New Component_Assigned_Unit.ReadyState(Component_Assigned_Unit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "Restauration des informations après l'exécution (Méthode TestComplete)"
    Public Overrides Function TestComplete() As Component_Assigned_Unit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try

            ' The phase has two paths: a non-Ok common state restores the application parameters
            ' and returns early, while Ok runs the full cleanup below.
            Dim readyStateReturned As Component_Assigned_Unit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If (readyStateReturned.ReadyState <> Component_Assigned_Unit.ReadyState.EnuReadyState.Ok) Then
                ' Only the None state gets the extra folder cleanup; other non-Ok states go
                ' straight to the restore below.
                If (readyStateReturned.ReadyState = Component_Assigned_Unit.ReadyState.EnuReadyState.None) Then

                    ' On a Warning, the files in the warning and template folders are closed
                    ' first. If that fails, the saved application parameters are restored and its
                    ' own state is returned.
                    Dim closeAllFilesInJalralorFoldersReadyState As Component_Assigned_Unit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

                    If (closeAllFilesInJalralorFoldersReadyState.ReadyState <> Component_Assigned_Unit.ReadyState.EnuReadyState.Ok) Then
                        My.Component.TestComplete.RestoreParamApplication(savedUserParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return closeAllFilesInJalralorFoldersReadyState
                    End If
                End If
                ' Restores the application parameters on this path whether or not the folder
                ' cleanup above ran.
                My.Component.TestComplete.RestoreParamApplication(savedUserParameters)
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyStateReturned
            End If

            ' Presentation parameters are restored while the working file is still open, then the
            ' file is closed.
            My.Component.TestComplete.RestoreParamPresentation(savedUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Resources)

            readyStateReturned = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If (readyStateReturned.ReadyState <> Component_Assigned_Unit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyStateReturned
            End If

            ' Application parameters are restored after the working file and the other files are
            ' closed, and before the folder cleanup.
            My.Component.TestComplete.RestoreParamApplication(savedUserParameters)

            readyStateReturned = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If (readyStateReturned.ReadyState <> Component_Assigned_Unit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyStateReturned
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            readyStateReturned = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)

            If (readyStateReturned.ReadyState <> Component_Assigned_Unit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyStateReturned
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wrappedException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            wrappedException.ErrorNumber = enuExceptionNumber.AU2x8307_testcomplete_error
            Trace.TraceError("Error : " & wrappedException.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw wrappedException
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        presentation = Nothing
        returnShape = Nothing
        shapeTag = Nothing

        Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function
#End Region

#Region "Méthode propre a cette AU"
    ''' <summary>
    ''' Turns returnShape.LessShape into a ReadyState: when it is set, the method returns
    ''' ShowDialogAndStartAgain with a warning box built from General_Message_D, with an OK button
    ''' and an exclamation icon; otherwise it returns Ok. The box is filled before the test, so it
    ''' is built on both paths.
    ''' </summary>
    Private Function IsFormDeleted307(resourceManager As Client.Plugin.Base.V1.ResourceManager, presentation As Microsoft.Office.Interop.PowerPoint.Presentation, numSlide As Integer, returnShape As Tag.ShapeState) As Component_Assigned_Unit.ReadyState

        Dim box As New Client_Plugin_Base_V1.Forms.MessageBoxContent

        Tracehelp.DebutTrace(Me.GetType().ToString, "IsFormDeleted307")

        Try

            box.Message = resourceManager.GetStringValue("General_Message_D")
            box.Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
            box.Buttons = Windows.Forms.MessageBoxButtons.OK
            box.Icon = Windows.Forms.MessageBoxIcon.Exclamation

            If returnShape.LessShape Then

                Tracehelp.FinTrace(Me.GetType().ToString, "IsFormDeleted307", "ShowDialogAndStartAgain")
                Return New Component_Assigned_Unit.ReadyState(Component_Assigned_Unit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, box)

            End If

            Tracehelp.FinTrace(Me.GetType().ToString, "IsFormDeleted307", "Ok")
            Return New Component_Assigned_Unit.ReadyState(Component_Assigned_Unit.ReadyState.EnuReadyState.Ok)

        Catch ex As Common.Exceptions.WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString, "IsFormDeleted307")
            Throw
        Catch ex As Exception
            ' Wrapped with its own number, separate from PreTest's, even though PreTest is the
            ' caller.
            Dim wrappedException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsFormDeleted", ex)
            wrappedException.ErrorNumber = enuExceptionNumber.AU2x8307_isformdeleted307_error
            Trace.TraceError("Error : " & wrappedException.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString, "IsFormDeleted307")
            Throw wrappedException
        End Try


    End Function
#End Region

End Class
