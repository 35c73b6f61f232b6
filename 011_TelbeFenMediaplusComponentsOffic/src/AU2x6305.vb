' Runs one PowerPoint exercise through the lifecycle phases of AssignedUnitModel: PreInit checks
' the application and saves its settings, Init copies the exercise file into the working folder
' and opens it, and InitComplete tags the shapes on slide 1, records the slide-master tag values
' and saves. PreTest then checks the learner's working presentation, including the tagged
' rectangle on slide 1. Test counts the tagged rectangles to give the score, and TestComplete
' restores the saved settings and closes the files. The fields presentation, userParams, tagTool,
' shapeDesign, shapeLayout and returnShape carry state from one phase to the next, so the phases
' only work when called in that order.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports PPT = Microsoft.Office.Interop.PowerPoint
Imports MsoCore = Microsoft.Office.Core

''' <summary>
''' Every phase override follows one pattern: open a trace, run steps that each return a ReadyState,
''' return the first non-Ok state at once, and close the trace before every exit.
''' WindowsApplicationException is rethrown as it is, while any other exception is wrapped with that
''' phase's enuExceptionNumber. Only a phase that gets through all its steps falls through to the
''' base implementation.
''' </summary>
Friend Class AU2x6305
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Holds Nothing until PreInit fills it from SaveParamApplication. It is then passed to Init's
    ''' SaveParamPresentation and FinalTasks and to every restore call in TestComplete.
    ''' </summary>
    Private userParams As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Stays 0 until InitComplete stores the value of TagDesignSM. PreTest passes it to
    ''' NewShapeInMask and IsSlideMasterOK.
    ''' </summary>
    Private shapeDesign As Integer = 0
    ''' <summary>
    ''' Set in InitComplete from the master custom layout that matches slide 1's layout name.
    ''' PreTest reads it next to shapeDesign for the same two mask checks.
    ''' </summary>
    Private shapeLayout As Integer = 0
    ''' <summary>
    ''' Filled in PreTest by CheckPresentationShape and then handed to IsFormDeleted305 and
    ''' IsFormGrouped.
    ''' </summary>
    Private returnShape As Tag.ShapeState
    ''' <summary>
    ''' One Tag instance is shared by InitComplete, PreTest and Test. A TestComplete that gets
    ''' through all its steps sets it to Nothing, so those phases must run before that point.
    ''' </summary>
    Private tagTool As Tag = New Tag()
    Private customLayout As PPT.CustomLayout = Nothing
    ''' <summary>
    ''' The working copy opened in Init; InitComplete, PreTest and Test all read slide 1 of this
    ''' object.
    ''' </summary>
    Private presentation As PPT.Presentation = Nothing

#Region "Initialize"
    ' Retourne le guid associé à l'assignedunit (Unique)
    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property
    ' Retourne On récupère le BON chemin via l'objet Paths
    Protected Property Paths() As Component.Paths
        Get
            ' Narrows the inherited pioPaths storage to the component's Paths type; CType throws
            ' InvalidCastException if a different type was stored there. The setter writes the
            ' same field, so the getter returns what was assigned.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region
#Region "PreInit"
    ''' <summary>
    ''' The checks run in sequence and the first non-Ok state is returned, so the user settings are
    ''' saved only once the application is installed and no dialog box is open.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim lrsReturn As ReadyState
            'Is application installed
            lrsReturn = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' A non-Ok state goes back to the caller unchanged, so the caller can show its dialog
            ' or message, and MyBase.PreInit is not reached.
            If lrsReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lrsReturn
            End If
            ' Is dialog box closed
            lrsReturn = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If lrsReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lrsReturn
            End If
            ' Common tasks 
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)
            ' User parameters
            userParams = My.Component.PreInit.SaveParamApplication(Me.Resources)
            ' Final tasks
            lrsReturn = My.Component.PreInit.FinalTasks(Me.Resources)
            If lrsReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lrsReturn
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException already carries its error number, so a plain Throw
            ' passes it on with its stack trace intact.
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException, which makes the error number set on the next line
            ' phase-specific.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6305_PreInit_Error
            Trace.TraceError("Error : " + newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only after FinalTasks has reported Ok.
        Return MyBase.PreInit()
    End Function
#End Region
#Region "Init"
    Public Overrides Function Init() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so that the Finally block can clear them on every exit path.
        Dim liFileInfos As FileInfos
        Dim liFolderInfos As FolderInfos
        Try
            Dim lrsReturn As ReadyState
            ' Common tasks
            lrsReturn = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If lrsReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return lrsReturn
            End If
            ' Copy files in working folder 
            liFolderInfos = New FolderInfos
            ' The copy goes from the source path into the working folder, so the learner edits a
            ' copy and the source file stays as it is.
            liFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            liFolderInfos.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
            ' The destination name under File_DestinationName_1 is used again to open the file
            ' below and in PreTest's GetPresentation, so these resource keys must name the same
            ' file.
            liFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            liFolderInfos.FileInfosList.Add(liFileInfos)
            FileSystem.FileCopy(liFolderInfos, False)
            ' Activating PowerPoint before the Open call makes the new presentation's window the
            ' ActiveWindow that gets maximized below.
            My.Component.ApplicationManager.Application.Activate()
            ' Open power point presentation
            Me.presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' If Open returned Nothing the window is left as it is, but the parameter saving and
            ' final tasks below still run.
            If Not Me.presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PPT.PpWindowState.ppWindowMaximized
            End If
            ' User parameters
            My.Component.Init.SaveParamPresentation(userParams)
            ' Final tasks
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParams)
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6305_Init_Error
            Trace.TraceError("Error : " + newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' Runs on success and on failure, dropping the references to the copy descriptors.
            liFolderInfos = Nothing
            liFileInfos = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region
#Region "InitComplete"
    Public Overrides Function InitComplete() As ReadyState
        ' Created per call and set to Nothing in Finally; it is used only to look up the master
        ' custom layout.
        Dim commonTools As New Tools.Common
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' in specific :  Add tag and get tag of shapes
            My.Component.InitComplete.CommonTasks(presentation)
            ' Slide 1 is made active in normal view before tagging, because the tag and master
            ' lookups below all address slide 1.
            My.Component.InitComplete.ActiveSlide(PPT.PpViewType.ppViewNormal, 1, True)
            My.Component.InitComplete.TagShapes(Me.presentation, 1, False)
            ' Records the design-level tag value that PreTest later compares the slide master
            ' against.
            shapeDesign = tagTool.TagDesignSM(Me.presentation, 0)
            ' The master layout is found by the name of slide 1's CustomLayout, and Slides(1) uses
            ' PowerPoint's 1-based indexing. If the presentation has no slides, the COM error is
            ' wrapped by the generic Catch below.
            shapeLayout = tagTool.TagSlideMasterLayout(commonTools.GetMasterCustomLayout(Me.presentation.Slides(1).CustomLayout.Name, Me.presentation, 1))
            ' Save file
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            ' Final tasks
            Dim lrsReturn As ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            ' The file is already saved at this point, so a non-Ok FinalTasks still leaves the
            ' tagged version on disk.
            If lrsReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return lrsReturn
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6305_InitComplete_Error
            Trace.TraceError("Error : " + newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        Finally
            ' Cleared in Finally so the helper is dropped even when a step throws.
            commonTools = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region
#Region "PreTest"
    ''' <summary>
    ''' The checks run from general to specific: the application and file come first, then the tags
    ''' and slide count, then the rectangle, its grouping and the slide master. Only the first
    ''' failing check is reported.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim lrsReturn As ReadyState
            ' Common tasks
            lrsReturn = My.Component.PreTest.CommonTasks(Me.Resources)
            If lrsReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lrsReturn
            End If
            ' Open application
            My.Component.ApplicationManager.Activate(False)
            ' Open presentation
            lrsReturn = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If lrsReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lrsReturn
            End If
            '  current Presentation is active
            lrsReturn = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
            If lrsReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lrsReturn
            End If
            ' TagOK
            lrsReturn = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
            If lrsReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lrsReturn
            End If
            ' slide must be same in presentation file and working file
            lrsReturn = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 4)
            ' The value 4 is passed to SlidesOk alongside the presentation; its meaning lies
            ' inside SlidesOk.
            If lrsReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lrsReturn
            End If
            ' rectangle inserted
            Me.returnShape = Me.tagTool.CheckPresentationShape(Me.presentation, 1, Me.Resources.GetStringValue("Var_TagRectangle"), True)
            ' Uses this class's own check instead of a shared one, because it also requires the
            ' shape at the recorded index to still be a rectangle.
            lrsReturn = Me.IsFormDeleted305(Me.Resources, Me.presentation, 1, Me.returnShape)
            If lrsReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lrsReturn
            End If
            ' group of rectangle nodes
            lrsReturn = My.Component.PreTest.IsFormGrouped(Me.Resources, Me.presentation, 1, Me.returnShape)
            ' Runs only after the rectangle is known to exist and still be a rectangle, and uses
            ' the same returnShape.
            If lrsReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lrsReturn
            End If
            ' shape inserted in mask
            lrsReturn = My.Component.PreTest.NewShapeInMask(Me.Resources, 1, Me.presentation, 1, Me.shapeDesign, Me.shapeLayout)
            ' Slide 1 and the shapeDesign and shapeLayout recorded in InitComplete are passed
            ' here; if InitComplete has not run, both values are still 0.
            If lrsReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lrsReturn
            End If
            ' slideMaster OK
            lrsReturn = My.Component.PreTest.IsSlideMasterOK(Me.Resources, Me.presentation, Me.shapeDesign, 1, Me.customLayout, Me.shapeLayout, 1)
            ' Me.customLayout is passed here with slide 1 and the two recorded tag values.
            If lrsReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lrsReturn
            End If
            ' Final tasks
            lrsReturn = My.Component.PreTest.FinalTasks(Me.Resources)
            If lrsReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lrsReturn
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6305_PreTest_Error
            Trace.TraceError("Error : " + newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region
#Region "Test"
    ''' <summary>
    ''' Any Result passed in is replaced by a new instance, so no score or message from an earlier
    ''' call survives.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim shapeNb As Integer = 0
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Instanciate new result
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            ' Count rectangle nodes
            shapeNb = Me.tagTool.CountTagShape(Me.presentation, 1, Me.Resources.GetStringValue("Var_TagRectangle"), Nothing)
            ' Exactly one shape carrying the Var_TagRectangle tag on slide 1 gives score 0 with
            ' Html_Response_A. Any other count gives score 100 with HtmlWellDone, for example 0 or
            ' 3 tagged shapes.
            If shapeNb = 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' Both outcomes return Ok; this branch exits early only so that its trace can
                ' carry the response key.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            ' If unknow exception : Send exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6305_Test_Error
            Trace.TraceError("Error : " + newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        End Try
        ' The trace label "Ok" marks the score-100 path.
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
#End Region
#Region "TestComplete"
    ''' <summary>
    ''' Has two exit routes. If CommonTasks is not Ok, only the application settings are restored,
    ''' with files closed first when the state is None. If it is Ok, the full cleanup runs and the
    ''' fields are released.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim lrsReturn As ReadyState
            ' Common tasks
            lrsReturn = My.Component.TestComplete.CommonTasks(Me.Resources)
            If lrsReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Of all the non-Ok states, only None triggers closing the files in the working
                ' and template folders before returning.
                If lrsReturn.ReadyState = ReadyState.EnuReadyState.None Then
                    ' Close working file and files which are opened in template folders
                    ' and in working folder
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    ' If closing fails, the application settings are still restored, and the close
                    ' state is returned in place of the CommonTasks state.
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParams)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                ' User parameters
                My.Component.TestComplete.RestoreParamApplication(userParams)
                ' Whichever non-Ok state came from CommonTasks goes back to the caller here, after
                ' the settings were restored.
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lrsReturn
            Else
                ' Restore presentation saved parameters and close presentation
                My.Component.TestComplete.RestoreParamPresentation(userParams)
                ' The presentation settings are restored before the working file is closed, and
                ' the application settings are restored only after the other files are closed.
                My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
                ' Close other files which may be there
                lrsReturn = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
                ' An early return here skips RestoreParamApplication, the folder cleanup and
                ' releasing the fields.
                If lrsReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return lrsReturn
                End If
                ' User parammeters
                My.Component.TestComplete.RestoreParamApplication(userParams)
                ' Close working file and files in template folder and working folder
                lrsReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                ' Runs after the working file and the other files have been closed, as a final
                ' sweep of both folders.
                If lrsReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return lrsReturn
                End If
                ' Quite application for presentations which are not show
                My.Component.TestComplete.QuitAppForHiddenPresentation()
                ' Runs after PowerPoint was told to quit for hidden presentations, so it sees the
                ' application in that state.
                lrsReturn = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
                If lrsReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return lrsReturn
                End If
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6305_TestComplete_Error
            Trace.TraceError("Error : " + newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        Me.presentation = Nothing
        Me.tagTool = Nothing
        ' returnShape is released here as well, so the next PreTest has to compute it again.
        Me.returnShape = Nothing
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region
#Region "Form Shortcut 305"
    ''' <summary>
    ''' The presentation and returnShape parameters hide the fields of the same name, so this method
    ''' works only on the arguments passed in. Both failure cases return the same warning built from
    ''' General_Message_D.
    ''' </summary>
    Private Function IsFormDeleted305(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal presentation As PPT.Presentation, ByVal numSlide As Integer, ByVal returnShape As Tag.ShapeState) As ReadyState
        Dim msg As New MessageBoxContent()
        Tracehelp.DebutTrace(Me.GetType.ToString, "IsFormDeleted305")
        Try
            With msg
                .Message = resources.GetStringValue("General_Message_D")
                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Warning
            End With
            ' if form is deleted : less shape in slide
            If returnShape.LessShape Then
                ' LessShape is tested before the type check, so a removed rectangle is reported
                ' without looking up the shape at ShapeIndex.
                Tracehelp.FinTrace(Me.GetType.ToString, "IsFormDeleted305", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msg)
            End If
            ' if form is replace : type of shape has changed
            If Not presentation.Slides(numSlide).Shapes(returnShape.ShapeIndex).AutoShapeType = MsoCore.MsoAutoShapeType.msoShapeRectangle Then
                ' Reached when the shape at ShapeIndex on slide numSlide has an AutoShapeType
                ' other than msoShapeRectangle, which means it was replaced by another form.
                Tracehelp.FinTrace(Me.GetType.ToString, "IsFormDeleted305", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msg)
            End If
            Tracehelp.FinTrace(Me.GetType.ToString, "IsFormDeleted305", "Ok")
            ' Ok only when the shape count did not drop and the indexed shape is still a
            ' rectangle.
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "IsFormDeleted305")
            Throw
        Catch ex As Exception
            ' If unknow exception : Send exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsFormDeleted", ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6305_IsFormDeleted305_Error
            Trace.TraceError("Error : " + newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "IsFormDeleted305")
            Throw newEx
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Consecutive codes, one for each lifecycle phase and one for IsFormDeleted305. Each Catch
    ''' sets its own code on the wrapped exception, so the number tells which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6305_PreInit_Error = 22492678
        AU2x6305_Init_Error = 22492679
        AU2x6305_InitComplete_Error = 22492680
        AU2x6305_PreTest_Error = 22492681
        AU2x6305_Test_Error = 22492682
        AU2x6305_TestComplete_Error = 22492683
        AU2x6305_IsFormDeleted305_Error = 22492684
    End Enum
End Class
