' Drives one PowerPoint exercise through its lifecycle phases. PreInit checks the application and
' saves user parameters. Init copies and opens the working presentation. InitComplete shows slide
' 1, tags it and records the starting position and size of a title shape and a triangle. PreTest
' validates the file, tags, slide count and both shapes, and Test scores the learner against the
' recorded geometry. TestComplete restores parameters and closes files. The phases share state
' only through fields: savedUserParameters from PreInit, the baseline geometry from InitComplete
' and the shape states from PreTest are all read by later phases, so the phases must run in that
' order on the same instance. Each phase rethrows WindowsApplicationException unchanged and wraps
' any other exception with its own error number.
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools

Friend Class AU2x8317
    Inherits AssignedUnitModel

#Region " Variables "
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit. Init then passes it to SaveParamPresentation and
    ''' FinalTasks, and TestComplete hands it back to RestoreParamPresentation and
    ''' RestoreParamApplication. PreInit must therefore have run on this instance before Init or
    ''' TestComplete.
    ''' </summary>
    Private savedUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Shape states looked up in PreTest for slide 1. Test reads their ShapeIndex to find the
    ''' triangle and the title again, so Test depends on PreTest having run first on this instance.
    ''' Both are set to Nothing at the end of a TestComplete that got through.
    ''' </summary>
    Private returnTriangle, returnAreaTitle As Tag.ShapeState
    ''' <summary>
    ''' Single helper used for every shape lookup in InitComplete and PreTest. It is set to Nothing
    ''' at the end of a successful TestComplete, so lookups through it only work until then.
    ''' </summary>
    Private shapeTag As New Tag
    ''' <summary>
    ''' Set by openFile in Init and stays Nothing if openFile returned nothing. InitComplete and
    ''' every PreTest check receive it, and Test reads slide 1 shapes straight from it rather than
    ''' from ActivePresentation.
    ''' </summary>
    Private workingPresentation As Presentation = Nothing
    ''' <summary>
    ''' Baseline Top, Left, Width and Height of the title shape on slide 1, captured in InitComplete
    ''' before the learner works. Test compares the current values against them with exact equality.
    ''' </summary>
    Dim initTitleTop, initTitleLeft, initTitleWidth, initTitleHeight As Single
    ''' <summary>
    ''' Baseline geometry of the triangle on slide 1, captured in InitComplete alongside the title
    ''' values and compared exactly in Test.
    ''' </summary>
    Dim initTriangleTop, initTriangleLeft, initTriangleWidth, initTriangleHeight As Single
#End Region


#Region " IAssignedUnit "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Retourne ou définit les chemins utilisables par l'u.a.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Paths shadows the base property and reads and writes the pioPaths field directly.
            ' Every Me.Paths in this class goes through it, including the indexed form
            ' Me.Paths(Me.Resources), which gives the working folder used by Init and
            ' TestComplete.
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Préparation de l'u.a
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Steps run in a fixed order: application installed, dialog box closed, common tasks,
        ' parameter save, final tasks. Because both validations come first, CommonTasks and
        ' SaveParamApplication never run when either check fails.
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'Validate application is installed
            Dim local_var_readystate1 As AssignedUnit.ReadyState
            local_var_readystate1 = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If local_var_readystate1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                ' A non-Ok state is returned as it is, after closing the trace. The caller
                ' therefore sees the exact reason, and MyBase.PreInit is skipped.
                Return local_var_readystate1
            End If
            'Validate dialog box is closed
            local_var_readystate1 = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If local_var_readystate1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return local_var_readystate1
            End If
            'Do common preinit tasks
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)
            'Do specific preinit tasks
            Me.savedUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
            'Do final tasks
            local_var_readystate1 = My.Component.PreInit.FinalTasks(Me.Resources)
            If local_var_readystate1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return local_var_readystate1
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Exceptions already of this type are rethrown with Throw, which keeps their stack
            ' trace. Only other exception types get wrapped below, so nothing is wrapped twice.
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' tagged AU2x8317_preinit_error. It is logged through Trace.TraceError and then
            ' thrown. Each phase uses its own enum value, so the number tells which phase failed.
            Dim local_Exception As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            local_Exception.ErrorNumber = enuExceptionNumber.AU2x8317_preinit_error
            Trace.TraceError("Error : " & local_Exception.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw local_Exception
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every checked step returned Ok; the base PreInit result becomes this
        ' phase's result.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Lancement de l'u.a. Lancement de l'application (OpenFile)
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        ' Init copies the exercise file into the working folder and then opens the copy. The
        ' learner therefore works on the file named by File_DestinationName_1, not on the file in
        ' SourceFilePath.
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try block so that the Finally block can clear it on every exit,
        ' including the early return and both Catch paths.
        Dim local_FileInfos As Base.Component.FileInfos

        Try
            'Do common init tasks
            Dim local_ReadyState1 As AssignedUnit.ReadyState
            local_ReadyState1 = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If (local_ReadyState1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return local_ReadyState1
            End If
            'Copy files for student work
            Dim local_FolderInfos As New Base.Component.FolderInfos With _
                                        {.SourceFolder = Me.Paths.SourceFilePath, _
                                         .DestinationFolder = Me.Paths(Me.Resources)}
            ' Both file names come from resources. File_SourceName_1 from SourceFilePath is copied
            ' as File_DestinationName_1 into the folder given by Paths(Resources). PreTest later
            ' looks the presentation up with that same destination key.
            local_FileInfos = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            local_FolderInfos.FileInfosList.Add(local_FileInfos)
            ' The copy has to happen before openFile, which opens the file by the same
            ' File_DestinationName_1 key a few lines below.
            Base.Component.FileSystem.FileCopy(local_FolderInfos, False)

            'Start main applicationPart
            My.Component.ApplicationManager.Application.Activate()
            '**Open files
            workingPresentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)
            ' When openFile returns Nothing, the window is left as it is and workingPresentation
            ' stays Nothing for later phases. Init still goes on to SaveParamPresentation and
            ' FinalTasks.
            If Not workingPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If
            'Do specific init tasks
            My.Component.Init.SaveParamPresentation(Me.savedUserParameters)
            'Do final init tasks
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.savedUserParameters)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim local_Exception As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            local_Exception.ErrorNumber = enuExceptionNumber.AU2x8317_init_error
            Trace.TraceError("Error : " & local_Exception.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw local_Exception
        Finally
            local_FileInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Déclaration des variables de réponse et de reprise
    ''' Construction de l'interface étudiant
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        'On rentre dans la méthode
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' InitComplete shows only slide 1 in normal view and tags its shapes. It then records the
        ' title and triangle geometry that Test later compares against, and saves the presentation
        ' through the ribbon FileSave command.
        Try
            'Do common init complete tasks
            My.Component.InitComplete.CommonTasks(Me.workingPresentation)

            'Deactivate all slides except slide = 1
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)

            '*** Tag Slide 1
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)
            ' The lookup keyed by the Var_TagTitle resource yields the ShapeIndex used to read the
            ' four title values. The same shapeState variable is then reused for the
            ' Var_TagTriangle lookup.
            Dim shapeState As Tag.ShapeState = shapeTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Me.Resources.GetStringValue("Var_TagTitle"), False)
            ' Values are read from ActivePresentation, not from workingPresentation, so this
            ' relies on the working file being the active presentation at this point.
            initTitleTop = My.Component.ApplicationManager.Application.ActivePresentation.Slides(1).Shapes(shapeState.ShapeIndex).Top
            initTitleLeft = My.Component.ApplicationManager.Application.ActivePresentation.Slides(1).Shapes(shapeState.ShapeIndex).Left
            initTitleWidth = My.Component.ApplicationManager.Application.ActivePresentation.Slides(1).Shapes(shapeState.ShapeIndex).Width
            initTitleHeight = My.Component.ApplicationManager.Application.ActivePresentation.Slides(1).Shapes(shapeState.ShapeIndex).Height
            shapeState = shapeTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Me.Resources.GetStringValue("Var_TagTriangle"), False)
            initTriangleTop = My.Component.ApplicationManager.Application.ActivePresentation.Slides(1).Shapes(shapeState.ShapeIndex).Top
            initTriangleLeft = My.Component.ApplicationManager.Application.ActivePresentation.Slides(1).Shapes(shapeState.ShapeIndex).Left
            initTriangleWidth = My.Component.ApplicationManager.Application.ActivePresentation.Slides(1).Shapes(shapeState.ShapeIndex).Width
            initTriangleHeight = My.Component.ApplicationManager.Application.ActivePresentation.Slides(1).Shapes(shapeState.ShapeIndex).Height
            'Save presentation
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim local_ReadyState1 As AssignedUnit.ReadyState
            local_ReadyState1 = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            ' Only FinalTasks is checked for a ready state in this phase. A non-Ok result skips
            ' MyBase.InitComplete.
            If (local_ReadyState1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return local_ReadyState1
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim local_Exception As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            local_Exception.ErrorNumber = enuExceptionNumber.AU2x8317_initcomplete_error
            Trace.TraceError("Error : " & local_Exception.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw local_Exception
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Vérifie que aucun objet de l'interface n'est bougé
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim local_ReadyState1 As AssignedUnit.ReadyState
        ' Set to msoShapeIsoscelesTriangle only for the triangle deletion check; the title's
        ' deletion check passes Nothing as the shape type instead.
        Dim typeShape As Microsoft.Office.Core.MsoAutoShapeType = Nothing

        'On rentre dans la méthode
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' Checks run in order: common tasks, presentation found, presentation active, tags, slide
        ' count, then the triangle and title checks. The first non-Ok state is returned, and
        ' MyBase.PreTest runs only when all of them pass.
        Try
            'Create necessary object for Test
            local_ReadyState1 = My.Component.PreTest.CommonTasks(Me.Resources)
            If (local_ReadyState1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return local_ReadyState1
            End If
            'get active application instance
            My.Component.ApplicationManager.Activate(False)
            'test if working file exist
            local_ReadyState1 = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.workingPresentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If (local_ReadyState1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return local_ReadyState1
            End If
            'test if working file is activated
            local_ReadyState1 = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.workingPresentation)
            If (local_ReadyState1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return local_ReadyState1
            End If
            'test tags
            local_ReadyState1 = My.Component.PreTest.TagOk(Me.Resources, Me.workingPresentation)
            If (local_ReadyState1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return local_ReadyState1
            End If
            'test NumberOfSlide
            local_ReadyState1 = My.Component.PreTest.SlidesOk(Me.Resources, Me.workingPresentation, 4)
            ' SlidesOk is given an expected count of 4 for this exercise; any other outcome ends
            ' PreTest here.
            If (local_ReadyState1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return local_ReadyState1
            End If
            ' This lookup passes True as its last argument, unlike the False used in InitComplete.
            ' The result is kept in a field, so Test reuses this ShapeIndex instead of searching
            ' again, and IsFormDeleted needs it on the next call.
            Me.returnTriangle = shapeTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Me.Resources.GetStringValue("Var_TagTriangle"), True)
            typeShape = MsoAutoShapeType.msoShapeIsoscelesTriangle
            'test if Shape is deleted
            local_ReadyState1 = My.Component.PreTest.IsFormDeleted(Me.Resources, Me.workingPresentation, 1, Me.returnTriangle, typeShape)
            If (local_ReadyState1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return local_ReadyState1
            End If
            'test if Shape is copied on the slide selected
            local_ReadyState1 = My.Component.PreTest.IsFormCopied(Me.Resources, Me.workingPresentation, 1, Me.Resources.GetStringValue("Var_TagTriangle"))
            If local_ReadyState1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return local_ReadyState1
            End If
            'test if Shape is grouped
            local_ReadyState1 = My.Component.PreTest.IsFormGrouped(Me.Resources, Me.workingPresentation, 1, Me.returnTriangle)
            If local_ReadyState1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return local_ReadyState1
            End If

            'Test Title textbox
            returnAreaTitle = shapeTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Me.Resources.GetStringValue("Var_TagTitle"), True)
            'test if Shape is deleted
            local_ReadyState1 = My.Component.PreTest.IsFormDeleted(Me.Resources, Me.workingPresentation, 1, Me.returnAreaTitle, Nothing)
            If (local_ReadyState1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return local_ReadyState1
            End If
            'test if Shape is copied on the slide selected
            local_ReadyState1 = My.Component.PreTest.IsFormCopied(Me.Resources, Me.workingPresentation, 1, Me.Resources.GetStringValue("Var_TagTitle"))
            If (local_ReadyState1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return local_ReadyState1
            End If

            ' Reached only when both shapes passed their checks: the triangle its deleted, copied
            ' and grouped checks, and the title its deleted and copied checks, with no
            ' IsFormGrouped call for the title.
            local_ReadyState1 = My.Component.PreTest.FinalTasks(Me.Resources)
            If (local_ReadyState1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return local_ReadyState1
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim local_Exception As New TelbeFen.Common.Exceptions.WindowsApplicationException(
               "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            local_Exception.ErrorNumber = enuExceptionNumber.AU2x8317_pretest_error
            Trace.TraceError("Error : " & local_Exception.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw local_Exception
        Finally
            typeShape = Nothing
        End Try

        'On sort de la méthode
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Test les différentes réponses de l'apprenant
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' Test reads returnTriangle and returnAreaTitle set by PreTest and the baseline fields set
        ' by InitComplete. Both phases must have run on this instance before Test.
        Dim indexTriangle As Integer = 0
        Dim indexTextTitle As Integer = 0

        'On rentre dans la méthode
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is replaced with a new object on each call, so no score or message from an
        ' earlier attempt carries over.
        result = New Interfaces.AssignedUnit.Result

        'Traitement de la réponse
        Try

            indexTriangle = returnTriangle.ShapeIndex
            indexTextTitle = returnAreaTitle.ShapeIndex
            ' The checks are ordered and the first match decides. A moved or resized triangle
            ' gives Html_Response_A; otherwise a moved or resized title gives Html_Response_B;
            ' otherwise a title index below the triangle's gives Html_Response_SRF; otherwise the
            ' score is 100. Comparisons use exact Single equality: a triangle recorded at Left 120
            ' and now at 120.5 gives A even if nothing else changed.
            If workingPresentation.Slides(1).Shapes(indexTriangle).Left <> initTriangleLeft _
                Or workingPresentation.Slides(1).Shapes(indexTriangle).Top <> initTriangleTop _
                Or workingPresentation.Slides(1).Shapes(indexTriangle).Width <> initTriangleWidth _
                Or workingPresentation.Slides(1).Shapes(indexTriangle).Height <> initTriangleHeight Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A wrong answer still returns an Ok ready state, because the state only reports
                ' that the test ran. The outcome lives in result.Score and result.Message.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf workingPresentation.Slides(1).Shapes(indexTextTitle).Left <> initTitleLeft Or workingPresentation.Slides(1).Shapes(indexTextTitle).Top <> initTitleTop Or workingPresentation.Slides(1).Shapes(indexTextTitle).Width <> initTitleWidth Or workingPresentation.Slides(1).Shapes(indexTextTitle).Height <> initTitleHeight Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf indexTextTitle < indexTriangle Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Only this success path falls through the Try block to the trace marked Ok and
                ' the final return.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

            'Limits tests for capturing exceptions
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim local_Exception As New TelbeFen.Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            local_Exception.ErrorNumber = enuExceptionNumber.AU2x8317_test_error
            Trace.TraceError("Error : " & local_Exception.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw local_Exception
        Finally

        End Try

        'On sort de la méthode
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Détermine si l'u.a. a été réussie
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        'On rentre dans la méthode
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Verify Application Testcomplete runs only once for Training Module
            Dim local_readystate1 As AssignedUnit.ReadyState
            ' CommonTasks decides whether the full completion work runs here or only the reduced
            ' branch below.
            local_readystate1 = My.Component.TestComplete.CommonTasks(Me.Resources)
            If (local_readystate1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' EnuReadyState.None still closes working files and restores application parameters
                ' before returning. Any other non-Ok state only restores parameters and returns
                ' without closing files.
                If (local_readystate1.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then
                    'Close all working files in the application folders
                    Dim locall_readystate2 As AssignedUnit.ReadyState
                    ' Uses the same working folder as Init, Paths(Resources), together with the
                    ' template folder. If closing fails, RestoreParamApplication is still called,
                    ' and the closing failure is returned instead of the None state.
                    locall_readystate2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If locall_readystate2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.savedUserParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return locall_readystate2
                    End If
                End If

                'Restore application params
                My.Component.TestComplete.RestoreParamApplication(Me.savedUserParameters)

                'EnuReadyState.None is for a Training Module that needs to be testcompleted only once 
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Returns the CommonTasks state itself. In this branch the presentation-parameter
                ' restore, CloseWorkingFile, CloseOtherFiles, the application quit and FinalTasks
                ' are all skipped.
                Return local_readystate1
            End If

            'Restore presentation params
            My.Component.TestComplete.RestoreParamPresentation(Me.savedUserParameters)
            'close presentation
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Close all files except those of the PreTest
            local_readystate1 = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A failure here returns before RestoreParamApplication and before the folder-wide
            ' close.
            If local_readystate1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return local_readystate1
            End If

            'Restore app param
            My.Component.TestComplete.RestoreParamApplication(Me.savedUserParameters)

            'Close all files in the application folders
            local_readystate1 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' Closes every file in the working and template folders after the application
            ' parameters have been restored. A failure returns before the application quit and
            ' FinalTasks.
            If local_readystate1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return local_readystate1
            End If

            'Quit App if not already
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Do final TestComplete tasks
            local_readystate1 = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If (local_readystate1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return local_readystate1
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim local_Exception As New TelbeFen.Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            local_Exception.ErrorNumber = enuExceptionNumber.AU2x8317_testcomplete_error
            Trace.TraceError("Error : " & local_Exception.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw local_Exception
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workingPresentation = Nothing
        shapeTag = Nothing             'Nettoyage successif des objets.
        Me.returnTriangle = Nothing
        Me.returnAreaTitle = Nothing

        'On sort de la méthode
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function
#End Region

#Region "Properties"

    ''' <summary>
    ''' Error numbers set on the wrapping exceptions, one per lifecycle phase. The values are
    ''' consecutive in phase order from PreInit to TestComplete, so the number alone tells which
    ''' phase raised the error.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x8317_preinit_error = 74531785
        AU2x8317_init_error = 74531786
        AU2x8317_initcomplete_error = 74531787
        AU2x8317_pretest_error = 74531788
        AU2x8317_test_error = 74531789
        AU2x8317_testcomplete_error = 74531790
    End Enum

#End Region

End Class
