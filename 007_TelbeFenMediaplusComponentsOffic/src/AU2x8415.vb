Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

''' <summary>
''' Grades slide 3 of the working presentation. The diagram must have the organization-chart
''' layout, the accent1_5 colours and the 3d1 quick style.
''' </summary>
Friend Class AU2x8415
       Inherits AssignedUnitModel

#Region "Constructors"
       ''' <summary>
       ''' Initializes a new instance of the <see cref="AU2x8415"/> class.
       ''' </summary>
       Public Sub New()
           MyBase.New()
       End Sub

#End Region

#Region "Properties"
       ''' <summary>
       ''' ID (GUID) of the assigned unit
       ''' </summary>
       ''' <returns></returns>
       ''' <remarks></remarks>
       Public Overrides ReadOnly Property Guid() As System.Guid
           Get
               Return New System.Guid()
           End Get
       End Property

       ''' <summary>
       ''' Protected property that allows the acces to the paths component
       ''' </summary>
       ''' <value>The paths.</value>
       Protected Property Paths() As Component.Paths
           Get
               ' The base class stores the paths component in pioPaths. This property casts it to
               ' Component.Paths on each read.
               Return CType(pioPaths, Component.Paths)
           End Get
           Set(ByVal value As Component.Paths)
               pioPaths = value
           End Set
       End Property
#End Region

#Region "EnuExceptionNumber"
       ''' <summary>
       ''' One error number per stage. These values are what the ErrorNumber of a wrapped exception
       ''' reports, so changing one changes the number seen for that stage.
       ''' </summary>
       Friend Enum enuExceptionNumber
           AU2x8415_preinit_error = 74531911
           AU2x8415_init_error = 74531912
           AU2x8415_initcomplete_error = 74531913
           AU2x8415_pretest_error = 74531914
           AU2x8415_test_error = 74531915
           AU2x8415_testcomplete_error = 74531916
           AU2x8415_stylesmartartok_error = 74531917
       End Enum

#End Region

#Region "Structures"
       ''' <summary>
       ''' Without InitTrue every flag keeps its default of False. With InitTrue all three start as
       ''' True.
       ''' </summary>
       Private Structure StyleSmartArtValid
           Dim TypeDiagramOk As Boolean
           Dim ColorOk As Boolean
           Dim StyleOk As Boolean
           Sub New(ByVal InitTrue As Boolean)
               If InitTrue Then
                   TypeDiagramOk = True
                   ColorOk = True
                   StyleOk = True
               End If
           End Sub
       End Structure

#End Region

#Region "Variables"
       ''' <summary>
       ''' Filled in PreInit and read again in Init and TestComplete.
       ''' </summary>
       Private userParameters As Tools.UserParameters

       ''' <summary>
       ''' Instance of the current Presentation to test
       ''' </summary>
       Dim Presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#End Region

#Region "PreInit"
       ''' <summary>
       ''' This step is performed when the JALRALOR Player is launched. It is meant to test or initialize
       ''' everything you want to test/modify before any Macromedia Director process is loaded.
       ''' </summary>
       ''' <returns>ReadyState</returns>
       ''' <remarks>
       ''' ErrorMessage = Html_AssignedUnitPreInitError
       ''' ErrorNumber = AU2x8415_preinit_error
       '''</remarks>
       Public Overrides Function PreInit() As AssignedUnit.ReadyState
           Dim ReadyState As AssignedUnit.ReadyState

           'Start of the code
           Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
           Try

               ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
               If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                   Return ReadyState
               End If

               ReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
               If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                   Return ReadyState
               End If

               'Kill all process
               My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Me.Paths, Nothing)

               'save param
               userParameters = My.Component.PreInit.SaveParamApplication(Resources)


               'FinalTasks
               ReadyState = My.Component.PreInit.FinalTasks(Resources)
               If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                   Return ReadyState
               End If

           Catch jalralorEx As WindowsApplicationException
               Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
               Throw
           Catch ex As Exception
               Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
               jalralorEx.ErrorNumber = enuExceptionNumber.AU2x8415_preinit_error
               Trace.TraceError("Error : " & jalralorEx.ToString)
               Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
               Throw jalralorEx
           End Try
           Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
           'Add here code of assigned unit that should be performed after this class code in PreInit Step
           Return MyBase.PreInit
       End Function

#End Region

#Region "Init"
       ''' <summary>
       ''' This step is executed just before the presentation is played (before PlayExo).
       ''' In this procedure you should add some code if you want something to be initialized
       ''' in the presentation before it begins to run
       ''' </summary>
       ''' <returns>ReadyState</returns>
       ''' <remarks>
       ''' ErrorMessage = Html_AssignedUnitInitError
       ''' ErrorNumber = AU2x8415_init_error
       '''</remarks>
       Public Overrides Function Init() As AssignedUnit.ReadyState
           'Start of the code
           Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
           Dim fiinfos As Client.Plugin.Base.Component.FileInfos
           Try
               Dim ReadyState As AssignedUnit.ReadyState
               ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
               If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                   Return ReadyState
               End If

               'copy file in subfolder in the working directory

               Dim foinfos As New Client.Plugin.Base.Component.FolderInfos With {
                   .SourceFolder = Paths.SourceFilePath,
                   .DestinationFolder = Paths(Resources)
               }
               ' The source and destination names come from resources. File_DestinationName_1 is
               ' also the key used later to reopen the file in PreTest.
               fiinfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
               foinfos.FileInfosList.Add(fiinfos)
               Client.Plugin.Base.Component.FileSystem.FileCopy(foinfos, False)

               ' The application is activated before the copied file is opened, so the file opens
               ' into the active window.
               My.Component.ApplicationManager.Application.Activate()

               Presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)

               ' The window is maximised only if openFile returned a presentation. Nothing here
               ' stops Init when it returns Nothing.
               If (Presentation IsNot Nothing) Then
                   My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
               End If

               'save presentation params
               My.Component.Init.SaveParamPresentation(userParameters)

               'FinalTasks
               My.Component.Init.FinalTasks(Resources, Paths, userParameters)

           Catch jalralorEx As WindowsApplicationException
               Tracehelp.FinTrace(Me.GetType.ToString, "Init")
               Throw
           Catch ex As Exception
               Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
               jalralorEx.ErrorNumber = enuExceptionNumber.AU2x8415_init_error
               Trace.TraceError("Error : " & jalralorEx.ToString)
               Tracehelp.FinTrace(Me.GetType.ToString, "Init")
               Throw jalralorEx
           Finally
               ' Cleared on every exit from Init, whether it returns early or throws.
               fiinfos = Nothing
           End Try
           Tracehelp.FinTrace(Me.GetType.ToString, "Init")
           'Add here code of assigned unit that should be performed after this class code in Init Step
           Return MyBase.Init
       End Function

#End Region

#Region "InitComplete"
       ''' <summary>
       ''' This step is meant to perform any actions on the presentation after the Init_AU00 class
       ''' and the PlayExo method of JALRALOR Player
       ''' </summary>
       ''' <returns>ReadyState</returns>
       ''' <remarks>
       ''' ErrorMessage = Html_AssignedUnitInitCompleteError
       ''' ErrorNumber = AU2x8415_initcomplete_error
       '''</remarks>
       Public Overrides Function InitComplete() As AssignedUnit.ReadyState
           'Start of the code
           Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
           Try
               My.Component.InitComplete.CommonTasks(Presentation)

               ' Switches to normal view on slide 3 before the shapes there are tagged.
               My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)
               ' Shapes on slide 3 are tagged here. PreTest and Test later look on slide 3 for
               ' the JALRALOR2 tag, so the slide number must stay in step with those calls.
               My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 3, False)

               ' Saving right after tagging writes the tags on slide 3 into the working file,
               ' which the tag checks in PreTest and Test then read.
               My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

               Dim ReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
               If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                   Return ReadyState
               End If

           Catch jalralorEx As WindowsApplicationException
               Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
               Throw
           Catch ex As Exception
               Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
               jalralorEx.ErrorNumber = enuExceptionNumber.AU2x8415_initcomplete_error
               Trace.TraceError("Error : " & jalralorEx.ToString)
               Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
               Throw jalralorEx
           End Try

           Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
           'Add here code of assigned unit that should be performed after this class code in InitComplete Step
           Return MyBase.InitComplete
       End Function

#End Region

#Region "PreTest"
       ''' <summary>
       ''' This step occurs just before the PauseForTest method. When writing a software simulation this is where
       ''' you should replace any placeholders in the presentation with the user entered information. Note that
       ''' placeholders should not be replaced in the Init_AU01, PreTest_AU01, Test_AU01 or TestComplete_AU01
       ''' steps of any presentation.
       ''' </summary>
       ''' <returns>ReadyState</returns>
       ''' <remarks>
       ''' ErrorMessage = Html_AssignedUnitPreTestError
       ''' ErrorNumber = AU2x8415_pretest_error
       '''</remarks>
       Public Overrides Function PreTest() As AssignedUnit.ReadyState
           Dim ReadyState As AssignedUnit.ReadyState
           Dim jalralorMsgBox As New MessageBoxContent
           'Start of the code
           Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

           Try

               'CommonTasks
               ReadyState = My.Component.PreTest.CommonTasks(Resources)
               If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return ReadyState
               End If

               'activation de l'application
               My.Component.ApplicationManager.Activate(False)

               'Get presentation
               ReadyState = My.Component.PreTest.GetPresentation(Resources, Paths, Presentation, Resources.GetStringValue("File_DestinationName_1"))
               If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return ReadyState
               End If


               'Presentation active
               ReadyState = My.Component.PreTest.IsPresentationActive(Resources, Presentation)
               If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return ReadyState
               End If

               'TagOk
               ReadyState = My.Component.PreTest.TagOk(Resources, Presentation)
               If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return ReadyState
               End If


               'number of slides verification
               ReadyState = My.Component.PreTest.SlidesOk(Resources, Presentation, 5)
               If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return ReadyState
               End If

               'Object Deleted
               ReadyState = My.Component.PreTest.ObjectDeletedOrAdded(Resources, Presentation, 3, "JALRALOR2", True, 1, Resources.GetBaseStringValue("Var_ObjectName3"))
               If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return ReadyState
               End If

               'Check if exist Diag
               If CType(Presentation, Microsoft.Office.Interop.PowerPoint.Presentation).Slides(3).Shapes(2).SmartArt.Nodes.Count = 0 Then
                   jalralorMsgBox.Message = Resources.GetStringValue("General_Message_D")
                   jalralorMsgBox.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                   jalralorMsgBox.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                   jalralorMsgBox.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                   Tracehelp.FinTrace(Me.GetType.ToString, "PreTest", "ShowDialogAndStartAgain")
                   ' An empty diagram gets no score here. The user sees a warning and the step
                   ' returns OKSTARTAGAIN instead of continuing to FinalTasks.
                   Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, jalralorMsgBox)
               End If

               'FinalTasks
               ReadyState = My.Component.PreTest.FinalTasks(Me.Resources)
               If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return ReadyState
               End If

           Catch jalralorEx As WindowsApplicationException
               Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
               Throw
           Catch ex As Exception
               Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
               jalralorEx.ErrorNumber = enuExceptionNumber.AU2x8415_pretest_error
               Trace.TraceError("Error : " & jalralorEx.ToString)
               Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
               Throw jalralorEx
           End Try
           Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
           'Add here code of assigned unit that should be performed after this class code in PreTest Step
           Return MyBase.PreTest
       End Function

#End Region

#Region "Test"
       ''' <summary>
       ''' This step is when the student's actions are evaluated and the pass/fail status is determined.
       ''' </summary>
       ''' <param name="result"> Reference to a Result object that will be sent to the LMS.</param>
       ''' <returns>ReadyState</returns>
       ''' <remarks>
       ''' ErrorMessage = Html_AssignedUnitTestError
       ''' ErrorNumber = AU2x8415_test_error
       '''</remarks>
       Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
           Dim oiShapeState As Tag.ShapeState
           Dim ooTag As New Tag
           'Start of the code
           Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
           ' A fresh Result is assigned before the try, so the caller never receives a Result
           ' left over from an earlier call.
           result = New AssignedUnit.Result
           Dim smartArt As Microsoft.Office.Core.SmartArt
           Try
               oiShapeState = ooTag.CheckPresentationShape(presentation, 3, "JALRALOR2", True)

               ' The shape comes from the index found by the tag lookup, not from a fixed
               ' position, so it still resolves if the shapes on slide 3 are reordered.
               smartArt = presentation.Slides(3).Shapes(oiShapeState.ShapeIndex).SmartArt


               'Check diagram type
               If smartArt.Layout.Category <> "hierarchy" Or smartArt.Layout.Id <> "urn:microsoft.com/office/officeart/2005/8/layout/orgChart1" Then
                   result.Score = 0
                   result.Message = Resources.GetStringValue("Html_Response_A")
                   Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                   ' Grading itself succeeded, so ReadyState is YES even when the score is 0. The
                   ' score and message carry the outcome.
                   Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If

               ' Colour is checked only after the layout passes, and the style only after the
               ' colour passes, so the first mismatch alone decides the message. A diagram with
               ' the wrong layout and the wrong colour reports Html_Response_A.
               If smartArt.Color.Id <> "urn:microsoft.com/office/officeart/2005/8/colors/accent1_5" Then
                   result.Score = 0
                   result.Message = Resources.GetStringValue("Html_Response_SRF")
                   Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                   Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If

               If smartArt.QuickStyle.Id <> "urn:microsoft.com/office/officeart/2005/8/quickstyle/3d1" Then
                   result.Score = 0
                   result.Message = Resources.GetStringValue("Html_Response_C")
                   Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                   Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If

               ' Score 100 is reached only when the layout, colour and quick style Ids all match
               ' exactly.
               result.Score = 100
               result.Message = MyBase.Resources.HtmlWellDone

           Catch jalralorEx As WindowsApplicationException
               Tracehelp.FinTrace(Me.GetType.ToString, "Test")
               Throw
           Catch ex As Exception
               Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
               jalralorEx.ErrorNumber = enuExceptionNumber.AU2x8415_test_error
               Trace.TraceError("Error : " & jalralorEx.ToString)
               Tracehelp.FinTrace(Me.GetType.ToString, "Test")
               Throw jalralorEx
           Finally
               oiShapeState = Nothing
               ' Both references are cleared on every exit from Test, including a failed grading
               ' return.
               smartArt = Nothing
           End Try
           Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
           'Add here code of assigned unit that should be performed after this class code in Test Step
           Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

       End Function

#End Region
#Region "TestComplete"
       ''' <summary>
       ''' This step has 2 purposes. The first is to release resources (typically object references). The second is to
       ''' allow restoration of the environment (restart Windows, restart the application, etc.) if needed.
       ''' </summary>
       ''' <returns>ReadyState</returns>
       ''' <remarks>
       ''' ErrorMessage = Html_AssignedUnitTestCompleteError
       ''' ErrorNumber = AU2x8415_testcomplete_error
       '''</remarks>
       Public Overrides Function TestComplete() As AssignedUnit.ReadyState
           'Start of the code
           Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
           Try
               Dim ReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
               If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' On FAIL, files in the working and template folders are closed before the
                   ' application settings are restored. If that close does not return YES, the
                   ' settings are restored and its state is returned.
                   If ReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                       Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                       If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                           My.Component.TestComplete.RestoreParamApplication(userParameters)
                           Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                           Return closeState
                       End If
                   End If
                   'restore param
                   My.Component.TestComplete.RestoreParamApplication(userParameters)

                   Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   ' On this early path only the application settings are restored.
                   ' RestoreParamPresentation, CloseWorkingFile and the later steps are skipped.
                   Return ReadyState
               End If


               'restore param
               My.Component.TestComplete.RestoreParamPresentation(userParameters)

               'Close Presentation
               My.Component.TestComplete.CloseWorkingFile(Resources, 1)

               'close other files
               ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
               If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return ReadyState
               End If

               'restore param
               My.Component.TestComplete.RestoreParamApplication(userParameters)

               'Close others files
               ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
               If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return ReadyState
               End If

               'Quit application if presentation not closed
               My.Component.TestComplete.QuitAppForHiddenPresentation()

               'FinalTasks
               ReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
               If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return ReadyState
               End If


           Catch jalralorEx As WindowsApplicationException
               Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
               Throw
           Catch ex As Exception
               Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
               jalralorEx.ErrorNumber = enuExceptionNumber.AU2x8415_testcomplete_error
               Trace.TraceError("Error : " & jalralorEx.ToString)
               Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
               Throw jalralorEx
           Finally
               ' The reference is cleared on every exit path, including early returns and
               ' exceptions.
               presentation = Nothing
           End Try
           Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
           'Add here code of assigned unit that should be performed after this class code in TestComplete Step
           Return MyBase.TestComplete
       End Function

#End Region

   End Class
