' Runs one PowerPoint check through the six phases that AssignedUnitModel overrides: PreInit,
' Init, InitComplete, PreTest, Test and TestComplete. Each phase hands most of its work to the
' My.Component helpers and returns the first ReadyState that is not Ok. PreInit keeps the user's
' application settings in userParameters, Init copies a source file into the working folder and
' opens it into presentation, and InitComplete tags the shapes of slide 4 and saves the file.
' PreTest checks the presentation and its tagged picture and keeps the picture's state in
' returnPicture, which Test reads to score the top crop. TestComplete restores the settings,
' closes the files and clears the shared fields, so the phases must run in this order on one
' instance.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component

''' <summary>
''' Each phase traces its start and end with Tracehelp and calls FinTrace before every return or
''' throw, so start and end traces stay paired. A WindowsApplicationException is rethrown unchanged,
''' and any other exception is wrapped with the phase's error number.
''' </summary>
Friend Class AU2x8321
    Inherits AssignedUnitModel

#Region "Enumeration"

    ''' <summary>
    ''' One consecutive error number per phase, set on the wrapping WindowsApplicationException so a
    ''' caught failure can be traced back to the phase that raised it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x8321_preinit_error = 74531814
        AU2x8321_init_error = 74531815
        AU2x8321_initcomplete_error = 74531816
        AU2x8321_pretest_error = 74531817
        AU2x8321_test_error = 74531818
        AU2x8321_testcomplete_error = 74531819
    End Enum

#End Region

#Region "Declarations victimes de la BT"

    ''' <summary>
    ''' Filled by PreInit and handed to Init, which saves presentation settings into it, and to
    ''' TestComplete, which restores from it on every exit path that reaches the restore calls.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' State of the tagged picture on slide 4, found in PreTest; Test reads its ShapeIndex, so Test
    ''' fails with a wrapped exception if PreTest did not set it.
    ''' </summary>
    Private returnPicture As Tools.Tag.ShapeState
    ''' <summary>
    ''' Created once with the instance and set to Nothing at the end of a successful TestComplete.
    ''' </summary>
    Private tag As New Tools.Tag
    ''' <summary>
    ''' Opened in Init from the copied file and used by InitComplete, PreTest and Test; it stays
    ''' Nothing if the file did not open.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#End Region

    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Wraps the base field pioPaths; indexing it with Resources gives the working folder that Init
    ''' copies into and TestComplete empties.
    ''' </summary>
    Protected Overloads Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property


#Region "Sub Main"

    ''' <summary>
    ''' Stops at the first failed check, so later steps run only when the application is installed
    ''' and no dialog box is open; on success it returns the base class's PreInit state.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            Dim rsReturn As AssignedUnit.ReadyState

            rsReturn = My.Component.PreInit.isApplicationInstalled(Resources)
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return rsReturn
            End If

            rsReturn = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return rsReturn
            End If

            ' Only this call and SaveParamApplication are not checked for a ReadyState; any
            ' problem in them surfaces only as an exception.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            ' Captured before anything changes the application, so TestComplete can put back the
            ' user's own settings.
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            rsReturn = My.Component.PreInit.FinalTasks(Resources)
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return rsReturn
            End If

        Catch exp As Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch exp As Exception
            ' Any other exception is wrapped here so callers only ever see
            ' WindowsApplicationException from this phase.
            Dim oException As Exceptions.WindowsApplicationException =
                New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de " _
                                   & "pré - initialisation de la classe : " _
                                   & Me.GetType.ToString(), exp)
            oException.ErrorNumber = enuExceptionNumber.AU2x8321_preinit_error
            Trace.TraceError("Error : {0}", oException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw oException
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies one file named by the resource keys File_SourceName_1 and File_DestinationName_1 from
    ''' Paths.SourceFilePath into the working folder, then opens the copy so the test works on it
    ''' and never on the source.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            Dim rsReturn As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                Return rsReturn
            End If

            'Copy of the files
            Dim oFolder As New Client.Plugin.Base.Component.FolderInfos
            Dim oFile As Client.Plugin.Base.Component.FileInfos

            oFolder.SourceFolder = Paths.SourceFilePath
            ' The destination is the working folder given by Paths for these Resources, the same
            ' folder TestComplete later closes files in.
            oFolder.DestinationFolder = Paths(Resources)
            oFile = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"),
                                            Resources.GetStringValue("File_DestinationName_1"))
            oFolder.FileInfosList.Add(oFile)
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolder)

            'Ouverture du fichier
            My.Component.ApplicationManager.Application.Activate()
            ' openFile is given the resource key, not the file name, and resolves it against Paths
            ' itself.
            presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)
            ' The window is minimised only when the file opened; a Nothing presentation is passed
            ' on to the later phases as it is.
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMinimized
            End If

            ' Done after the presentation is open, so the settings saved are those in force for
            ' this file.
            My.Component.Init.SaveParamPresentation(userParameters)

            'Final Tasks
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)
        Catch exp As Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch exp As Exception
            Dim oException As Exceptions.WindowsApplicationException =
                New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                                   & Me.GetType.ToString(), exp)
            oException.ErrorNumber = enuExceptionNumber.AU2x8321_init_error
            Trace.TraceError("Error : {0}", oException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw oException
        Finally

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Prepares the opened file before the user works on it: tags the shapes on slide 4, shows that
    ''' slide in normal view, then saves.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try

            'Common Tasks
            My.Component.InitComplete.CommonTasks(presentation)
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 4, True)
            ' Runs the built-in FileSave command on the active presentation, so the tags just
            ' added are written into the copied file before the user edits it.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Final tasks
            Dim rsReturn As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return rsReturn
            End If
        Catch exp As Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch exp As Exception
            Dim oException As Exceptions.WindowsApplicationException =
                New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                                   & Me.GetType.ToString(), exp)
            oException.ErrorNumber = enuExceptionNumber.AU2x8321_initcomplete_error
            Trace.TraceError("Error : {0}", oException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw oException
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs its checks in a fixed order and returns the first one that is not Ok. Each later check
    ''' assumes the earlier ones passed: the presentation is found, active and tagged, and has slide
    ''' 4 before any shape on it is examined.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            Dim rsReturn As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsReturn
            End If

            My.Component.ApplicationManager.Activate(False)

            ' Looks up the working presentation again by its destination file name, since the user
            ' may have changed windows since Init.
            rsReturn = My.Component.PreTest.GetPresentation(Resources,
                                                            Paths,
                                                            presentation,
                                                            Resources.GetStringValue("File_DestinationName_1"))
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsReturn
            End If

            rsReturn = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsReturn
            End If

            rsReturn = My.Component.PreTest.TagOk(Resources, presentation)
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsReturn
            End If

            rsReturn = My.Component.PreTest.SlidesOk(Resources, presentation, 4)
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsReturn
            End If

#Region "Permet de savoir si l'objet tagué existe"
            ' Finds the shape tagged with the Var_TagPicture value on slide 4; the returned state
            ' is reused by the delete and group checks below and by Test.
            returnPicture = tag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 4,
                                                       Resources.GetStringValue("Var_TagPicture"), True)

            rsReturn = My.Component.PreTest.IsFormDeleted(Resources, presentation, 4,
                                                          returnPicture, Nothing)
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsReturn
            End If

            ' Unlike the checks around it, this one is given the tag name rather than
            ' returnPicture, so it searches the slide for the tag itself.
            rsReturn = My.Component.PreTest.IsFormCopied(Resources, presentation, 4,
                                                         Resources.GetStringValue("Var_TagPicture"))
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsReturn
            End If
#End Region

            rsReturn = My.Component.PreTest.IsFormGrouped(Resources, presentation, 4, returnPicture)
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsReturn
            End If

            rsReturn = My.Component.PreTest.FinalTasks(Resources)
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsReturn
            End If

        Catch exp As Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch exp As Exception
            Dim oException As Exceptions.WindowsApplicationException =
                New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " _
                                   & Me.GetType.ToString(), exp)
            oException.ErrorNumber = enuExceptionNumber.AU2x8321_pretest_error
            Trace.TraceError("Error : {0}", oException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw oException
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The Score carries the pass or fail outcome. The ReadyState returned is Ok whenever the check
    ''' could run, and any failure to read the shape leaves as a wrapped exception.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) _
        As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")
        ' Assigned before the Try, so the caller's ByRef variable already holds a fresh Result
        ' even when an exception is thrown below.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

#Region "Vérification du cadrage"

            ' Only the top crop is read. For example, a picture cropped only on its left side
            ' still has CropTop 0 and scores 0, while any non-zero CropTop, such as 12.5, falls
            ' through to 100.
            If presentation.Slides(4).Shapes(Me.returnPicture.ShapeIndex).PictureFormat.CropTop = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

#End Region

            ' Full marks are reached only when the top-crop check above did not return.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exp As Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch exp As Exception
            Dim oException As Exceptions.WindowsApplicationException =
                New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " _
                                   & Me.GetType.ToString(), exp)
            oException.ErrorNumber = enuExceptionNumber.AU2x8321_test_error
            Trace.TraceError("Error : {0}", oException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw oException
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores the user's settings and closes the working files. When CommonTasks is not Ok, the
    ''' presentation steps are skipped, but the application settings are still restored before
    ''' returning.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            Dim rsReturn As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state also clears the working and template folders. Any other
                ' non-Ok state goes straight to restoring the settings.
                If rsReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources),
                                                                                   Paths.TemplateFolder(Resources),
                                                                                   Resources)

                    ' If closing fails, the application settings are restored before its state is
                    ' returned.
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeState
                    End If
                End If

                ' Returns CommonTasks' own state, even when the folder close above succeeded.
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rsReturn
            End If

            ' Runs while the working file is still open, before CloseWorkingFile.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources)

            rsReturn = My.Component.TestComplete.CloseOtherFiles(Resources)
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rsReturn
            End If

            ' Application settings are restored only after the working file and other files are
            ' closed. This restore is skipped if CloseOtherFiles returns a state that is not Ok.
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' Closes whatever is still open in the working folder and the template folder, the
            ' same pair used on the None path above.
            rsReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources),
                                                                           Paths.TemplateFolder(Resources),
                                                                           Resources)
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rsReturn
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'FinalTasks
            rsReturn = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rsReturn
            End If

        Catch exp As Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch exp As Exception
            Dim oException As Exceptions.WindowsApplicationException =
                New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " _
                                   & Me.GetType.ToString(), exp)
            oException.ErrorNumber = enuExceptionNumber.AU2x8321_testcomplete_error
            Trace.TraceError("Error : {0}", oException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw oException
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        presentation = Nothing
        tag = Nothing
        returnPicture = Nothing
        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' Reached only when every step succeeded; the base class's TestComplete state becomes the
        ' result.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
