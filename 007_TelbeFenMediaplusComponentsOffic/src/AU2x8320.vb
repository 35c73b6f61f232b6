' Runs one PowerPoint exercise through the assigned-unit lifecycle. PreInit checks the application
' and captures its settings. Init copies the source file into the working folder and opens it.
' InitComplete tags and shows slide 4 and saves the file. PreTest validates the presentation and
' locates the tagged picture on slide 4, Test scores it, and TestComplete restores the settings
' and closes the files. The phases share state through fields (userParameters from PreInit;
' presentation from Init, read by InitComplete, PreTest and Test; returnPicture from PreTest, read
' by Test), so they must run in that order, and each phase hands a non-Ok helper state straight
' back and only reaches the base method on full success.
Imports Microsoft.Office.Core
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component

''' <summary>
''' Each overridden phase pairs DebutTrace with a FinTrace on every exit path: early returns, both
''' catch blocks and the normal end. This keeps the start and end traces balanced whichever way a
''' phase leaves.
''' </summary>
Friend Class AU2x8320
    Inherits AssignedUnitModel
#Region "Properties"

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, before anything is changed. Init saves the
    ''' presentation settings through it, and TestComplete restores both from it, so PreInit must
    ''' have run before Init and TestComplete.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    'Tag Picture Indicator
    Private returnPicture As Tools.Tag.ShapeState

    'class tag
    Private tag As New Tools.Tag

    ' Instance opened Presentation
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
#End Region

#Region "Function"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
#End Region

#Region "déclaration des variables randomisées"
#Region "1 - Paths"
    'propriété de chemin 
    Protected Property Paths() As Paths
        Get
            ' Paths supplies the source, working and template folders that PreInit, Init, PreTest
            ' and TestComplete resolve against Resources.
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#End Region


#Region "Méthodes d'interface principales"

#Region "método PreInit"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Trace info of function
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim State As AssignedUnit.ReadyState

            ' Check if Application is installed
            State = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Installation is checked first; if it is not Ok, the dialog-box check and everything
            ' after it are skipped and that state is returned unchanged.
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return State
            End If

            ' Check if dialog box is closed
            State = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return State
            End If

            Dim applicationName As String = Resources.ApplicationProcessName
            Dim myresources As V1.AssignedUnit.ResourceManager = Resources

            My.Component.PreInit.CommonTasks(applicationName, myresources, Paths, Nothing)
            ' The settings are captured before Init opens or changes anything, so TestComplete can
            ' put the application back as it was.
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            State = My.Component.PreInit.FinalTasks(Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return State
            End If

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' A bare Throw rethrows with the original stack, so an exception that already carries
            ' an error number is not wrapped a second time.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit error number, logged through
            ' Trace.TraceError, and then thrown.
            Dim toRaise As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            toRaise.ErrorNumber = enuExceptionNumber.AU2x8320_preinit_error
            Trace.TraceError("Error : " & toRaise.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw toRaise
        End Try

        ' Trace info end of function
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every check above returned Ok; the base class supplies the final
        ' state.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "In The Initialisation Method of The Assigned"
    ' In this method, you must create your documents for the student who will pass the test.
    Public Overrides Function Init() As AssignedUnit.ReadyState

        ' Trace info of function
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' Declared outside the Try so the Finally block can clear it on every path, including a
        ' thrown exception.
        Dim FileInfos As FileInfos

        Try
            Dim State As AssignedUnit.ReadyState

            State = My.Component.Init.CommonTasks(Resources, Paths)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return State
            End If

            ' The source folder comes from Paths, and the destination is the working folder
            ' resolved for these Resources.
            Dim FoldersInfos As FolderInfos = New FolderInfos() With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Resources)}

            ' A single file pair: the resource File_SourceName_1 names the source and
            ' File_DestinationName_1 names the copy. The same destination key opens the file below
            ' and finds it again in PreTest, so the keys must stay in step.
            FileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            FoldersInfos.FileInfosList.Add(FileInfos)
            FileSystem.FileCopy(FoldersInfos, False)

            ' activation appli pour eviter une erreur en cas de schéma
            My.Component.ApplicationManager.Application.Activate()

            ' Open file (presentation) to work
            presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)
            ' If openFile returns Nothing, only the maximize step is skipped;
            ' SaveParamPresentation and FinalTasks still run.
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Save parameters of the presentation
            My.Component.Init.SaveParamPresentation(userParameters)

            My.Component.Init.FinalTasks(Resources, Paths, userParameters)
        Catch ex As WindowsApplicationException

            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim toRaise As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            toRaise.ErrorNumber = enuExceptionNumber.AU2x8320_init_error
            Trace.TraceError("Error : " & toRaise.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw toRaise
        Finally
            FileInfos = Nothing
        End Try

        ' Trace info end of function
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "Méthode InitComplete"
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Trace info of function
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            ' Works on the presentation opened in Init. Slide 4 is the exercise slide here, in
            ' PreTest and in Test, so changing it means changing every literal 4 together.
            My.Component.InitComplete.CommonTasks(presentation)

            'ANimation des formes incl dans le fichier de départ pour HTA

            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)

            'Mise en place des différentes zones sur la site de départ
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 4, True)
            'Sauvegarde du document 

            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' The FileSave command above has already run, so a non-Ok state here is returned after
            ' the file was saved.
            Dim State As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return State
            End If

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim toRaise As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            toRaise.ErrorNumber = enuExceptionNumber.AU2x8320_initcomplete_error
            Trace.TraceError("Error : " & toRaise.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw toRaise

        End Try

        ' Trace info end of function
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "In the PreTest Method of The Assigned"
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Trace info of function
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim State As AssignedUnit.ReadyState

            ' The PreTest checks run in a fixed order and stop at the first state that is not Ok.
            ' The file lookup and activity checks come before any shape check.
            State = My.Component.PreTest.CommonTasks(Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return State
            End If

            My.Component.ApplicationManager.Activate(False)

            ' Looks the working copy up by the same File_DestinationName_1 key that Init used to
            ' create and open it.
            State = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return State
            End If

            State = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return State
            End If

            ' TagOk runs before the slide and shape checks, so those only see a presentation that
            ' passed it.
            State = My.Component.PreTest.TagOk(Resources, presentation)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return State
            End If

            State = My.Component.PreTest.SlidesOk(Resources, presentation, 4)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return State
            End If

            ' Searches slide 4 of ActivePresentation for the shape tagged with Var_TagPicture. The
            ' result feeds IsFormDeleted, IsFormGrouped and later Test, so this call must stay
            ' ahead of them.
            returnPicture = tag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 4, Resources.GetStringValue("Var_TagPicture"), True)

            ' The picture found above is checked for deletion, with 0 cast to MsoAutoShapeType as
            ' the shape-type argument.
            State = My.Component.PreTest.IsFormDeleted(Resources, presentation, 4, returnPicture, CType(0, MsoAutoShapeType))
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return State
            End If

            ' IsFormCopied takes the tag name from Var_TagPicture rather than the returnPicture
            ' result.
            State = My.Component.PreTest.IsFormCopied(Resources, presentation, 4, Resources.GetStringValue("Var_TagPicture"))
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return State
            End If

            State = My.Component.PreTest.IsFormGrouped(Resources, presentation, 4, returnPicture)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return State
            End If

            ' FinalTasks is reached only after all shape checks returned Ok.
            State = My.Component.PreTest.FinalTasks(Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return State
            End If

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim toRaise As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            toRaise.ErrorNumber = enuExceptionNumber.AU2x8320_pretest_error
            Trace.TraceError("Error : " & toRaise.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw toRaise
        End Try
        ' Trace info end of function
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "In the Test Method of The Assigned unit"
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' The hex literal is the Integer -2147483648, widened to Single. TransparencyColor is
        ' compared against it first and then against 0.
        Dim InitialColor As Single = &H80000000
        ' Trace info of function
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' A new Result is assigned before the shape is read, so Score and Message start at their
        ' defaults on each call.
        result = New Interfaces.AssignedUnit.Result()

        Try
            ' Reads the picture at returnPicture.ShapeIndex on slide 4, so PreTest must have set
            ' returnPicture. The first match wins: a value equal to InitialColor scores 0 with
            ' Html_Response_SRF, then 0 scores 0 with Html_Response_B. For example, a value of 255
            ' passes both tests and scores 100.
            If presentation.Slides(4).Shapes(returnPicture.ShapeIndex).PictureFormat.TransparencyColor = InitialColor Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                ' Both failing answers still return Ok, because the grade travels in result rather
                ' than in the state.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If presentation.Slides(4).Shapes(returnPicture.ShapeIndex).PictureFormat.TransparencyColor = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Any transparency color other than the two values above counts as a correct answer.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim toRaise As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            toRaise.ErrorNumber = enuExceptionNumber.AU2x8320_test_error
            Trace.TraceError("Error : " & toRaise.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw toRaise
        End Try

        ' The "Ok" trace detail is written only on the scoring path that reaches 100.
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "In the TestComplete Method of The Assigned unit"
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        ' Trace info of function
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try


            ' CommonTasks picks the path. Ok runs the full close-down; None still closes every
            ' file in the working and template folders; any other state skips closing altogether.
            Dim State As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If State.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        ' Application settings are restored on each early return from the
                        ' CommonTasks branch, whether or not the folder close succeeded.
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeState
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return State
            End If

            ' Presentation settings saved in Init are restored before CloseWorkingFile, while the
            ' working file is still open.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            State = My.Component.TestComplete.CloseOtherFiles(Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return State
            End If

            ' Application settings are restored only after CloseOtherFiles returned Ok, and before
            ' the folder-wide close below.
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            State = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return State
            End If
            ' Runs only after the folder close returned Ok, and is followed by FinalTasks as the
            ' last check.
            My.Component.TestComplete.QuitAppForHiddenPresentation()
            State = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return State
            End If
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim toRaise As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            toRaise.ErrorNumber = enuExceptionNumber.AU2x8320_testcomplete_error
            Trace.TraceError("Error : " & toRaise.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw toRaise
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        presentation = Nothing
        tag = Nothing
        returnPicture = Nothing

        ' Trace info end of function
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region
#End Region

    ''' <summary>
    ''' Error numbers assigned to the wrapped exception in each phase, one consecutive value per
    ''' phase from PreInit through TestComplete.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x8320_preinit_error = 74531808
        AU2x8320_init_error = 74531809
        AU2x8320_initcomplete_error = 74531810
        AU2x8320_pretest_error = 74531811
        AU2x8320_test_error = 74531812
        AU2x8320_testcomplete_error = 74531813
    End Enum

End Class
