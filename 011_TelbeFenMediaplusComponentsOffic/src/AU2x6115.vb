' Runs one graded PowerPoint exercise as a fixed sequence of phases that the host calls in order:
' PreInit, Init, InitComplete, PreTest, Test, TestComplete. PreInit checks the application and
' saves the user's settings into userParameters. Init copies the exercise file into the working
' folder and opens it into the presentation field. InitComplete tags shapes and records a baseline
' paragraph count. PreTest validates the open file and fills stateShape. Test grades the fourth
' paragraph of the tagged shape. TestComplete closes files and restores settings, and each phase
' depends on fields set by the earlier ones.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tag

''' <summary>
''' Exercise unit built on AssignedUnitModel. Each overridden phase returns the first non-Ok
''' ReadyState it meets from a helper. When every check passes, it returns the base class's result
''' for the same phase, so the base can still change the outcome.
''' </summary>
Friend Class AU2x6115
    Inherits AssignedUnitModel ' DO NOT DELETE

#Region " Declarations "

#Region " Enums "
    ''' <summary>
    ''' Error codes put on the WindowsApplicationException that wraps an unexpected exception, with
    ''' one consecutive value per phase. Callers can tell from the code which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6115_PreInit_Error = 22492492
        AU2x6115_Init_Error = 22492493
        AU2x6115_InitComplete_Error = 22492494
        AU2x6115_PreTest_Error = 22492495
        AU2x6115_Test_Error = 22492496
        AU2x6115_TestComplete_Error = 22492497
    End Enum
#End Region

#Region " Variables "
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit. Init passes it to SaveParamPresentation and
    ''' FinalTasks, and TestComplete passes it to the restore calls. It stays Nothing if PreInit
    ''' returned before reaching that call.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Baseline paragraph count taken in InitComplete, after tagging and before saving, and
    ''' compared in PreTest. It stays 0 until InitComplete has run.
    ''' </summary>
    Private numberParagraphs As Integer = 0
    ''' <summary>
    ''' Passed to TagShapeOk in PreTest, then read for its ShapeIndex by the paragraph check and by
    ''' Test. The Finally block of TestComplete resets it to Nothing.
    ''' </summary>
    Private stateShape As Tag.ShapeState
#End Region

#Region " Propriétées "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' AssignedUnit GUID START DO NOT DELETE
            ' AssignedUnit GUID END DO NOT DELETE

        End Get
    End Property

    'creation d'une variable PPTPresentation, par default ActivePresentation n'est que la presentation active
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    ''' <summary>
    ''' Casts the base class's pioPaths to Component.Paths. CType raises an InvalidCastException if
    ''' the stored object is of another type. The setter writes the base field directly.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            ' Do not raise Layer Changed because This value come from inside the layer
            MyBase.pioPaths = Value
        End Set
    End Property

#End Region

#End Region

#Region " Methods "

#Region " Result Methods "

#Region " Common Initializations "
    ''' <summary>
    ''' Runs the gates in order: application installed, then dialog boxes closed, then common tasks,
    ''' settings capture and final tasks. CommonTasks and SaveParamApplication return nothing that
    ''' is checked, so only the three ReadyState results can stop the phase early.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' Every phase uses the same error pattern. A WindowsApplicationException is rethrown
        ' unchanged after the trace is closed. Any other exception is wrapped with this phase's
        ' number from enuExceptionNumber and logged through Trace.TraceError before being thrown.
        Try
            Dim objReadyState As AssignedUnit.ReadyState

            objReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' FinTrace is called before every return and throw so that each DebutTrace is
                ' closed on all exit paths.
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If
            objReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If


            'Appler les commandes AU 101
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            'Sauvegarder les configurations de l'utilisateur
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            'Taches finales
            objReadyState = My.Component.PreInit.FinalTasks(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x6115_PreInit_Error
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wex
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Prepares the exercise file. It copies the source file into the working folder, opens the
    ''' copy, maximizes the window, then saves presentation settings and runs the final tasks with
    ''' the userParameters from PreInit.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim objFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim objFolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim objReadyState As AssignedUnit.ReadyState
        Try
            ' Only this common-tasks result can stop Init early. The later helper calls return no
            ' state that is checked here.
            objReadyState = My.Component.Init.CommonTasks(Resources, Paths)

            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return objReadyState
            End If

            ' Créer le folder infos
            objFolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            'Source Folder
            objFolderInfos.SourceFolder = Paths.SourceFilePath

            ' Destination Folder
            objFolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)

            'Ajouter les fichiers
            objFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' One file pair is read from the resources. The same File_DestinationName_1 value is
            ' used below to open the copy and later in PreTest to find it again, so these names
            ' must stay in step.
            objFolderInfos.FileInfosList.Add(objFileInfos)

            ' Effectuer la copie des fichiers
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos, False)

            ' The copy above must finish before the Open call, because Open reads the file from
            ' the working folder.
            My.Component.ApplicationManager.Application.Activate()

            'Ouvre un fichier
            ' Definition de la presentation
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' maximiser la fenêtre PowerPoint
            If Not presentation Is Nothing Then
                ' Window State maximized
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarder la presentation 
            My.Component.Init.SaveParamPresentation(userParameters)

            'Taches finales
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x6115_Init_Error
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wex
        Finally
            ' Runs on every exit from the Try, including the early return above.
            objFolderInfos = Nothing
            objFileInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Sets the starting state that PreTest compares against. It tags the shapes, shows slide 2 in
    ''' normal view and records the paragraph count. It then saves the file so that the saved copy
    ''' matches that baseline.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Receives the presentation opened in Init. The following calls use ActivePresentation
            ' instead, so they rely on that file still being the active one.
            My.Component.InitComplete.CommonTasks(presentation)

            'taguer les formes
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)

            'slide active
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)

            ' COM collections here are 1-based, so this counts the paragraphs of the second shape
            ' on the second slide. For example, a text of 5 paragraphs stores 5, and PreTest then
            ' requires 5. If the slide has fewer than two shapes, the COM call throws, and the
            ' error is wrapped as an InitComplete error.
            numberParagraphs = My.Component.ApplicationManager.Application.ActivePresentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs().Count

            'Enregistrer le fichier
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Taches finales
            Dim objReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return objReadyState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x6115_InitComplete_Error
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wex
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks that the file is still fit to grade before Test runs. The gates run in this order:
    ''' common tasks, obtain the presentation, active, tags, 5 slides, tagged shape, unchanged
    ''' paragraph count, final tasks. The first non-Ok state is returned.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim objReadyState As AssignedUnit.ReadyState
            objReadyState = My.Component.PreTest.CommonTasks(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            My.Component.ApplicationManager.Activate(False)

            'obtenir la présentation
            objReadyState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If


            'Presentation active
            objReadyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Tag ok
            objReadyState = My.Component.PreTest.TagOk(Resources, presentation)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Nombre de diapositives 5
            objReadyState = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'TagShapeOk
            objReadyState = My.Component.PreTest.TagShapeOk(Resources, presentation, 2, "JALRALOR2", stateShape, False)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Le nombre de paragraphes du texte doit être inchangé
            objReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, presentation, 2, stateShape.ShapeIndex, numberParagraphs)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Taches finales
            objReadyState = My.Component.PreTest.FinalTasks(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x6115_PreTest_Error
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wex
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades the fourth paragraph of the tagged shape on slide 2. The first check that fails sets
    ''' Score to 0 with its response message. If none fails, Score is 100. Both graded outcomes
    ''' return an Ok ReadyState, so the grade is carried in result and not in the returned state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim lintIndiceShape As Integer = 0

        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is ByRef and replaced before the Try, so the caller holds a fresh Result even
        ' when an exception follows.
        result = New Interfaces.AssignedUnit.Result

        Try
            ' Relies on PreTest having filled stateShape. TestComplete clears the field, so Test
            ' must follow a PreTest run of the same cycle.
            lintIndiceShape = stateShape.ShapeIndex

            'On doit avoir tapé le tiret dans le même groupe de style que le titre

            ' Action Utilisateur Incorrect - Tiret est dans le même style que le titre
            If presentation.Slides(2).Shapes(lintIndiceShape).TextFrame.TextRange.Paragraphs(4).Words().Count > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Action Utilisateur Incorrect - le tiret a été changé
            If presentation.Slides(2).Shapes(lintIndiceShape).TextFrame.TextRange.Paragraphs(4).Text = Resources.GetStringValue("Var_BlueWord") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Action Utilisateur Incorrect - le paragraphe n'est pas synonynme 
            If presentation.Slides(2).Shapes(lintIndiceShape).TextFrame.TextRange.Paragraphs(4).Text.ToLower.Trim <> Resources.GetStringValue("Var_Synonym").ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Tout est bon
            result.Score = 100
            ' Reached only when none of the three checks returned, which gives a full score with
            ' the resource's well-done message.
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x6115_Test_Error
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wex
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after grading. On the normal path it restores presentation settings, closes the
    ''' working file and then the other files, restores user settings, closes files in the working
    ''' and template folders, quits the application if needed and runs the final tasks. If
    ''' CommonTasks returns a non-Ok state, only the restore path below runs.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim objReadyState As AssignedUnit.ReadyState
            objReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' On abort, files in the working and template folders are closed first. If that
                ' fails, the user settings are restored and the method returns its state.
                If objReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim objCloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If objCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return objCloseReadyState
                    End If
                End If

                'restaurer les configurations de l'utilisateur
                My.Component.TestComplete.RestoreParamApplication(userParameters)

                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'restaurer les configurations de la presentation
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            'Fermer le fichier
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)


            'Fermer tous les autres fichiers
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure here returns before RestoreParamApplication and the folder cleanup below
            ' have run.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'restaurer les configurations de l'utilisateur
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            'Fermer les fichiers dans le working et template
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'Quitter l'application si aucun autre fichier n'est ouvert
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'taches finales
            objReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If


        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x6115_TestComplete_Error
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wex
        Finally
            ' Runs on every exit, including early returns and exceptions. A new cycle therefore
            ' needs Init to reopen the presentation and PreTest to refill stateShape.
            presentation = Nothing
            stateShape = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' After every cleanup step has passed, the base class's TestComplete result is returned.
        Return MyBase.TestComplete
    End Function

#End Region

#End Region

#End Region

End Class
