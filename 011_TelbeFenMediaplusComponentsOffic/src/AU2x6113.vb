' Runs one graded PowerPoint exercise through the base model's phases in order: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit saves the user's application settings into
' userParameters. Init copies a file into the working folder and opens it into the presentation
' field, and InitComplete tags a notes shape on slide 3 and saves. Test grades slide 3 with a
' score of 0 or 100, and TestComplete restores the saved settings, closes files and clears the
' field. Every phase rethrows WindowsApplicationException unchanged and wraps any other exception
' with that phase's own error number.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Diagnostics
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO.IsolatedStorage
Imports System.Xml.XPath
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

#If Not _NODEBUG Then
Imports TelbeFen.Common.Debugger
#End If

''' <summary>
''' State passes between phases only through the two fields below, so the phases must run in order
''' on the same instance.
''' </summary>
Friend Class AU2x6113
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit and passed to SaveParamPresentation in Init.
    ''' TestComplete reads it to restore both kinds of settings, so it is still Nothing there if
    ''' PreInit did not reach that step.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Opened in Init and handed to the PreTest checks before Test reads its slides. TestComplete
    ''' sets it to Nothing in its Finally, so a Test call after TestComplete fails on
    ''' presentation.Slides and is wrapped as a Test error.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#Region "message d'exception"

    ''' <summary>
    ''' Each phase's general Catch puts one of these values in ErrorNumber, so a logged failure
    ''' shows which phase raised it.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6113_PreInit_Error = 22492480
        AU2x6113_Init_Error = 22492481
        AU2x6113_InitComplete_Error = 22492482
        AU2x6113_PreTest_Error = 22492483
        AU2x6113_Test_Error = 22492484
        AU2x6113_TestComplete_Error = 22492485
    End Enum

#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Exposes the base pioPaths as the PowerPoint Paths type. CType throws InvalidCastException if
    ''' pioPaths holds a different type, and every phase that reads Paths would then fail.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "PreInit"

    ''' <summary>
    ''' The installation and dialog-box checks come before CommonTasks, so a failed check returns
    ''' before any shared work is done. SaveParamApplication runs before FinalTasks, so the settings
    ''' that TestComplete restores are captured even when FinalTasks returns a non-Ok state.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' test si l'application est installée
            state = My.Component.PreInit.isApplicationInstalled(Resources)
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            ' vérifie qu'aucune boîte de dialogue n'est ouverte
            state = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            ' Tâches de PreInit communes à toutes les unités
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            ' Sauvegarde des parametres d'affichage de l'application pour pouvoir les restorer à la fin de l'unité
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            ' Tâches de PreInit terminales communes à toutes les unités
            state = My.Component.PreInit.FinalTasks(Resources)
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If


        Catch WindowsAppExcept As WindowsApplicationException
            ' ce test permet de filtrer les WindowsApp 
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original exception and its error number, so an error already
            ' numbered by a shared task is not wrapped again with this phase's number.
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException, so the original cause stays in the traced text.
            Dim WindowsAppExcept As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            WindowsAppExcept.ErrorNumber = CType(enuExceptionNumber.AU2x6113_PreInit_Error, System.Int32)
            Trace.TraceError(String.Concat("Error : ", WindowsAppExcept.ToString))
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WindowsAppExcept
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every checked state was Ok. The base PreInit result then becomes this
        ' phase's result.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"
    ''' <summary>
    ''' This phase must follow PreInit because SaveParamPresentation and FinalTasks both receive the
    ''' userParameters object that PreInit filled.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Both locals are declared outside the Try so that the Finally can clear them on both the
        ' success path and the exception path.
        Dim fileInfo As FileInfos
        Dim folderInfo As FolderInfos
        Try
            Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            state = My.Component.Init.CommonTasks(Resources, Paths)
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If

            ' Copier les fichiers de "Template" vers "Source"
            folderInfo = New FolderInfos
            folderInfo.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) calls the default property of Paths to get the destination folder.
            ' The source folder is SourceFilePath.
            folderInfo.DestinationFolder = Paths(Resources)

            ' The destination name under File_DestinationName_1 is read again below to open the
            ' copy and in PreTest to find it, so the three places stay tied to one resource key.
            fileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfo.FileInfosList.Add(fileInfo)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfo, False)

            ' rend la fenetre active
            My.Component.ApplicationManager.Application.Activate()

            ' In Presentations.Open the fourth argument is WithWindow, so the copied file opens in
            ' a visible window. The file path is built from the same destination name used for the
            ' copy.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), , , True)
            If Not presentation Is Nothing Then
                ' Maximizes the application's ActiveWindow rather than a window taken from the
                ' presentation field.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Sauvegarde des parametres d'affichage de la presentation pour pouvoir les restorer à la fin de l'unité
            My.Component.Init.SaveParamPresentation(userParameters)

            ' Tâches d'Init terminales communes à toutes les unités
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)
        Catch WindowsAppExcept As WindowsApplicationException
            ' ce test permet de filtrer les WindowsApp 
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim WindowsAppExcept As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            WindowsAppExcept.ErrorNumber = CType(enuExceptionNumber.AU2x6113_Init_Error, System.Int32)
            Trace.TraceError(String.Concat("Error : ", WindowsAppExcept.ToString))
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WindowsAppExcept
        Finally
            folderInfo = Nothing
            fileInfo = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        ' Reached only when CommonTasks returned Ok and no exception was raised. The base Init
        ' result is returned.
        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete"
    ''' <summary>
    ''' The result of CommonTasks is not checked, so only FinalTasks can stop this phase with a
    ''' non-Ok state.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            My.Component.InitComplete.CommonTasks(presentation)

            ' positionne la vue normale sur la troisième diapositive
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)

            ' PowerPoint collections start at 1, so this tags the second shape on the notes page
            ' of slide 3 in the active presentation. Test passes the same value to
            ' getShapeByTagName to find this shape again. If slide 3 or shape 2 does not exist,
            ' the call throws and is wrapped as an InitComplete error.
            My.Component.ApplicationManager.Application.ActivePresentation.Slides(3).NotesPage.Shapes(2).Tags.Add("Identite", "JALRALOR2")
            ' Runs the ribbon Save command on the active presentation, so the tag just added is
            ' part of the saved working file.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Tâches d'InitComplete terminales communes à toutes les unités
            state = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

        Catch WindowsAppExcept As WindowsApplicationException
            ' ce test permet de filtrer les WindowsApp 
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim WindowsAppExcept As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            WindowsAppExcept.ErrorNumber = CType(enuExceptionNumber.AU2x6113_InitComplete_Error, System.Int32)
            Trace.TraceError(String.Concat("Error : ", WindowsAppExcept.ToString))
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WindowsAppExcept
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest"
    ''' <summary>
    ''' The guards run in order and the first non-Ok state is returned, skipping every later guard.
    ''' GetPresentation receives the presentation field before IsPresentationActive, TagOk and
    ''' SlidesOk inspect it.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Tâches de PreTest communes à toutes les unités
            state = My.Component.PreTest.CommonTasks(Resources)
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' place le focus sur l'appli
            My.Component.ApplicationManager.Activate(False)

            state = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'test si la presentation est active
            state = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.TagOk(Resources, presentation)
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Tâches de fin de PreTest de toutes les unités
            state = My.Component.PreTest.FinalTasks(Resources)
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
        Catch WindowsAppExcept As WindowsApplicationException
            ' ce test permet de filtrer les WindowsApp 
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim WindowsAppExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            WindowsAppExcept.ErrorNumber = CType(enuExceptionNumber.AU2x6113_PreTest_Error, Int32)
            Trace.TraceError("Error : " + WindowsAppExcept.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WindowsAppExcept
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"
    ''' <summary>
    ''' Every path without an exception returns an Ok ReadyState, so the grade is carried only in
    ''' result. The checks run in order and the first failure sets Score 0 and the message for that
    ''' case.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim shape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
        Dim MyObjetTag As New Tag()


        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The Result is created before the Try, so the caller's ByRef argument holds a fresh
        ' object even when an exception is thrown.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Try

            ' Any comment on slide 3 fails the exercise at once, before the tagged shape is looked
            ' up.
            If DirectCast(presentation.Slides(3), Microsoft.Office.Interop.PowerPoint.Slide).Comments.Count <> 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Searches the shapes of slide 3's notes page for the shape that InitComplete tagged.
            ' If the shape cannot be found, for example because the user deleted it, the result is
            ' Html_Response_B.
            shape = MyObjetTag.getShapeByTagName(DirectCast(presentation.Slides(3), Microsoft.Office.Interop.PowerPoint.Slide).NotesPage(1).Shapes, "JALRALOR2")
            If shape Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If shape.TextFrame.HasText = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Fails when the text from Lines(1, -1) starts or ends with a space or a tab. The four
            ' comparisons are joined with Or, which does not short-circuit, so all four are
            ' evaluated. For example, "Note " ends in a space and gives Html_Response_D, while
            ' "Note" passes on to Score 100.
            If shape.TextFrame.TextRange.Lines(1, -1).Text.Substring(0, 1) = " " Or shape.TextFrame.TextRange.Lines(1, -1).Text.Substring(0, 1) = vbTab _
              Or shape.TextFrame.TextRange.Lines(1, -1).Text.Substring(Len(shape.TextFrame.TextRange.Lines(1, -1).Text) - 1, 1) = " " Or shape.TextFrame.TextRange.Lines(1, -1).Text.Substring(Len(shape.TextFrame.TextRange.Lines(1, -1).Text) - 1, 1) = vbTab Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when there are no comments, the tagged shape exists, it has text, and
            ' that text has no leading or trailing space or tab.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch WindowsAppExcept As WindowsApplicationException
            ' ce test permet de filtrer les WindowsApp
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim WindowsAppExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            WindowsAppExcept.ErrorNumber = CType(enuExceptionNumber.AU2x6113_Test_Error, Int32)
            Trace.TraceError("Error : " + WindowsAppExcept.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WindowsAppExcept
        Finally
            ' The Finally runs on every path, including each early Return, so both references are
            ' always cleared.
            shape = Nothing
            MyObjetTag = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Gives the same Ok state as the early returns. Unlike the other phases, this one does not
        ' call a base implementation.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Restores presentation settings and closes the working file first, then closes other files,
    ''' restores application settings and closes the files in the folders. If CloseOtherFiles
    ''' returns a non-Ok state, the method returns before application settings are restored.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Tâches de testComplete communes à toutes les unités
            state = My.Component.TestComplete.CommonTasks(Resources)
            ' A non-Ok state from the common tasks skips restoring presentation settings and
            ' closing the working file. Only None also closes the files in
            ' the folders. Application settings are still restored before the state is
            ' returned.
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Example: CommonTasks returns None and the folder close returns Ok.
                    ' Application settings are then restored, and None is returned. If the close
                    ' is not Ok, its own state is returned instead, after the same restore.
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not closeState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If

                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            ' The ReadyState returned by CloseWorkingFile is not checked, so a failure here does
            ' not stop the steps that follow.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)


            state = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' Runs after RestoreParamApplication, so application settings are already restored
            ' even if this step returns a non-Ok state.
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Fermeture de l'application si ouverte par le TestUnitDriver en cas de présentation cachée
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' Tâches de fin de TestComplete de toutes les unités
            state = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If


        Catch WindowsAppExcept As WindowsApplicationException
            ' ce test permet de filtrer les WindowsApp 
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim WindowsAppExcept As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            WindowsAppExcept.ErrorNumber = CType(enuExceptionNumber.AU2x6113_TestComplete_Error, System.Int32)
            Trace.TraceError(String.Concat("Error : ", WindowsAppExcept.ToString))
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WindowsAppExcept
        Finally
            ' Return inside a Try still runs the Finally, so the presentation field is cleared on
            ' every exit path, including each early non-Ok return.
            presentation = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every checked step returned Ok. The base TestComplete result becomes
        ' the phase result.
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
