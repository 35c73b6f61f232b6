' Automates one PowerPoint exercise as an assigned unit, driven through the lifecycle PreInit,
' Init, InitComplete, PreTest, Test and TestComplete, with each step returning a ReadyState.
' PreInit records the user's application settings, Init copies and opens a working presentation,
' and InitComplete tags its shapes, records shape counts for the design and layout, and saves the
' file. PreTest re-checks that working file against those saved counts and tags before Test grades
' the preset text effect on slide 1's title shape, and TestComplete restores settings and closes
' files. The presentation, the title shape state, the custom layout and the counts live in fields,
' so the steps must run in that order on one instance.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.core
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Interop.PowerPoint.Constants
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Office
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component

Friend Class AU2x6312
    Inherits AssignedUnitModel
#Region "Enumerations"
    ''' <summary>
    ''' One error number per lifecycle step plus one for CheckMask, in consecutive order. Each is
    ''' stamped on the wrapping exception that the matching method's generic catch throws, so a
    ''' logged number shows which step failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6312_PreInit_Error = 22492724
        AU2x6312_Init_Error = 22492725
        AU2x6312_InitComplete_Error = 22492726
        AU2x6312_PreTest_Error = 22492727
        AU2x6312_Test_Error = 22492728
        AU2x6312_TestComplete_Error = 22492729
        AU2x6312_CheckMask_Error = 22492730
    End Enum
#End Region

#Region "Variables"
    ''' <summary>
    ''' Application settings captured in PreInit before anything is changed; Init hands them to the
    ''' presentation helpers, and TestComplete gives them back through the restore calls.
    ''' </summary>
    Dim userParameters As Tools.UserParameters

    ''' <summary>
    ''' Title shape state used by Test for its ShapeIndex; the only code here that touches it before
    ''' Test is the TagShapeOk call in PreTest, so Test depends on PreTest having run first.
    ''' </summary>
    Dim shapeStateTitle As Tag.ShapeState
    ''' <summary>
    ''' Design and layout shape counts taken right after tagging in InitComplete and compared again
    ''' in PreTest through IsSlideMasterOK.
    ''' </summary>
    Dim countShapeDesign As Integer = 0
    Dim countShapeLayout As Integer = 0

    ''' <summary>
    ''' Handed to IsSlideMasterOK in PreTest and then read by CheckMask, which dereferences its
    ''' first shape, so it must hold a layout by the time CheckMask runs.
    ''' </summary>
    Dim customLayout As CustomLayout = Nothing
    Dim presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Re-exposes the base paths object as the component-specific Paths type; the CType cast fails
    ''' if pioPaths holds some other type.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Each check returns early with its own ReadyState as soon as it is not Ok, and the base
    ''' PreInit is reached only when every check passed. The same early-return and exception pattern
    ''' repeats in every lifecycle method below.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try

            Dim ReadyState As Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return ReadyState
            End If

            ReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return ReadyState
            End If

            ' Passes Nothing as the last argument; this call's ReadyState, if any, is not checked.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            ' Saved here, before Init opens or changes anything, so TestComplete can put the
            ' user's settings back as they were.
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            ReadyState = My.Component.PreInit.FinalTasks(Me.Resources)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return ReadyState
            End If

        Catch wex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim wex As Common.Exceptions.WindowsApplicationException
            wex = New Common.Exceptions.WindowsApplicationException(("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                Me.GetType.ToString), ex)
            wex.ErrorNumber = CInt(enuExceptionNumber.AU2x6312_PreInit_Error)
            Diagnostics.Trace.TraceError("Error : " & wex.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw wex
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise file into the destination folder, opens the copy, and applies the
    ''' presentation-level settings. Both the copy and the open use the resource key
    ''' File_DestinationName_1, so the file that is opened is the one just copied.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim fileInfo As Base.Component.FileInfos
        Dim folderInfos As Base.Component.FolderInfos
        Try

            Dim ReadyState As Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "Init")
                Return ReadyState
            End If

            folderInfos = New Base.Component.FolderInfos
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            folderInfos.DestinationFolder = Me.Paths(Me.Resources)
            fileInfo = New Base.Component.FileInfos( _
                Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            folderInfos.FileInfosList.Add(fileInfo)

            ' The file must be copied before the Open below, because Open reads the working copy
            ' and not the source.
            Base.Component.FileSystem.FileCopy(folderInfos, False)

            My.Component.ApplicationManager.Application.Activate()
            ' Opens with ReadOnly and Untitled false and WithWindow true, so the file can be saved
            ' in place and has a window. The result is kept for every later step.
            Me.presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' The window is maximized only when Open returned a presentation; a Nothing result
            ' goes on without an error here and fails later where the field is used.
            If Not Me.presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If
            My.Component.Init.SaveParamPresentation(Me.userParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)

        Catch wex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wex As Common.Exceptions.WindowsApplicationException
            wex = New Common.Exceptions.WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString), ex)
            wex.ErrorNumber = CInt(enuExceptionNumber.AU2x6312_Init_Error)
            Diagnostics.Trace.TraceError("Error : " & wex.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw wex
        Finally
            ' Clearing these locals in Finally runs on success and on failure alike; the copied
            ' file itself is left in place.
            folderInfos = Nothing
            fileInfo = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Puts slide 1 in normal view, tags its shapes, and counts the tagged master and layout
    ''' shapes. It then saves the file so the tags stay with the working copy that PreTest reads
    ''' back.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Dim tag As New Tag
        Dim commonTools As New Tools.Common
        Tracehelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Dim readyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Try

            My.Component.InitComplete.CommonTasks(Me.presentation)
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)
            My.Component.InitComplete.TagShapes(Me.presentation, 1, False)
            Me.countShapeDesign = tag.TagDesignSM(Me.presentation, 0)
            ' Looks up the master custom layout by slide 1's current layout name, so the layout
            ' count follows whatever layout slide 1 uses at this point.
            Me.countShapeLayout = tag.TagSlideMasterLayout( _
                    commonTools.GetMasterCustomLayout(Me.presentation.Slides(1).CustomLayout.Name, Me.presentation, 1))
            ' Runs PowerPoint's own FileSave command after tagging, so the saved file and the
            ' counts just stored in fields match.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            readyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return readyState
            End If

        Catch wex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wex As Common.Exceptions.WindowsApplicationException
            wex = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = CInt(enuExceptionNumber.AU2x6312_InitComplete_Error)
            Diagnostics.Trace.TraceError("Error : " & wex.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw wex
        Finally
            tag = Nothing
            commonTools = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Checks the presentation in sequence (exists, active, tags intact, slide count passed as 4,
    ''' title tag, slide master against the saved counts, then CheckMask) and stops at the first
    ''' non-Ok state. A ShowDialogAndStartAgain or other state is returned to the caller as is.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            Dim readyState As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            My.Component.ApplicationManager.Activate(False)
            ' Receives the presentation field together with the working file name; the next checks
            ' all run on that same field.
            readyState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 4)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.TagShapeOk(Me.Resources, Me.presentation, 1, Me.Resources.GetStringValue("Var_TagTitle"), Me.shapeStateTitle, True)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            ' Compares the design count and layout count from InitComplete with the current ones,
            ' using slide index 1 on both sides, and passes the customLayout field that CheckMask
            ' uses next.
            readyState = My.Component.PreTest.IsSlideMasterOK(Me.Resources, Me.presentation, Me.countShapeDesign, 1, Me.customLayout, Me.countShapeLayout, 1)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            ' Runs only after the slide master checks above, since it reads the custom layout
            ' field those checks pass along.
            readyState = CheckMask(Me.Resources, Me.presentation, Me.customLayout)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.FinalTasks(Me.Resources)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

        Catch wex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wex As Common.Exceptions.WindowsApplicationException
            wex = New Common.Exceptions.WindowsApplicationException(("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                Me.GetType.ToString), ex)
            wex.ErrorNumber = CInt(enuExceptionNumber.AU2x6312_PreTest_Error)
            Diagnostics.Trace.TraceError("Error : " & wex.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw wex
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores 100 with the well-done message when the title shape on slide 1 has preset text effect
    ''' msoTextEffect35, and 0 with Html_Response_A otherwise. Both outcomes return Ok because a
    ''' wrong answer is a result and not an error. For example, a title with any other preset effect
    ''' gives Score 0.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "Test")

        ' A new Result is always assigned to the ByRef argument before the Try, so the caller
        ' never sees a stale one even if an exception follows.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try

            ' Indexes the shape by the ShapeIndex stored in shapeStateTitle. If that index no
            ' longer points to a shape on slide 1, the error is wrapped as Test_Error.
            If Me.presentation.Slides(1).Shapes(Me.shapeStateTitle.ShapeIndex).TextEffect.PresetTextEffect <> MsoPresetTextEffect.msoTextEffect35 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch wex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wex As Common.Exceptions.WindowsApplicationException
            wex = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = CInt(enuExceptionNumber.AU2x6312_Test_Error)
            Diagnostics.Trace.TraceError("Error : " & wex.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw wex
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Ok")

        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores settings and closes files in a fixed order: presentation settings, working file,
    ''' other files, application settings, files in the folders, then the hidden presentation's
    ''' application. A failed first check still tries to give back the application settings before
    ''' returning.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            Dim readyState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state tries the folder cleanup first. For None, and for any other
                ' non-Ok state, RestoreParamApplication runs once before the method returns.
                If readyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim readyStateForClose As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If readyStateForClose.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return readyStateForClose
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyState
            End If

            ' Presentation settings are restored while the working file is still open; application
            ' settings follow later, once the working and other files are closed.
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            readyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyState
            End If

            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyState
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            readyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyState
            End If

        Catch wex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wex As Common.Exceptions.WindowsApplicationException
            wex = New Common.Exceptions.WindowsApplicationException(("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                 Me.GetType.ToString), ex)
            wex.ErrorNumber = CInt(enuExceptionNumber.AU2x6312_TestComplete_Error)
            Diagnostics.Trace.TraceError("Error : " & wex.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw wex
        Finally
            ' Cleared in Finally so every exit, including the early returns, drops the references
            ' to the closed presentation and its shapes. userParameters and the counts are kept.
            Me.presentation = Nothing
            Me.shapeStateTitle = Nothing
            Me.customLayout = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Privates"
    ''' <summary>
    ''' Warns the user and asks for a restart when the text effect is on the slide master's third
    ''' shape or on the layout's first shape. The Ok state carries the same message object, but only
    ''' ShowDialogAndStartAgain is meant to show it.
    ''' </summary>
    Private Function CheckMask(ByVal resources As Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal customLayout As CustomLayout) As Base.AssignedUnit.ReadyState
        Dim message As New MessageBoxContent
        Tracehelp.DebutTrace(Me.GetType().ToString, "CheckMask")
        Try
            With message
                .Message = resources.GetStringValue("General_Message_N")
                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Exclamation
            End With
            ' Or, unlike OrElse, evaluates both sides, so the master must have at least three
            ' shapes and the layout at least one. If not, the index fails and the error is wrapped
            ' as CheckMask_Error.
            If presentation.SlideMaster.Shapes(3).TextEffect.PresetTextEffect = MsoPresetTextEffect.msoTextEffect35 Or customLayout.Shapes(1).TextEffect.PresetTextEffect = MsoPresetTextEffect.msoTextEffect35 Then
                Tracehelp.FinTrace(Me.GetType().ToString, "CheckMask", "ShowDialogAndStartAgain")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)

            End If
            Tracehelp.FinTrace(Me.GetType().ToString, "CheckMask", "OK")
            Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok, message)
        Catch wex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "CheckMask")
            Throw
        Catch ex As Exception
            Dim wex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction CheckMask", ex)

            wex.ErrorNumber = CInt(enuExceptionNumber.AU2x6312_CheckMask_Error)
            Diagnostics.Trace.TraceError("Error : " & wex.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "CheckMask")
            Throw wex
        End Try
    End Function
#End Region
    End Class
