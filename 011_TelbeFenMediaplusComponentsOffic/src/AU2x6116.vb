' Drives one PowerPoint exercise through a fixed lifecycle: PreInit checks the application and
' saves user settings, Init copies and opens the exercise file, InitComplete tags its shapes and
' saves it, PreTest validates the learner's presentation, Test scores the text, and TestComplete
' closes files and restores settings. Each phase returns a ReadyState, and a non-Ok state is
' handed straight back to the caller. Two fields carry state between phases: the user settings
' saved in PreInit and the presentation opened in Init. The phases must therefore run in that
' order.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports EC = TelbeFen.Mediaplus.Client.Plugin.Base.Component

Friend Class AU2x6116
 Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers stamped on wrapped exceptions, one per phase plus one for ShapesOk, so a
    ''' logged error shows which step failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6116_PreInit_Error = 22492498
        AU2x6116_Init_Error = 22492499
        AU2x6116_InitComplete_Error = 22492500
        AU2x6116_PreTest_Error = 22492501
        AU2x6116_Test_Error = 22492502
        AU2x6116_TestComplete_Error = 22492503
        AU2x6116_ShapesOk_Error = 22492504
    End Enum

#Region "Private"
    ''' <summary>
    ''' Filled by PreInit and then used by Init, TestComplete's restore calls and the cleanup
    ''' branches, so PreInit must run before either of them.
    ''' </summary>
    Private savedParameters As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Opened in Init and used by InitComplete, PreTest, Test and ShapesOk; TestComplete clears it
    ''' in its Finally block, so Init must run again before another Test.
    ''' </summary>
    Private workingPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
#End Region 'Private

#Region "Properties"

    ''' <summary>
    ''' Returns Guid.Empty rather than a distinct identifier.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base class's pioPaths field; the getter casts it, so whatever the base
    ''' stores there must be a Paths instance.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return CType(pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region 'Properties

#Region "Init "
    ''' <summary>
    ''' Runs installation and startup-dialog checks before any shared work, so a missing or blocked
    ''' application stops the phase before user settings are touched. The base PreInit is only
    ''' called once every check returns Ok.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Dim loReadyState As ReadyState

        Try
            'Vérification que l'application est installée
            loReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Each early return closes the trace itself, because the trace call after the Try
            ' block is skipped on return.
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return loReadyState
            End If

            'Vérification que la fenêtre de démarrage de powerpoint a été ignorée
            loReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return loReadyState
            End If

            'Taches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, _
                                          Resources, Paths, Nothing)

            'Sauvegarde des paramètres utilisateurs
            savedParameters = My.Component.PreInit.SaveParamApplication(Resources)

            'Taches finales
            loReadyState = My.Component.PreInit.FinalTasks(Resources)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return loReadyState
            End If

        Catch appEx As WindowsApplicationException
            ' An exception already of the plugin's type is rethrown unchanged, so the error number
            ' set deeper down is kept.
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with this phase's enum number and logged before it is
            ' thrown; the same pattern repeats in every phase.
            Dim wrappedEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            wrappedEx.ErrorNumber = CInt(enuExceptionNumber.AU2x6116_PreInit_Error)
            Trace.TraceError("Error : " & wrappedEx.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw wrappedEx
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the source file into the user's working folder, opens that copy and records the
    ''' presentation settings. The working copy, not the source, is what the learner edits.
    ''' </summary>
    Public Overloads Overrides Function Init() As ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim copyFile As EC.FileInfos
        Dim copyFolder As EC.FolderInfos
        Dim loReadyState As ReadyState
        Try
            'Tâches communes
            loReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return loReadyState
            End If

            'Copie du fichier pptx dans le dossier de travail de l'utilisateur
            copyFolder = New EC.FolderInfos
            ' Source is the exercise folder and destination is the folder that Paths returns for
            ' these resources; the same file pair is used again when opening the file below.
            copyFolder.SourceFolder = Paths.SourceFilePath
            copyFolder.DestinationFolder = Paths(Resources)
            copyFile = New EC.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                      Resources.GetStringValue("File_DestinationName_1"))
            copyFolder.FileInfosList.Add(copyFile)
            ' The copy must finish before Presentations.Open, which reads the destination name
            ' built from File_DestinationName_1.
            EC.FileSystem.FileCopy(copyFolder, False)

            My.Component.ApplicationManager.Application.Activate()
            'Open the document
            workingPresentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Maximizing is skipped if Open returned Nothing, but SaveParamPresentation and
            ' FinalTasks still run.
            If workingPresentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Enregistrement des paramètres ouverture de document 
            My.Component.Init.SaveParamPresentation(savedParameters)

            My.Component.Init.FinalTasks(Resources, Paths, savedParameters)
        Catch appEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim wrappedEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            wrappedEx.ErrorNumber = CInt(enuExceptionNumber.AU2x6116_Init_Error)
            Trace.TraceError("Error : " & wrappedEx.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw wrappedEx
        Finally
            ' Clearing these in Finally drops the copy descriptors on every exit path, including
            ' the early return and a thrown exception.
            copyFolder = Nothing
            copyFile = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Prepares the opened file for grading: it applies the shared setup, selects a slide in normal
    ''' view, tags the shapes and saves, so the tags exist before PreTest checks them.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
            Dim loReadyState As ReadyState 
        Try
            'Taches communes
            My.Component.InitComplete.CommonTasks(workingPresentation)

            'Positionne le premier slide en view normal
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)

            'Tagage des shape 
            for idx as integer = 1 to My.Component.ApplicationManager.Application.ActivePresentation.Slides.count
                ' Works on the active presentation rather than the field, relying on the file that
                ' Init opened still being the active one. The loop runs from 1 because PowerPoint
                ' collections are 1-based.
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, idx, False)
            Next

            'Vue normale et sauvegarde du fichier
            My.Component.ApplicationManager.Application.ActiveWindow.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal
                ' Saving through the ribbon's FileSave command writes the tags into the working
                ' file. Without the save, a later reload in PreTest could lose them.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            'Taches finales
            loReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths )
            ' FinalTasks' state is only checked after the save, so the saved file is kept even
            ' when this returns non-Ok.
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return loReadyState
            End If
        Catch appEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim wrappedEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            wrappedEx.ErrorNumber = CInt(enuExceptionNumber.AU2x6116_InitComplete_Error)
            Trace.TraceError("Error : " & wrappedEx.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw wrappedEx
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete

    End Function

#End Region 'Init

#Region "Test"

    ''' <summary>
    ''' Checks the learner's work in a fixed order: shared tasks, presentation retrieval, active
    ''' check, tags, slides, shapes and then paragraph styles. The first check that is not Ok is
    ''' returned as is, and the later checks do not run.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim dialogBoxTool As New DialogBox
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try

                ' Records which Find/Replace dialog is open and closes it before the shared tasks,
                ' so it cannot get in the way of the checks.
                dim findreplaceDialogBox As DialogBox.enuFindReplaceDialogBox = dialogBoxTool.hasFindReplaceDialogBoxOpened(My.Component.ApplicationManager.getProcess.MainWindowHandle)
                if findreplaceDialogBox <> DialogBox.enuFindReplaceDialogBox.nodialog then dialogBoxTool.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess.MainWindowHandle)

            '' Taches communes
            Dim loReadyState As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return loReadyState
            End If

            'Application visible et restable au premier plan
            My.Component.ApplicationManager.Activate(False)

            ' After the application is brought forward, the same kind of dialog is reopened, so
            ' the learner finds it as they left it.
            if findreplaceDialogBox = DialogBox.enuFindReplaceDialogBox.findDialog then _
                    My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FindDialog")
            if findreplaceDialogBox = DialogBox.enuFindReplaceDialogBox.replaceDialog then My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ReplaceDialog")


            'Récupération du document
            loReadyState = My.Component.PreTest.GetPresentation(Resources, Paths, workingPresentation, _
                                    Resources.GetStringValue("File_DestinationName_1"))
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return loReadyState
            End If
            'Vérification que le document est actif
            loReadyState = My.Component.PreTest.IsPresentationActive(Resources, workingPresentation)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return loReadyState
            End If

            'Vérification des tags
            loReadyState = My.Component.PreTest.TagOk(Resources, workingPresentation)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return loReadyState
            End If

            'Vérification que les slides sont ok
            loReadyState = My.Component.PreTest.SlidesOk(Resources, workingPresentation, 5)
            ' The presentation is checked against the number 5 here; ShapesOk then applies this
            ' file's own shape rule.
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return loReadyState
            End If

            'Vérification que les Shapes sont ok
            loReadyState = ShapesOk(workingPresentation)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return loReadyState
            End If

            'Vérification que tous les paragraphes de la diapositive sont stylés correctement
            loReadyState = My.Component.PreTest.AllParagraphsCorrect(Resources, workingPresentation)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return loReadyState
            End If

            '' Taches finals
            loReadyState = My.Component.PreTest.FinalTasks(Resources)
            ' Reached only when every earlier check is Ok; the base PreTest then supplies the
            ' final state.
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return loReadyState
            End If


        Catch appEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim wrappedEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            wrappedEx.ErrorNumber = CInt(enuExceptionNumber.AU2x6116_PreTest_Error)
            Trace.TraceError("Error : " & wrappedEx.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw wrappedEx
        Finally
            dialogBoxTool = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Scores by counting, across every shape with a text frame, the matches for the word to
    ''' replace and for its replacement as reported by FindText. Result is a new object each call,
    ''' so no score survives from an earlier run.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As AssignedUnit.Result) As ReadyState
        Dim commonTools  as new Tools.Common 
        Dim loReadyState As ReadyState
        Dim iTextFound As Integer = 0
        Dim iTextNotFound As Integer = 0
        Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")

        result = New AssignedUnit.Result

        Try
            ' Uses the field from Init, so Test fails with a wrapped exception if TestComplete has
            ' already cleared it.
            for idxslide as integer = 1 to workingPresentation.Slides.Count 
                for idxshape as integer = 1 to workingPresentation.Slides(idxslide).Shapes.count 
                    ' Shapes without a text frame are skipped, because reading TextFrame on them
                    ' would throw.
                    If workingPresentation.Slides(idxslide).Shapes(idxshape).HasTextFrame = Microsoft.Office.Core.MsoTriState.msoTrue Then 
                        ' Both counters add whatever count FindText returns for each shape; the
                        ' replacement search passes a flag read from Var_SeveralWords, which must
                        ' parse as a Boolean or CBool throws.
                        iTextFound = iTextFound + commonTools.FindText(workingPresentation.Slides(idxslide).Shapes(idxshape).TextFrame.TextRange, Resources.GetStringValue("Var_WordToReplace"), False)
                            iTextNotFound = iTextNotFound + commonTools.FindText(workingPresentation.Slides(idxslide).Shapes(idxshape).TextFrame.TextRange, Resources.GetStringValue("Var_WordReplacement"), CBool(Resources.GetStringValue("Var_SeveralWords")))
                    End If
                Next
            Next

            ' Checks run in order, and the first match decides the result. Any remaining original
            ' word gives A, no replacement found gives B, a count other than 3 gives C, and
            ' exactly 3 scores 100. Example: 0 originals and 2 replacements give message C with
            ' "#1" replaced by "2".
            If iTextFound > 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

            ElseIf iTextNotFound = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf iTextNotFound <> 3 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C").Replace("#1", iTextNotFound.toString)
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Only reached with no original word left and exactly 3 replacements found.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch appEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim wrappedEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            wrappedEx.ErrorNumber = CInt(enuExceptionNumber.AU2x6116_Test_Error)
            Trace.TraceError("Error : " & wrappedEx.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw wrappedEx
        Finally
                commonTools = Nothing
        End Try
    Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Returns Ok directly, and the base Test is not called.
        Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)


    End Function


    ''' <summary>
    ''' Closes any Find/Replace dialog, then either cleans up after a failed shared step or closes
    ''' the working file and other files, restores settings, empties the folders and quits
    ''' PowerPoint when it was started hidden.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Dim dialogBoxTool As New DialogBox
        Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            	' The dialog is closed but, unlike in PreTest, never reopened, since the session
            	' is ending.
            	dim findreplaceDialogBox As DialogBox.enuFindReplaceDialogBox = dialogBoxTool.hasFindReplaceDialogBoxOpened(My.Component.ApplicationManager.getProcess.MainWindowHandle)
                if findreplaceDialogBox <> DialogBox.enuFindReplaceDialogBox.nodialog then dialogBoxTool.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess.MainWindowHandle)

            '' Taches communes
            Dim loReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state still triggers folder cleanup. If the cleanup fails, its state is
                ' returned instead of the shared-task state, but only after the application
                ' settings have been restored.
                If loReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    'Suppression de tous les fichiers qui sont situés dans le dossier UserPath et TemplatePath
                    Dim res As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    ' RestoreParamApplication runs on both exits of this branch, so user settings
                    ' are put back even when the cleanup fails.
                    If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(savedParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return res
                    End If
                End If


                'Restaure les parametres utilisateur
                My.Component.TestComplete.RestoreParamApplication(savedParameters)

                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return loReadyState
            End If

            'REstore params
            My.Component.TestComplete.RestoreParamPresentation(savedParameters)
            'Fermeture du working file  sans sauvegarder
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            '' Taches communes
            loReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' An early return here skips RestoreParamApplication, although presentation settings
            ' were already restored above.
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return loReadyState
            End If

            'Taches finalse
            My.Component.TestComplete.RestoreParamApplication(savedParameters)

            ' Application settings are restored before this cleanup, so a cleanup failure still
            ' leaves them in place.
            loReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return loReadyState
            End If

            'Quit Powerpoint si l'appli a été lancée en tant que présentation masquée
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            loReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return loReadyState
            End If

        Catch appEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim wrappedEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            wrappedEx.ErrorNumber = CInt(enuExceptionNumber.AU2x6116_TestComplete_Error)
            Trace.TraceError("Error : " & wrappedEx.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw wrappedEx
        Finally
                ' Clearing the presentation in Finally happens on every exit path, including early
                ' returns and exceptions, so the next Test cannot reuse a closed file.
                workingPresentation = Nothing
                dialogBoxTool = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete

    End Function

    ''' <summary>
    ''' Every slide must hold exactly two shapes, with the first tagged JALRALOR1 and the second
    ''' JALRALOR2; any mismatch asks the learner to start again.
    ''' </summary>
    Private Function ShapesOk(ByVal targetPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As ReadyState
        ' The warning box is built once and attached to every failing state returned below.
        Dim warningContent as new Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim shapeTag As new TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tag
        Tracehelp.DebutTrace(Me.GetType().ToString(), "ShapesOk")
        Try
            'Construction de la messagebox
            With  warningContent
                .Message = Resources.GetStringValue("General_Message_D")
                .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
            End With

            For idxslide As Integer = 1 To targetPresentation.Slides.Count
                ' The count check comes first, so the tag checks below can safely index Shapes(1)
                ' and Shapes(2).
                If targetPresentation.Slides(idxslide).Shapes.Count <> 2 Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "ShapesOk", "ShowDialogAndStartAgain")

                        Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, warningContent)
                End If
                ' Or, rather than OrElse, makes both CheckTag calls run even when the first
                ' already fails; the result is the same either way.
                If Not shapeTag.CheckTag(targetPresentation.Slides(idxslide).Shapes(1), "JALRALOR1") Or _
                    Not shapeTag.CheckTag(targetPresentation.Slides(idxslide).Shapes(2), "JALRALOR2") Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "ShapesOk", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, warningContent)

                End If
            Next
           Tracehelp.FinTrace(Me.GetType().ToString(), "ShapesOk", "Ok")

            Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
        Catch appEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "ShapesOk")
            Throw
        Catch ex As Exception
            Dim wrappedEx As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction SlidesOk", ex)
            wrappedEx.ErrorNumber = CInt(enuExceptionNumber.AU2x6116_ShapesOk_Error)
            Trace.TraceError("Error : " & wrappedEx.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString(), "ShapesOk")
            ' Unexpected errors are logged but not thrown: they return the same start-again state
            ' as a failed check, so PreTest shows the warning.
            Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, warningContent)
        Finally
                ' Runs after either return, so the Tag helper is dropped on every path.
                shapeTag = Nothing
        End Try
    End Function

#End Region 'Test


End Class
