' Runs one PowerPoint check through the plugin's ordered phases. PreInit checks the environment
' and saves the user's application settings. Init copies a source file into the working folder and
' opens it. InitComplete switches to slide master view, tags the master content and saves. PreTest
' re-checks the presentation and its tags. Test scores the first custom layout of the second
' design, and TestComplete restores settings and closes files. The fields carry state from phase
' to phase, so the phases must run in that order on one instance, and any non-Ok helper state ends
' a phase early.
Option Explicit On
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base

''' <summary>
''' Every phase except Test ends by returning the base implementation's result, and only once its
''' own checks have passed.
''' </summary>
Friend Class AU2x6506
    Inherits AssignedUnitModel

#Region "Variables"
    ''' <summary>
    ''' Captured in PreInit by SaveParamApplication and passed to the Init helpers. TestComplete
    ''' hands it back to restore the user's application and presentation settings.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Count returned by TagDesignSM in InitComplete. PreTest passes it to TagShapesDesignsOk, so
    ''' it is still 0 if PreTest runs on an instance where InitComplete did not run.
    ''' </summary>
    Private shapeCount As Integer
    ''' <summary>
    ''' Opened in Init from the working copy, then read by InitComplete, PreTest and Test.
    ''' TestComplete sets it back to Nothing in its Finally block.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
#End Region


#Region "Méthodes du générateur"

    ''' <summary>
    ''' Each number is used only in the catch block of the method it names, so a logged error number
    ''' points to the failing phase.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU2x6506_PreInit_Error = 22492931
        AU2x6506_Init_Error = 22492932
        AU2x6506_InitComplete_Error = 22492933
        AU2x6506_PreTest_Error = 22492934
        AU2x6506_Test_Error = 22492935
        AU2x6506_TestComplete_Error = 22492936
        AU2x6506_PlaceHolder_Error = 22492937

    End Enum

#End Region

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base class's pioPaths field; Overloads hides the base member of the same
    ''' name for code that goes through this class.
    ''' </summary>
    Protected Overloads Property Paths As Component.Paths
        Get
            ' CType returns Nothing when the field is Nothing and throws InvalidCastException if
            ' the field holds an object of another type.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes de fonctionnement"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim RtState As AssignedUnit.ReadyState
            ' Stops at the first non-Ok state, which skips the later checks and the settings
            ' capture; userParameters then stays Nothing.
            RtState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If RtState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return RtState
            End If

            RtState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If RtState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return RtState
            End If

            ' Settings are saved after the common tasks and before FinalTasks, and TestComplete
            ' depends on userParameters being set here.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
            RtState = My.Component.PreInit.FinalTasks(Me.Resources)
            If RtState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return RtState
            End If

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any exception that is not already a WindowsApplicationException is wrapped, so
            ' callers only see that type, with the PreInit error number and the original as inner
            ' exception; the earlier catch rethrows with Throw to keep the stack trace.
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x6506_PreInit_Error
            Trace.TraceError("Error : " & appEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw appEx
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every helper returned Ok.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies File_SourceName_1 from the source folder into the working folder as
    ''' File_DestinationName_1, then opens that copy and keeps it in the presentation field.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim FilesInfos As Client.Plugin.Base.Component.FileInfos
        Dim folderInfos As Client.Plugin.Base.Component.FolderInfos
        Try

            Dim RtState As AssignedUnit.ReadyState
            RtState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)

            If RtState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return RtState
            End If

            ' One FolderInfos describes a copy from Paths.SourceFilePath to the working folder,
            ' and its FileInfosList holds a single file pair here.
            folderInfos = New Client.Plugin.Base.Component.FolderInfos
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.WorkingFolder(Me.Resources)

            FilesInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            folderInfos.FileInfosList.Add(FilesInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copy under the same destination name used for the copy, with ReadOnly
            ' false, Untitled false and WithWindow true, so the file opens editable in a visible
            ' window.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' ActiveWindow is taken to be the window just created by Open, which was asked to open
            ' with a window.
            If Not presentation Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            My.Component.Init.SaveParamPresentation(userParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            'journalisation de l'erreur détectée
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x6506_Init_Error
            Trace.TraceError("Error : " & appEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw appEx
        Finally
            ' Clearing the locals in Finally happens on success and on both failure paths.
            folderInfos = Nothing
            FilesInfos = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Prepares the opened presentation for scoring by tagging master content through Tools.Tag,
    ''' then saving the result to the working file.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim myTag As New Tools.Tag

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            My.Component.InitComplete.CommonTasks(presentation)
            ' Runs the ribbon command that switches PowerPoint to slide master view.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ViewSlideMasterView")

            ' The returned count is kept in shapeCount for PreTest.
            shapeCount = myTag.TagDesignSM(My.Component.ApplicationManager.Application.ActivePresentation, 0)
            ' Designs.Item(2) is 1-based, so this is the second design; the call throws if there
            ' are fewer than two designs, and the error is wrapped with the InitComplete number.
            ' Test later inspects this same layout.
            myTag.TagSlideMasterLayout(My.Component.ApplicationManager.Application.ActivePresentation.Designs.Item(2).SlideMaster.CustomLayouts.Item(1))
            myTag.TagDesignLayoutSM(My.Component.ApplicationManager.Application.ActivePresentation, 0, 0)
            ' Saves through the FileSave command so the tags are written to the working file.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            Dim RtState As AssignedUnit.ReadyState
            RtState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If RtState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return RtState
            End If
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            'journalisation de l'erreur détectée
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x6506_InitComplete_Error
            Trace.TraceError("Error : " & appEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw appEx
        Finally
            myTag = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Re-checks the working presentation before Test; the first failing helper's state is returned
    ''' and the remaining checks are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            Dim RtState As AssignedUnit.ReadyState
            RtState = My.Component.PreTest.CommonTasks(Me.Resources)
            If RtState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RtState
            End If

            My.Component.ApplicationManager.Activate(False)

            ' Finds the working presentation by the same destination name used in Init.
            RtState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))

            If RtState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RtState
            End If
            RtState = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If RtState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RtState
            End If
            RtState = My.Component.PreTest.TagOk(Me.Resources, presentation)
            If RtState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RtState
            End If

            RtState = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 5)
            If RtState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RtState
            End If
            RtState = My.Component.PreTest.NumberDesignsOk(Me.Resources, presentation, 2)
            If RtState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RtState
            End If
            ' Uses the count stored by InitComplete, which ties the two phases together.
            RtState = My.Component.PreTest.TagShapesDesignsOk(Me.Resources, presentation, shapeCount)
            If RtState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RtState
            End If
            ' The parentheses around presentation make VB pass a copy of the reference, so even a
            ' ByRef parameter cannot reassign the field in this call.
            RtState = My.Component.PreTest.TagDesignsLayoutSMOk(Me.Resources, (presentation), 0, 0)
            If RtState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RtState
            End If
            RtState = My.Component.PreTest.FinalTasks(Me.Resources)
            If RtState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RtState
            End If
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            'journalisation de l'erreur détectée
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x6506_PreTest_Error
            Trace.TraceError("Error : " & appEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw appEx
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' PlaceHolder sorts the shapes of the first custom layout of the second design. A chain of
    ''' checks then picks the first matching feedback message with score 0, or gives full marks if
    ''' none match.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim placeHolderNumber, shapeNumber As Integer
        Dim isNewObject, isNewPicture As Boolean
        Dim placeHolderShape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
        placeHolderNumber = 0
        shapeNumber = 0
        isNewObject = False
        isNewPicture = False
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A new Result is assigned before the Try, so the caller's variable is replaced even if a
        ' later step throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            ' Reads from the presentation field opened in Init, whereas InitComplete works on
            ' ActivePresentation.
            placeHolderNumber = PlaceHolder(presentation.Designs.Item(2).SlideMaster.CustomLayouts.Item(1), isNewObject, shapeNumber, isNewPicture, placeHolderShape)
            ' PlaceHolder returns the number of shapes for which CheckTag is False, and any value
            ' other than 6 gives response A. A score of 0 still returns an Ok ready state, because
            ' only the score and message carry the verdict.
            If Not placeHolderNumber = 6 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Checked before the placeholder count, so a layout with an added picture and no new
            ' placeholder gets C rather than B.
            If isNewPicture = True Then
                result.Score = 0

                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If shapeNumber = 0 Then
                result.Score = 0

                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' More than one new placeholder, or any new non-placeholder shape, gives D. For
            ' example, shapeNumber 1 with an added text box sets isNewObject and ends here.
            If shapeNumber > 1 Or isNewObject = True Then
                result.Score = 0

                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' From here shapeNumber is exactly 1, so placeHolderShape is the single new
            ' placeholder. Both sides are lowercased, so case is ignored: "Picture Placeholder 7"
            ' passes and "Content Placeholder 2" gets E.
            If Not placeHolderShape.Name.ToLower.StartsWith("Picture Placeholder".ToLower) And Not placeHolderShape.Name.ToLower.StartsWith("ClipArt Placeholder".ToLower) Then
                result.Score = 0

                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A clip art placeholder passes the previous check but still gets F, so only a picture
            ' placeholder scores.
            If placeHolderShape.Name.ToLower.StartsWith("ClipArt Placeholder".ToLower) Then
                result.Score = 0

                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Example: six shapes with CheckTag False plus one placeholder with CheckTag True
            ' named "Picture Placeholder 3", and nothing else, gives return value 6, shapeNumber 1
            ' and both flags False, so the score is 100.
            result.Score = 100

            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            'journalisation de l'erreur détectée

            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x6506_Test_Error
            Trace.TraceError("Error : " & appEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw appEx
        Finally

            ' Drops the reference to the COM shape on every exit path.
            placeHolderShape = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores the saved settings and closes the working file and other open files. It then closes
    ''' whatever remains in the working and template folders and runs the final helper.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim RtState As AssignedUnit.ReadyState
            RtState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If RtState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks returns None, files in the working and template folders are
                ' closed before leaving, and a failure there is returned instead of the original
                ' state. On both paths the application settings are restored before returning.
                If RtState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return RtState
            End If

            ' Presentation settings are restored before the working file is closed, and
            ' application settings are restored after the other files are closed.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            RtState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If RtState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return RtState
            End If

            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' Same folder cleanup as the None branch, run here after the application settings are
            ' restored.
            RtState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If RtState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return RtState
            End If
            My.Component.TestComplete.QuitAppForHiddenPresentation()
            RtState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If RtState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return RtState
            End If
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            'journalisation de l'erreur détectée
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x6506_TestComplete_Error
            Trace.TraceError("Error : " & appEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw appEx
        Finally

            ' Runs on every exit, including early returns and exceptions, so this instance needs
            ' Init again before it has a presentation.
            presentation = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

    ''' <summary>
    ''' Walks the layout's shapes and returns how many fail CheckTag; through the ByRef arguments it
    ''' reports what the other shapes are.
    ''' </summary>
    Private Function PlaceHolder(ByVal masterCustomLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout, ByRef isNewObject As Boolean, ByRef newPlaceHolderCount As Integer, ByRef isNewPicture As Boolean, Optional ByRef placeHolderShape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing) As Integer
        Dim myTag As New Tools.Tag

        Dim iCountNoTag, anIteration As Integer
        iCountNoTag = 0

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PlaceHolder")
        Try
            ' Shapes is a 1-based COM collection. An empty layout returns 0 and leaves the ByRef
            ' arguments unchanged.
            For anIteration = 1 To masterCustomLayout.Shapes.Count
                If myTag.CheckTag(masterCustomLayout.Shapes.Item(anIteration), String.Empty) Then
                    If masterCustomLayout.Shapes.Item(anIteration).Type = Microsoft.Office.Core.MsoShapeType.msoPlaceholder Then
                        ' The counter adds to the caller's value, so the caller must start it at
                        ' 0, as Test does. placeHolderShape ends as the last such placeholder in
                        ' collection order.
                        newPlaceHolderCount += 1
                        placeHolderShape = masterCustomLayout.Shapes.Item(anIteration)
                    Else
                        isNewObject = True
                        ' A picture sets both isNewObject and isNewPicture, while other
                        ' non-placeholder shapes set only isNewObject. The flags are only ever set
                        ' to True here, so callers must pass them in as False.
                        If masterCustomLayout.Shapes.Item(anIteration).Type = Microsoft.Office.Core.MsoShapeType.msoPicture Then isNewPicture = True
                    End If

                Else
                    iCountNoTag += 1

                End If
            Next anIteration

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PlaceHolder", "iCountTag")
            ' Example: a layout with six shapes failing CheckTag and one placeholder passing it
            ' returns 6, adds 1 to newPlaceHolderCount and leaves both flags as they came in.
            Return iCountNoTag
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PlaceHolder")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction PlaceHolder du point : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x6506_PlaceHolder_Error
            Trace.TraceError("Error : " & appEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PlaceHolder")
            Throw appEx
        Finally
            myTag = Nothing

        End Try

    End Function

End Class
