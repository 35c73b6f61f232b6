' Runs one graded PowerPoint exercise through the host's assigned-unit lifecycle. PreInit checks
' the application and open dialogs and saves the user's application settings. Init copies two
' resource-named files into the working folder and opens the first. InitComplete tags shapes and
' saves. PreTest confirms the right presentation is active and its slide-4 tag is in place, Test
' scores the answer, and TestComplete restores settings and closes files. The phases share three
' fields, which is why they must run in this order: userParameters is filled in PreInit and read
' by Init and TestComplete, presentation is opened in Init and cleared at the end, and
' returnPicture is passed to the slide-4 check in PreTest and cleared at the end. Each phase
' returns a helper's non-Ok state as soon as a checked step reports one, rethrows
' WindowsApplicationException unchanged, and wraps any other exception in one that carries that
' phase's error number.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports Microsoft.Office.Core

Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component


''' <summary>
''' An assigned unit whose answer counts as correct only when the first shape on slide 4 is a
''' watermark picture and the slide-2 tag check reports LessShape as false. Each lifecycle method
''' relies on fields that an earlier method fills, so the host's call order matters.
''' </summary>
Friend Class AU2x6608
    Inherits AssignedUnitModel

#Region " Private Methods / Functions "

    ''' <summary>
    ''' Backed by the pioPaths field. Init dereferences Paths.SourceFilePath directly, so this
    ''' property must be non-null by the time Init runs. PreInit, PreTest and TestComplete also take
    ''' the working and template folders and the working file path from it.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' One error number per lifecycle phase. The catch-all handler of each phase stores its number
    ''' in the wrapping exception's ErrorNumber, so a caller can tell which phase failed even where
    ''' the message text is the same. The values are consecutive, starting with PreInit.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU2x6608_PreInit_Error = 22493104
        AU2x6608_Init_Error = 22493105
        AU2x6608_InitComplete_Error = 22493106
        AU2x6608_PreTest_Error = 22493107
        AU2x6608_Test_Error = 22493108
        AU2x6608_TestComplete_Error = 22493109
    End Enum

#End Region

#Region " Private Declarations "

    'Preinit
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.UserParameters
    'Pretest
    Private returnPicture As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tag.ShapeState = Nothing
    'Common
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#End Region

#Region " Public Methods / Overrides "

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    'PREINIT
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            Dim pREady As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Both readiness checks run before CommonTasks and SaveParamApplication. If either
            ' fails, PreInit returns before any settings have been saved or changed, so nothing
            ' needs restoring.
            pREady = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If pREady.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return pREady
            End If

            pREady = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If pREady.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return pREady
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            ' This object is kept for the whole run. Init adds the presentation settings to it and
            ' passes it to FinalTasks, and TestComplete restores application and presentation
            ' settings from it. Skipping PreInit would leave it Nothing for those calls.
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            pREady = My.Component.PreInit.FinalTasks(Me.Resources)
            If pREady.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return pREady
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException from a helper already carries its own message and
            ' error number, so it is rethrown as is after the end trace. Only other exception
            ' types are wrapped below.
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch exception As System.Exception

            ' Keeps the original exception as the inner exception and tags the wrapper with the
            ' PreInit number. It logs the full text with Trace.TraceError, then writes the end
            ' trace and throws. The later phases repeat this pattern with their own numbers.
            Dim Jalralor_Exception As TelbeFen.Common.Exceptions.WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), exception)
            Jalralor_Exception.ErrorNumber = enuExceptionNumber.AU2x6608_PreInit_Error
            Trace.TraceError("Error : " & Jalralor_Exception.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")

            Throw Jalralor_Exception

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' Reached only when every checked step returned Ok. In that case the base class supplies
        ' the state handed back to the host.
        Return MyBase.PreInit

    End Function

    'INIT
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim fileinfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim folderinfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try

            Dim pREady As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' CommonTasks runs before anything is copied or opened. A non-Ok state therefore
            ' leaves the working folder and the application as they were.
            pREady = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If pREady.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                Return pREady
            End If

            ' Both file pairs share one source folder and one destination, the working folder.
            ' File_DestinationName_1 names the copy that is opened below and then looked up again
            ' by name in PreTest and Test, so those resource strings must agree.
            folderinfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            folderinfos.SourceFolder = Me.Paths.SourceFilePath
            folderinfos.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
            fileinfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            folderinfos.FileInfosList.Add(fileinfos)
            fileinfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_2"), Me.Resources.GetStringValue("File_DestinationName_2"))

            folderinfos.FileInfosList.Add(fileinfos)
            ' Both pairs are copied in one call before any file is opened. The presentation opened
            ' next is therefore the fresh working copy, not the source file.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderinfos, False)

            'Activation de l'application pour centrer la présentation
            My.Component.ApplicationManager.Application.Activate()
            ' The second argument of Presentations.Open is ReadOnly, so msoFalse opens the copy as
            ' editable. InitComplete's FileSave needs this to write the tags back to the working
            ' copy.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse)
            ' The window is forced to the normal state only when the open returned a presentation.
            ' The setting is applied to whichever window PowerPoint reports as active after the
            ' open.
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowNormal
            End If

            ' Presentation settings are captured only after the file is open. They go into the
            ' same userParameters object PreInit filled, which RestoreParamPresentation reads in
            ' TestComplete.
            My.Component.Init.SaveParamPresentation(Me.userParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch exception As System.Exception

            Dim Jalralor_Exception As TelbeFen.Common.Exceptions.WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), exception)
            Jalralor_Exception.ErrorNumber = enuExceptionNumber.AU2x6608_Init_Error
            Trace.TraceError("Error : " & Jalralor_Exception.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")

            Throw Jalralor_Exception

        Finally
            ' Runs on every exit from the Try, including the early return and both rethrows, so
            ' neither local outlives the call.
            fileinfos = Nothing
            folderinfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init

    End Function

    'INITCOMPLETE
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try

            ' Receives the presentation field opened in Init, so Init must have completed on this
            ' same instance first.
            My.Component.InitComplete.CommonTasks(presentation)

            ' Tags the active presentation rather than the stored field. It is called with 2 and
            ' then 4, the same slide numbers PreTest and Test later examine.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)
            ' Saves through the ribbon's FileSave command, which acts on the active presentation.
            ' This writes the newly added tags to the working copy on disk.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim pREady As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            pREady = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If pREady.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return pREady
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch exception As System.Exception

            ' The message text is the same as Init's. Only ErrorNumber tells an InitComplete
            ' failure apart from an Init failure.
            Dim Jalralor_Exception As TelbeFen.Common.Exceptions.WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), exception)
            Jalralor_Exception.ErrorNumber = enuExceptionNumber.AU2x6608_InitComplete_Error
            Trace.TraceError("Error : " & Jalralor_Exception.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")

            Throw Jalralor_Exception

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete

    End Function

    'PRETEST
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            Dim pREady As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' The checks run in a fixed sequence, and the first non-Ok state is returned
            ' unchanged. Later checks receive the presentation field that GetPresentation is
            ' given, so their order should be kept.
            pREady = My.Component.PreTest.CommonTasks(Me.Resources)
            If pREady.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pREady
            End If

            'Activate the application for finding the wanted opened presentation and displaying the activation of the application to the user
            My.Component.ApplicationManager.Activate(False)

            'Get the opened presentation
            pREady = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If pREady.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pREady
            End If

            'Check if the presentation is the active window
            pREady = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If pREady.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pREady
            End If


            'Verify if the shapes tagged [1] is/are selectionned on ppSlide number 4
            '-----------------------------------------------------------------------
            pREady = My.Component.PreTest.TagOk(Me.Resources, presentation)
            If pREady.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pREady
            End If

            ' SlidesOk and TagShapeOk both receive slide number 4. This is the slide whose first
            ' shape Test reads to decide the score.
            pREady = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 4)
            If pREady.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pREady
            End If

            ' returnPicture is handed to the tag check here together with the slide-4 tag name
            ' from resources. Test does not read this field, and TestComplete clears it.
            pREady = My.Component.PreTest.TagShapeOk(Me.Resources, presentation, 4, Me.Resources.GetStringValue("Var_TagName_Slide4"), Me.returnPicture, False)
            If pREady.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pREady
            End If

            'Final tasks
            pREady = My.Component.PreTest.FinalTasks(Me.Resources)
            If pREady.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pREady
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch exception As System.Exception

            Dim Jalralor_Exception As TelbeFen.Common.Exceptions.WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), exception)
            Jalralor_Exception.ErrorNumber = enuExceptionNumber.AU2x6608_PreTest_Error
            Trace.TraceError("Error : " & Jalralor_Exception.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")

            Throw Jalralor_Exception

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest

    End Function

    'TEST
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' The Tag instance is used only to call CheckPresentationShape. The ShapeState created
        ' here is replaced by that call's result.
        Dim Tag As New TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tag
        Dim ShapeState As New TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tag.ShapeState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' A fresh Result replaces whatever the caller passed in by reference. The score and
        ' message therefore come only from the branches below.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        ' The presentation is found again by file name in the Presentations collection, so the
        ' copy must still be open under the File_DestinationName_1 name. This lookup sits before
        ' the Try, so an exception from it bypasses the wrapping and end trace below.
        presentation = My.Component.ApplicationManager.Application.Presentations(Me.Resources.GetStringValue("File_DestinationName_1"))

        Try

            'Is the wanted slide is selected ?
            '==================================
            ShapeState = Tag.CheckPresentationShape(presentation, 2, Me.Resources.GetStringValue("Var_TagName_Slide2"), False)

            ' The whole condition reduces to "slide 4's first shape is not a watermark picture",
            ' whatever LessShape is. Traced: watermark false gives response A; watermark true with
            ' LessShape true gives B; watermark true with LessShape false reaches the Else. VB's
            ' And evaluates both sides, so PictureFormat is read on each call, and a missing slide
            ' or shape surfaces as a wrapped Test error.
            If (ShapeState.LessShape And Not (presentation.Slides(4).Shapes(1).PictureFormat.ColorType = MsoPictureColorType.msoPictureWatermark)) OrElse (Not ShapeState.LessShape And Not (presentation.Slides(4).Shapes(1).PictureFormat.ColorType = MsoPictureColorType.msoPictureWatermark)) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                ' A wrong answer still returns Ok. Failure is reported only through result.Score
                ' and result.Message, never through the ready state.
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf ShapeState.LessShape And presentation.Slides(4).Shapes(1).PictureFormat.ColorType = MsoPictureColorType.msoPictureWatermark Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' The only path to a score of 100. It leaves the Try normally and returns Ok after
                ' the end trace tagged "Ok".
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch exception As System.Exception

            Dim Jalralor_Exception As TelbeFen.Common.Exceptions.WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), exception)
            Jalralor_Exception.ErrorNumber = enuExceptionNumber.AU2x6608_Test_Error
            Trace.TraceError("Error : " & Jalralor_Exception.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")

            Throw Jalralor_Exception
        Finally

            'Clean mechanisms
            '###########################
            ShapeState = Nothing
            '###########################

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    'TESTCOMPLETE
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            Dim pREady As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'Close unused applications and/or various untagged presentations whatever their location 
            pREady = My.Component.TestComplete.CommonTasks(Me.Resources)
            If pREady.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' For a None state, the files in the working and template folders are closed
                ' first. If that close fails, its own state is returned instead of the CommonTasks
                ' state, after the application settings are restored.
                If pREady.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeState
                    End If
                End If

                ' On this path only the application parameters are restored, not the presentation
                ' parameters, and the CommonTasks state is returned without closing the working
                ' file, quitting for the hidden presentation, running FinalTasks or calling the
                ' base TestComplete.
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return pREady
            End If

            'Restore user parameters de la présentation
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            'Close the working presentation
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 2)

            'Close anything offend
            pREady = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A failure here returns after the presentation settings were restored and the working
            ' file closed, but before RestoreParamApplication runs. On this path the application
            ' settings are not restored by this method.
            If pREady.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return pREady
            End If

            'Restore user parameters
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            'Close the working presentation
            pREady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' This close runs only after the application settings are restored. A non-Ok result
            ' returns before the quit call and FinalTasks.
            If pREady.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return pREady
            End If

            'Mandatory quit for the hidden presentation
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Final tasks
            pREady = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            ' Reached only after every earlier cleanup step reported Ok. Its own non-Ok state is
            ' returned in place of the base result.
            If pREady.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return pREady
            End If


        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch exception As System.Exception

            Dim Jalralor_Exception As TelbeFen.Common.Exceptions.WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), exception)
            Jalralor_Exception.ErrorNumber = enuExceptionNumber.AU2x6608_TestComplete_Error
            Trace.TraceError("Error : " & Jalralor_Exception.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            Throw Jalralor_Exception
        Finally

            'Clean mechanisms
            '###########################
            Me.presentation = Nothing
            ' The Finally clears both fields on every exit, including early returns and
            ' exceptions. After this, InitComplete and PreTest would see no presentation until
            ' Init opens one again.
            Me.returnPicture = Nothing
            '###########################

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        ' Reached only when CommonTasks, CloseOtherFiles, the folder close and FinalTasks all
        ' returned Ok.
        Return MyBase.TestComplete

    End Function

#End Region

End Class
