' Grades a PowerPoint exercise through the phases PreInit, Init, InitComplete, PreTest, Test and
' TestComplete. The phases must run in that order because each reads fields that an earlier phase
' fills. Init copies a source file into the working folder and opens the copy. InitComplete tags
' the shapes on slide 3 and saves, and PreTest checks that slide, its layout and two tagged
' shapes. Test then scores the title and body text, and TestComplete restores settings and closes
' files. In every phase a non-Ok ReadyState from a helper is returned at once, a
' WindowsApplicationException is rethrown unchanged, and any other exception is wrapped with that
' phase's error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports PPT = Microsoft.Office.Interop.PowerPoint
Imports System.Diagnostics
Imports System.Windows.Automation

''' <summary>
''' Assigned unit whose grading covers slide 3 of the copied presentation. That slide index is
''' repeated in InitComplete, PreTest and Test, so moving the exercise to another slide means
''' changing every one of those calls together.
''' </summary>
Friend Class AU2x6109
    Inherits Components.Office.V2013.Powerpoint.AssignedUnits.AssignedUnitModel

#Region "Declaration"

    ''' <summary>
    ''' Each phase's catch block stamps one of these values on the wrapped exception. This lets a
    ''' logged error show which phase failed. The values are consecutive, so a new entry should take
    ''' the next free value rather than reuse one.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6109_PreInit_Error = &H1573525                'Error Number = 22492453
        AU2x6109_Init_Error = &H1573526                    'Error Number = 22492454
        AU2x6109_InitComplete_Error = &H1573527            'Error Number = 22492455
        AU2x6109_PreTest_Error = &H1573528                    'Error Number = 22492456
        AU2x6109_Test_Error = &H1573529                    'Error Number = 22492457
        AU2x6109_TestComplete_Error = &H157352A            'Error Number = 22492458
        AU2x6109_CountPar_Error = &H157352B                'Error Number = 22492459

    End Enum

    ''' <summary>
    ''' Filled by PreInit from the application's current settings. Init passes it to
    ''' SaveParamPresentation and FinalTasks, and TestComplete uses it to restore both the
    ''' presentation and the application settings.
    ''' </summary>
    Private userParameters As Components.Office.V2013.Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Filled by the first TagShapeOk call in PreTest and read by Test for the title shape's index.
    ''' It is cleared in TestComplete's Finally block, so Test cannot run again without another
    ''' PreTest.
    ''' </summary>
    Private shapeState1 As Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tag.ShapeState
    Private shapeState2 As Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tag.ShapeState
    ''' <summary>
    ''' Set by Init when the working copy opens and read by InitComplete, PreTest and Test. It stays
    ''' Nothing if Open returns nothing, and TestComplete's Finally block clears it.
    ''' </summary>
    Private presentation As PPT.Presentation = Nothing
#End Region
#Region " Overrides (class AssignedUnit) "


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base property so callers get the component-specific Paths type. CType throws
    ''' InvalidCastException if pioPaths holds some other type.
    ''' </summary>
    Protected Shadows Property Paths() As Components.Office.V2013.Powerpoint.Component.Paths
        Get
            Return CType(Me.pioPaths, Components.Office.V2013.Powerpoint.Component.Paths)
        End Get
        Set(ByVal Value As Components.Office.V2013.Powerpoint.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

    Public Overloads Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            ' Each check returns its own non-Ok state before anything else runs. A missing
            ' application therefore stops PreInit before the dialog-box check, the common tasks or
            ' the parameter save.
            Dim rsIsApplicationInstalled As Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If rsIsApplicationInstalled.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return rsIsApplicationInstalled
            End If

            Dim rsIsDialogBoxClosed As Base.AssignedUnit.ReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If rsIsDialogBoxClosed.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return rsIsDialogBoxClosed
            End If

            'récupère les chemins GSU et eléments propres à l'UM

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            'tâches spécifiques à l'UA
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            'Tâches qui se déroulent à l'issue de la méthode PreInit
            Dim rsFinalTasks As Base.AssignedUnit.ReadyState = My.Component.PreInit.FinalTasks(Me.Resources)
            If rsFinalTasks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return rsFinalTasks
            End If

        Catch wex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' A WindowsApplicationException thrown by a helper already carries its own number.
            ' Rethrowing with Throw keeps that number and the stack trace, instead of wrapping it
            ' in a PreInit error.
            Throw

        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU2x6109_PreInit_Error

            Trace.TraceError("Error : " & we.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw we

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' The base PreInit runs only after every check here has returned Ok.
        Return MyBase.PreInit()
    End Function

    Public Overloads Overrides Function Init() As Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim fiInfos As Base.Component.FileInfos
        Dim foInfos As Base.Component.FolderInfos
        Try
            ' The folder and file descriptions below are built only after the common tasks
            ' succeed. A non-Ok result leaves the working folder untouched.
            Dim rsCommonTasks As Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If rsCommonTasks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "Init")
                Return rsCommonTasks
            End If

            foInfos = New Base.Component.FolderInfos

            foInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The destination is the indexer Paths(Resources), which is the same folder
            ' TestComplete later passes to CloseAllFilesInJalralorFolders.
            foInfos.DestinationFolder = Me.Paths(Me.Resources)

            fiInfos = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            foInfos.FileInfosList.Add(fiInfos)
            Base.Component.FileSystem.FileCopy(foInfos, False)

            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copied file, not the source, with ReadOnly and Untitled false and a
            ' visible window. The presentation can then be edited and saved under its own name.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            If Not presentation Is Nothing Then
                ' The window is maximized only when Open returned a presentation. A Nothing result
                ' is not reported here and is left for PreTest's GetPresentation check.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PPT.PpWindowState.ppWindowMaximized
            End If
            My.Component.Init.SaveParamPresentation(Me.userParameters)

            ' FinalTasks returns no state, so Init always ends with the base Init unless an
            ' exception is thrown.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)

        Catch wex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU2x6109_Init_Error
            Trace.TraceError("Error : " & we.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw we

        Finally
            ' The locals are cleared on every exit path, including the early return and both catch
            ' branches.
            foInfos = Nothing
            fiInfos = Nothing

        End Try
        Tracehelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overloads Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try
            My.Component.InitComplete.CommonTasks(presentation)
            ' Tags shapes on slide 3 of whichever presentation is active. This relies on the
            ' working copy having been activated and opened by Init just before.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 3, False)
            My.Component.InitComplete.ActiveSlide(PPT.PpViewType.ppViewNormal, 3, True)
            ' Saves through the ribbon's FileSave command after the tagging and slide selection.
            ' The tagged state is saved to the working copy before the test phases begin.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Tâches qui se déroulent à l'issue de la méthode InitComplete
            Dim rsFinalTasks As Base.AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If rsFinalTasks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return rsFinalTasks
            End If

        Catch wex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU2x6109_InitComplete_Error
            Trace.TraceError("Error : " & we.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw we

        End Try
        Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overloads Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try

            'Vérifications communes :
            Dim rsCommonTasks As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If rsCommonTasks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsCommonTasks
            End If
            ' The application is activated only after the common checks pass, so the presentation
            ' checks that follow act on the foreground application.
            My.Component.ApplicationManager.Activate(False)
            'Teste la présence de l'objet Presentation
            Dim rsGetPresentation As Base.AssignedUnit.ReadyState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If rsGetPresentation.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsGetPresentation
            End If

            'Tests spécifiques à l'UA:
            'Vérifie si la présentation est active
            Dim rsPresActive As Base.AssignedUnit.ReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If rsPresActive.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsPresActive
            End If

            Dim rsTagOk As Base.AssignedUnit.ReadyState = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
            If rsTagOk.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsTagOk
            End If

            Dim rsSlidesOk As Base.AssignedUnit.ReadyState = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 3)
            If rsSlidesOk.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsSlidesOk
            End If

            Dim rsSlideLayoutOk As Base.AssignedUnit.ReadyState
            ' Slide 3 must use the object layout. Without it, the two placeholders that Test reads
            ' as title and body are not guaranteed to be there.
            rsSlideLayoutOk = My.Component.PreTest.SlideLayoutOk(Me.Resources, Me.presentation, 3, PPT.PpSlideLayout.ppLayoutObject)
            If rsSlideLayoutOk.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsSlideLayoutOk
            End If

            ' The shape tagged JALRALOR1 is graded as the title and JALRALOR2 as the body.
            ' Nothing else in this class assigns shapeState1 or shapeState2, so Test depends
            ' on these calls.
            Dim rsTagShapeOk As Base.AssignedUnit.ReadyState = My.Component.PreTest.TagShapeOk(Me.Resources, Me.presentation, 3, "JALRALOR1", shapeState1, False)
            If rsTagShapeOk.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsTagShapeOk
            End If

            rsTagShapeOk = My.Component.PreTest.TagShapeOk(Me.Resources, Me.presentation, 3, "JALRALOR2", shapeState2, False)
            If rsTagShapeOk.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsTagShapeOk
            End If

            Dim rsFinalTasks As Base.AssignedUnit.ReadyState = My.Component.PreTest.FinalTasks(Me.Resources)
            If rsFinalTasks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsFinalTasks
            End If

        Catch wex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU2x6109_PreTest_Error
            Trace.TraceError("Error : " & we.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw we

        End Try
        Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
        ' The base PreTest runs only when all of the checks above returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Each grading failure sets Score to 0 and a resource message but still returns an Ok
    ''' ReadyState. The ReadyState only says that grading ran, while the grade itself travels in
    ''' result. Checks run from title to body, and the first one that fails decides the message.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim handleTitle As Integer = 0
        Dim titleText As String = ""
        Dim textframe As PPT.TextFrame = Nothing

        Dim iCountPar As Integer = 0
        Dim separator As New List(Of String)

        Tracehelp.DebutTrace(Me.GetType().ToString, "Test")

        ' A fresh Result is assigned before any check, so the caller never sees a result left over
        ' from an earlier run.
        result = New Plugin.Interfaces.AssignedUnit.Result()

        Try

            handleTitle = shapeState1.ShapeIndex
            titleText = presentation.Slides(3).Shapes(handleTitle).TextFrame.TextRange.Text
            ' The empty test must come before the Substring checks. Substring(0, 1) on an empty
            ' string throws, and that exception would be reported as a Test error instead of
            ' response A.
            If titleText = "" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf (titleText.Substring(0, 1) = " " Or titleText.Substring(0, 1) = vbTab Or titleText.Substring(Len(titleText) - 1, 1) = " " Or titleText.Substring(Len(titleText) - 1, 1) = vbTab) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf presentation.Slides(3).Shapes(handleTitle).TextFrame.TextRange.Lines(-1, -1).Count > 1 Or titleText.Substring(Len(titleText) - 1, 1) = ChrW(11) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The same variable now holds the body shape's index, taken from shapeState2.
            handleTitle = shapeState2.ShapeIndex
            textframe = presentation.Slides(3).Shapes(handleTitle).TextFrame

            ' HasText is a tri-state, so it is compared with msoFalse instead of being treated as
            ' a Boolean.
            If textframe.HasText = MsoTriState.msoFalse Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            iCountPar = CountPar(textframe)

            ' The body must hold exactly two paragraphs, and response E shows the count found by
            ' replacing "#1". With three paragraphs the message shows 3.
            If iCountPar <> 2 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E").Replace("#1", iCountPar.ToString)
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf (textframe.TextRange.Paragraphs(1, -1).Text = vbCr Or textframe.TextRange.Paragraphs(2, -1).Text = "") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_F")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else

                ' The same four positions are checked for each separator, so supporting another
                ' blank character only means adding it to this list.
                separator.Add(" ")
                separator.Add(vbTab)

                For Each oneSeparator As String In separator
                    ' Paragraph 1 still ends in its carriage return, so its last visible character
                    ' sits at Len - 2. Paragraph 2 is the last paragraph and has no trailing mark,
                    ' so its last character is at Len - 1. For "Point " followed by vbCr, the
                    ' character at Len - 2 is a space, which gives response G.
                    If (textframe.TextRange.Paragraphs(1, -1).Text.Substring(0, 1) = oneSeparator Or textframe.TextRange.Paragraphs(1, -1).Text.Substring(Len(textframe.TextRange.Paragraphs(1, -1).Text) - 2, 1) = oneSeparator Or textframe.TextRange.Paragraphs(2, -1).Text.Substring(0, 1) = oneSeparator Or textframe.TextRange.Paragraphs(2, -1).Text.Substring(Len(textframe.TextRange.Paragraphs(2, -1).Text) - 1, 1) = oneSeparator) Then
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_G")
                        Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_G")
                        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Next


                ' The first paragraph must be at indent level 1 and the second at level 2, making
                ' the second a sub-point of the first.
                If textframe.TextRange.Paragraphs(1, -1).IndentLevel <> 1 Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_H")
                    Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_H")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                ElseIf textframe.TextRange.Paragraphs(2, -1).IndentLevel <> 2 Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_I")
                    Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_I")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            End If

            ' Full marks are reached only after every title and body check above has passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone


        Catch wex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU2x6109_Test_Error
            Trace.TraceError("Error : " & we.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw we

        Finally
            ' The Finally block clears the locals on every exit, including each early grading
            ' return.
            textframe = Nothing
            separator = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overloads Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try

            'Vérifications communes :
            Dim renStatus As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' When CommonTasks is not Ok, only a Failed state closes the files in the Jalralor
            ' folders first. Any non-Ok state then restores the application settings and
            ' returns, without restoring the presentation settings.
            If renStatus.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' The folder close is attempted only when CommonTasks returned None. If that close
                ' fails, its own state is returned in place of renStatus, after the application
                ' settings are restored.
                If renStatus.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim rsCheck As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If rsCheck.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return rsCheck
                    End If
                End If

                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return renStatus
            End If
            'Tâches de restauration qui se déroulent à l'issue de la méthode TestComplete
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            Dim rsCloseOtherFiles As Base.AssignedUnit.ReadyState

            'On ferme tous les fichiers non enregistrés ouverts par l'UA avant d'ouvrir les ressources et manuel
            rsCloseOtherFiles = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            ' A failure to close the other files returns at this point, before the application
            ' settings are restored below.
            If rsCloseOtherFiles.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rsCloseOtherFiles

            End If

            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            'On ferme tous les fichiers en enregistrant ceux qui ont été modifiés
            'cette action est nécessaire avant d'importer toutes modifications apportées par le médiaplan
            rsCloseOtherFiles = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If rsCloseOtherFiles.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rsCloseOtherFiles
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            renStatus = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If renStatus.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return renStatus
            End If

        Catch wex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU2x6109_TestComplete_Error
            Trace.TraceError("Error : " & we.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw we

        Finally
            ' Clearing these on every exit means a new attempt must go through Init and PreTest
            ' again before Test can read them.
            presentation = Nothing
            shapeState1 = Nothing
            shapeState2 = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region
#Region " Private Methods (class AssignedUnit) "

    ''' <summary>
    ''' Counts the paragraphs in the body text frame. When the last paragraph still ends in vbCr,
    ''' the text after that carriage return is counted as one more, empty paragraph. For example, if
    ''' Paragraphs reports 2 and the second is "Point" plus vbCr, the result is 3.
    ''' </summary>
    Private Function CountPar(ByVal textframe As PPT.TextFrame) As Integer
        Tracehelp.DebutTrace(Me.GetType().ToString, "CountPar")

        Try

            Dim iCountPar As Integer
            iCountPar = textframe.TextRange.Paragraphs(-1, -1).Count

            ' This reads the last character of the last paragraph, so the text must not be empty.
            ' Test only calls this method after HasText has been checked.
            If textframe.TextRange.Paragraphs(iCountPar, -1).Text.Substring(Len(textframe.TextRange.Paragraphs(iCountPar, -1).Text) - 1, 1) = vbCr Then
                iCountPar += 1
            End If

            ' The trace records the literal text "iCountPar", not the computed count.
            Tracehelp.FinTrace(Me.GetType().ToString, "CountPar", "iCountPar")
            Return iCountPar


        Catch wex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "CountPar")
            Throw


        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CountPar du point : " & Me.GetType().ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU2x6109_CountPar_Error
            Trace.TraceError("Error : " & we.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "CountPar")
            Throw we

        End Try
    End Function

#End Region

End Class
