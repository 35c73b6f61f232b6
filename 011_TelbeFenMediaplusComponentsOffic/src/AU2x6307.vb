' Drives one graded PowerPoint exercise through the framework's phases. It starts PowerPoint and
' saves the user's application settings, then copies a source file into the working folder and
' opens it. Next it tags the shapes on slide 1 and records the tagged triangle's first adjustment
' value, and Test then checks the shape's type, size, position, rotation and changed adjustment.
' State passes between phases through fields: userParameters runs from PreInit to TestComplete,
' presentation from Init onward, and returnShape and adjustment from InitComplete and PreTest into
' Test. The phase methods other than Test stop at the first checked ReadyState that is not Ok. Any
' non-framework exception is rewrapped with the phase's own error number.
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.StepType
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tag
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Microsoft.Office.Core
Imports Microsoft.Office.Core.MsoAutoShapeType
Imports Microsoft.Office.Core.MsoShapeType
Imports Microsoft.Office.Interop

''' <summary>
''' Overrides each phase of AssignedUnitModel with the steps of this exercise; the fields below
''' carry data from one phase to the next.
''' </summary>
Friend Class AU2x6307
    Inherits AssignedUnitModel

#Region " variables "
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, passed to SaveParamPresentation and FinalTasks in
    ''' Init, and read back by the Restore calls in TestComplete.
    ''' </summary>
    Private userParameters As AssignedUnits.Tools.UserParameters

    ''' <summary>
    ''' First adjustment value of the tagged triangle as recorded during InitComplete; Test fails
    ''' with Html_Response_E when the current value is exactly equal to it.
    ''' </summary>
    Private adjustment As Double
    ''' <summary>
    ''' Result of CheckPresentationShape for slide 1: ShapeIndex locates the triangle in the Shapes
    ''' collection and LessShape is read by IsFormDeleted307. Set in InitComplete, set again in
    ''' PreTest, read by Test.
    ''' </summary>
    Private returnShape As AssignedUnits.Tools.Tag.ShapeState
    ''' <summary>
    ''' Used by InitComplete and PreTest; TestComplete sets it to Nothing and no code recreates it.
    ''' </summary>
    Private tag As New Tag     ' Crée l'objet Tag
    ''' <summary>
    ''' Working presentation opened in Init; InitComplete, PreTest, Test and IsFormDeleted307 read
    ''' slide 1 through it.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
#End Region

#Region " ENUM "
    ''' <summary>
    ''' One distinct error number per method, stored on the wrapping WindowsApplicationException so
    ''' a logged error shows which method failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6307_PreInit_Error = 22492692
        AU2x6307_Init_Error = 22492693
        AU2x6307_InitComplete_Error = 22492694
        AU2x6307_PreTest_Error = 22492695
        AU2x6307_Test_Error = 22492696
        AU2x6307_TestComplete_Error = 22492697
        AU2x6307_IsFormDeleted307_Error = 22492698
    End Enum
#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the inherited pioPaths; DirectCast throws InvalidCastException if pioPaths
    ''' holds an object that is not a Component.Paths, while Nothing comes back as Nothing.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Méthodes "
    ''' <summary>
    ''' Checks the required application and that no dialog box is open, starts the application,
    ''' saves its settings, then runs FinalTasks. Each checked step returns its ReadyState as soon
    ''' as it is not Ok, so later steps do not run.
    ''' </summary>
    Public Overloads Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        ' DebutTrace sits outside the Try, and every return or throw below calls FinTrace with the
        ' same method name so the begin and end traces stay paired.
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' Vérification simple de la présence du logiciel nécessaire à l'AU
            Dim nReadyState As Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If nReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return nReadyState
            End If

            ' Vérification de la présence d'une boite de dialogue
            nReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If nReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return nReadyState
            End If

            'Ouverture de l'application
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            'Sauvegarde les parametres de l'application
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            'Closes the AU in a clean way, and end the PreInit phase
            nReadyState = My.Component.PreInit.FinalTasks(Me.Resources)
            ' userParameters has already been assigned at this point, so it holds the saved
            ' settings even when FinalTasks stops the phase.
            If nReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return nReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException from a helper already carries its own message and
            ' error number, so it is rethrown unchanged; only other exceptions are wrapped below.
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception becomes the inner exception and the PreInit number is set
            ' before logging, so exceptions leaving the Try block are always
            ' WindowsApplicationException.
            Dim ueException As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ueException.ErrorNumber = enuExceptionNumber.AU2x6307_PreInit_Error
            Diagnostics.Trace.TraceError("Error : " & ueException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ueException
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only after all three checked steps returned Ok.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Runs the common Init tasks, copies the file named by File_SourceName_1 into the destination
    ''' folder under the name File_DestinationName_1, opens that copy and keeps it in presentation
    ''' for the later phases.
    ''' </summary>
    Public Overloads Overrides Function Init() As Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfos As Base.Component.FileInfos
        Dim folderInfos As Base.Component.FolderInfos
        Try

            'Tasks common to all AUs and possibly dependant of each AU
            Dim nReadyState As Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If nReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return nReadyState
            End If
            'Copy files from Templates folder to Jalralor folder
            folderInfos = New Base.Component.FolderInfos
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The destination folder is resolved from the resources through the indexed Paths
            ' object; TestComplete passes the same Paths(Resources) when closing files in that
            ' folder.
            folderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' One FileInfos entry pairs the source and destination names read from resources; only
            ' this one file is queued for the copy.
            fileInfos = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)

            ' The copy has to complete before the Open below, which loads the file by its
            ' destination name through WorkingFile.
            Base.Component.FileSystem.FileCopy(folderInfos, False)

            'active l'application
            My.Component.ApplicationManager.Application.Activate()

            'ouvre le fichier de travail
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), )

            ' Cette ligne de code permet de rester en vue normal de Powerpoint.
            If Not presentation Is Nothing Then
                ' Only done when Open returned a presentation; the application's active window is
                ' set to maximized.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Save the params of this file before starting the Au
            My.Component.Init.SaveParamPresentation(userParameters)

            'Closes the AU in a clean way, and end the Init phase
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim ueException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ueException.ErrorNumber = enuExceptionNumber.AU2x6307_Init_Error
            Diagnostics.Trace.TraceError("Error : " & ueException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ueException
        Finally
            folderInfos = Nothing
            fileInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        ' Init checks only the CommonTasks result, so any run of the later steps that does not
        ' throw ends here.
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Activates slide 1 in normal view, tags its shapes, finds the triangle by the Var_TagTriangle
    ''' tag, records its first adjustment and saves the file. Test compares against this recorded
    ''' value, so this phase has to run before the user edits the slide.
    ''' </summary>
    Public Overloads Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Tasks common to all AUs and possibly dependant of each AU
            My.Component.InitComplete.CommonTasks(presentation)

            ' Activate a slide into the application
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            'Checks and tag the shape 
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)
            ' Finds the shape on slide 1 carrying the tag named by Var_TagTriangle; its ShapeIndex
            ' is used on the next line.
            returnShape = tag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Me.Resources.GetStringValue("Var_TagTriangle"), False)

            ' Adjustments is 1-based in the PowerPoint object model, so this reads the first
            ' adjustment. Example: 0.5 here and still 0.5 in Test gives Html_Response_E.
            adjustment = My.Component.ApplicationManager.Application.ActivePresentation.Slides(1).Shapes(returnShape.ShapeIndex).Adjustments(1)

            ' Runs PowerPoint's built-in FileSave command so the tagging just done is stored in
            ' the working file.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Closes the AU in a clean way, and end the InitComplete phase
            Dim nReadyState As Base.AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            ' The adjustment capture and the save have already happened when FinalTasks is
            ' checked, so a non-Ok return here leaves them in place.
            If nReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return nReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim ueException As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ueException.ErrorNumber = enuExceptionNumber.AU2x6307_InitComplete_Error
            Diagnostics.Trace.TraceError("Error : " & ueException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ueException
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Validates the working file before grading: common tasks, presentation retrieved and active,
    ''' tags present, slides, then the triangle's presence, name and grouping, then FinalTasks. The
    ''' first non-Ok ReadyState is returned as is.
    ''' </summary>
    Public Overloads Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'Tasks common to all AUs and possibly dependant of each AU
            Dim nReadyState As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If nReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return nReadyState
            End If

            'active l'application
            My.Component.ApplicationManager.Activate(False)

            'Gets the working file and open it. Uses the OOM objects
            nReadyState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            ' If GetPresentation is not Ok, none of the later checks that read presentation run.
            If nReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return nReadyState
            End If

            'Checks if the presentation is active
            nReadyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If nReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return nReadyState
            End If

            'Checks if there are tagged shapes
            nReadyState = My.Component.PreTest.TagOk(Resources, presentation)
            If nReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return nReadyState
            End If

            nReadyState = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 4)

            If nReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return nReadyState
            End If

            ' Looks the triangle up again by tag, so Test uses the index from the file as the user
            ' left it rather than the one found in InitComplete.
            returnShape = tag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Me.Resources.GetStringValue("Var_TagTriangle"), True)

            ' Dans ce premier retour, on vérifie si l'élément recherché est supprimé du diaporama
            nReadyState = IsFormDeleted307(Resources, presentation, 1, returnShape, Me.Resources.GetStringValue("Var_NameShape"))

            If nReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return nReadyState
            End If

            'Checks if the shape is well grouped
            nReadyState = My.Component.PreTest.IsFormGrouped(Me.Resources, presentation, 1, returnShape)
            If nReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return nReadyState
            End If

            'Makes final tasks before the Au is ready to be tested
            nReadyState = My.Component.PreTest.FinalTasks(Me.Resources)
            If nReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return nReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException thrown inside IsFormDeleted307 passes through here
            ' unchanged, so it keeps the IsFormDeleted307 error number rather than the PreTest
            ' one.
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim ueException As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ueException.ErrorNumber = enuExceptionNumber.AU2x6307_PreTest_Error
            Diagnostics.Trace.TraceError("Error : " & ueException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ueException
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when all eight checks above returned Ok.
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Grades the triangle on slide 1 with checks in a fixed order: type, size, position, rotation,
    ''' adjustment. The first failing check sets Score 0 and its message and returns; a wrong answer
    ''' is a graded result, not an error, so the ReadyState is still Ok.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        Dim shapeIndex As Integer = 0

        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A fresh Result replaces whatever the caller passed ByRef, so no score from an earlier
        ' call survives.
        result = New Interfaces.AssignedUnit.Result

        Try

            ' Rechercher l'index de la forme pour le slide 1
            shapeIndex = returnShape.ShapeIndex

            ' Teste le type de la forme pour le slide 1
            If presentation.Slides(1).Shapes(shapeIndex).Type <> Microsoft.Office.Core.MsoShapeType.msoAutoShape OrElse presentation.Slides(1).Shapes(shapeIndex).AutoShapeType <> MsoAutoShapeType.msoShapeIsoscelesTriangle Then
                ' OrElse means AutoShapeType is read only for autoshapes. Example: a rectangle
                ' autoshape or a picture both get Html_Response_D here, before size is checked.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Width and height are rounded to three decimals and compared exactly: 170.0794 rounds
            ' to 170.079 and passes, 170.0796 rounds to 170.08 and fails. Or evaluates both sides,
            ' so Height is read even when Width already fails.
            If Math.Round(presentation.Slides(1).Shapes(shapeIndex).Width, 3) <> 170.079 Or Math.Round(presentation.Slides(1).Shapes(shapeIndex).Height, 3) <> 170.079 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Same three-decimal rounding for Top against 56.693 and Left against 737.008; a
            ' correctly sized shape moved enough to change the third decimal fails here with
            ' Html_Response_B.
            If Math.Round(presentation.Slides(1).Shapes(shapeIndex).Top, 3) <> 56.693 Or Math.Round(presentation.Slides(1).Shapes(shapeIndex).Left, 3) <> 737.008 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Rotation is compared exactly, so any nonzero angle, even 0.1, gives Html_Response_C.
            If presentation.Slides(1).Shapes(shapeIndex).Rotation <> 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Exact Double equality with the value recorded in InitComplete: only an unchanged
            ' adjustment fails. Example: recorded 0.5, current 0.5 gives Html_Response_E; current
            ' 0.25 passes.
            If presentation.Slides(1).Shapes(shapeIndex).Adjustments(1) = adjustment Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only after all five checks passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ueException As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ueException.ErrorNumber = enuExceptionNumber.AU2x6307_Test_Error
            Diagnostics.Trace.TraceError("Error : " & ueException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ueException
        Finally
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Restores settings and closes files after grading. On the Ok path the order is presentation
    ''' settings, working file, other files, application settings, files in the Jalralor folders,
    ''' hidden-presentation quit, then FinalTasks.
    ''' </summary>
    Public Overloads Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim nReadyState As Base.AssignedUnit.ReadyState

            'Tasks common to all AUs and possibly dependant of each AU
            nReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' On any non-Ok result, only the application settings are restored, not the
            ' presentation settings. On None, files are closed first. If that close fails, the
            ' application settings are restored and its state is returned.
            If nReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If nReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Stop and close all files in the Jalralor Folders, in the PowerPoint application
                    Dim nReadyState2 As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If nReadyState2.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return nReadyState2
                    End If
                End If

                'This task is performed when the validation phase is stopped, or when canceled before the course
                'Restore the params of this file 
                My.Component.TestComplete.RestoreParamApplication(userParameters)

                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return nReadyState
            End If

            'Restore the params of this file 
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            'Close the working file
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Close all other file if is a file that was load 
            nReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Returning here skips RestoreParamApplication below, so on this path application
            ' settings are restored only after the earlier closes succeed.
            If nReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return nReadyState
            End If

            'Restore the params of the application 
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            'Stop and close all files in the Jalralor Folders, in the PowerPoint application
            nReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' Paths(Resources) is the destination folder Init copied the working file into.
            If nReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return nReadyState
            End If

            'Quits PPT for a hidden presentation
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Closes the AU in a clean way, and end the TestComplete phase
            nReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If nReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return nReadyState
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ueException As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ueException.ErrorNumber = enuExceptionNumber.AU2x6307_TestComplete_Error
            Diagnostics.Trace.TraceError("Error : " & ueException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ueException
        Finally
            ' Runs on every exit, including early returns and exceptions; afterwards InitComplete
            ' and PreTest would call CheckPresentationShape on a Nothing tag, so another run needs
            ' a new instance.
            presentation = Nothing
            returnShape = Nothing
            tag = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every checked close and FinalTasks returned Ok.
        Return MyBase.TestComplete

    End Function

    ''' <summary>
    ''' Works only on its parameters, which shadow the fields of the same names. Returns
    ''' ShowDialogAndStartAgain with a warning when the tagged shape is reported missing, or when it
    ''' is an isosceles triangle whose name differs from nameShape; otherwise Ok.
    ''' </summary>
    Private Function IsFormDeleted307(ByVal resources As Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal numSlide As Integer, ByVal returnShape As Tag.ShapeState, ByVal nameShape As String) As Base.AssignedUnit.ReadyState

        ' Filled before the checks so both non-Ok returns carry the same warning:
        ' General_Message_D, the warning title, an OK button and the warning icon.
        Dim messageBoxAction As New MessageBoxContent

        Tracehelp.DebutTrace(Me.GetType.ToString, "IsFormDeleted307")

        Try

            ' Initialise un message à l'utilisation pour la structure "MessageBoxContent"
            With messageBoxAction

                .Message = resources.GetStringValue("General_Message_D")
                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Warning

            End With

            ' Si une forme a été supprimée dans la slide, alors la récursivité est appliquée
            If returnShape.LessShape Then
                ' LessShape is tested first, so a missing shape returns before ShapeIndex is used
                ' in the Shapes lookup below.
                Tracehelp.FinTrace(Me.GetType.ToString, "IsFormDeleted307", "ShowDialogAndStartAgain")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxAction)
            End If

            ' Vérifie si le shape est bien le bon nommé et de type de Forme Automatique.
            If presentation.Slides(numSlide).Shapes(returnShape.ShapeIndex).Name.ToLower <> nameShape.ToLower And presentation.Slides(numSlide).Shapes(returnShape.ShapeIndex).AutoShapeType = msoShapeIsoscelesTriangle Then
                Tracehelp.FinTrace(Me.GetType.ToString, "IsFormDeleted307", "ShowDialogAndStartAgain")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxAction)
            End If

            Tracehelp.FinTrace(Me.GetType.ToString, "IsFormDeleted307", "Ok")
            Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "IsFormDeleted307")
            Throw
        Catch ex As Exception
            ' Unlike the phase methods, this message names the IsFormDeleted function rather than
            ' the class.
            Dim ueException As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsFormDeleted", ex)
            ueException.ErrorNumber = enuExceptionNumber.AU2x6307_IsFormDeleted307_Error
            Diagnostics.Trace.TraceError("Error : " & ueException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "IsFormDeleted307")
            Throw ueException
        End Try
    End Function

#End Region

End Class
