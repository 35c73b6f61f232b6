' Drives one graded PowerPoint exercise through the host's lifecycle: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. Init copies a source presentation into the working folder and
' opens it. InitComplete finds three tagged rectangles on slide 1 and records their left positions
' and the top of the second one as a baseline. PreTest re-finds the squares and checks they still
' exist and are not grouped. Test grades them against the baseline, and TestComplete restores the
' saved settings and closes the files. The phases share the presentation, the square lookups, the
' baseline numbers and the saved user parameters through instance fields, so they must run in that
' order.
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp

''' <summary>
''' Each lifecycle override ends by returning the base class's result for the same phase, and only
''' when none of the helper checks above it has failed.
''' </summary>
Class AU2x6316
    Inherits AssignedUnitModel

#Region "Enumerations"
    ''' <summary>
    ''' Error codes written into WindowsApplicationException.ErrorNumber when an unexpected
    ''' exception is wrapped, one consecutive value per phase, so the code alone shows which phase
    ''' failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6316_PreInit_Error = 22492751
        AU2x6316_Init_Error = 22492752
        AU2x6316_InitComplete_Error = 22492753
        AU2x6316_PreTest_Error = 22492754
        AU2x6316_Test_Error = 22492755
        AU2x6316_TestComplete_Error = 22492756
        AU2x6316_SquareOK_Error = 22492757
        AU2x6316_OptionOK_Error = 22492758
    End Enum
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property
#End Region

#Region "Variables"

    ''' <summary>
    ''' Filled in PreInit before the working file is opened; Init stores presentation settings in
    ''' it, and TestComplete reads it back on every exit path to restore them.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Lookups of the three tagged squares on slide 1; only ShapeIndex is read here, to find each
    ''' shape in Slides.Item(1).Shapes. They are set in InitComplete and set again in PreTest.
    ''' </summary>
    Private returnSquare1, returnSquare2, returnSquare3 As Tools.Tag.ShapeState
    ''' <summary>
    ''' Shape finder used by InitComplete and PreTest; TestComplete sets it to Nothing, so a later
    ''' InitComplete or PreTest on the same instance would find it empty.
    ''' </summary>
    Private tag As New Tools.Tag

    ''' <summary>
    ''' Baseline top of the second square, captured in InitComplete; Test fails with response C if
    ''' that square has moved vertically.
    ''' </summary>
    Private topSquare2 As Single
    ''' <summary>
    ''' Baseline left positions captured in InitComplete; Test compares them with exact equality, so
    ''' any horizontal move gives response D.
    ''' </summary>
    Private leftSquare1, leftSquare2, leftSquare3 As Single
    ''' <summary>
    ''' The methods below refer to this field as Presentation; VB names are case-insensitive, so
    ''' that is this same field.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
#End Region

#Region "Methods"
    ' ****************************************************************************
    ' Summary : prepare the AU's creation 
    '
    ' ****************************************************************************
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every DebutTrace is matched by a FinTrace before each return or rethrow below, so the
        ' trace shows where each phase ended.
        DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' Each helper reports through a ReadyState; the first one that is not Ok is handed
            ' straight back to the host and the rest of the phase is skipped.
            Dim returnState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If Not returnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return returnState
            End If

            returnState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If Not returnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return returnState
            End If

            ' Runs after both readiness checks pass, so the shared setup never starts while the
            ' application is missing or a dialog box is open.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Resources, Paths, Nothing)

            ' Captured before Init opens the working file, so TestComplete can later restore the
            ' application settings the user had.
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            returnState = My.Component.PreInit.FinalTasks(Resources)
            If Not returnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return returnState
            End If

        Catch waex As WindowsApplicationException
            ' Already-wrapped exceptions are rethrown unchanged so their original ErrorNumber is
            ' kept; only the trace is closed.
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with this phase's code from enuExceptionNumber, logged
            ' with Trace.TraceError and thrown again; the same pattern is repeated in every phase.
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU2x6316_PreInit_Error
            Trace.TraceError("Error : " & waex.ToString)
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw waex
        End Try

        FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok.
        Return (MyBase.PreInit)

    End Function

    ' ****************************************************************************
    ' Summary : create the AU
    ' ****************************************************************************
    Public Overrides Function Init() As AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "Init")

        Dim myFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim myFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Try

            ' If the shared Init tasks fail, nothing is copied and no presentation is opened.
            Dim returnReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If returnReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "Init")
                Return returnReadyState
            End If

            ' One folder pair with a single file entry: the resource names File_SourceName_1 and
            ' File_DestinationName_1 give the source name and the name of the working copy.
            myFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            myFolderInfos.SourceFolder = Paths.SourceFilePath
            myFolderInfos.DestinationFolder = Paths(Resources)

            myFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            myFolderInfos.FileInfosList.Add(myFileInfos)

            ' The copy must finish before Open below, which opens the copied file and not the
            ' source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(myFolderInfos, False)

            My.Component.ApplicationManager.Application.Activate()
            ' The PowerPoint Open arguments are ReadOnly false, Untitled false and WithWindow
            ' true, so the copy opens editable in a visible window.
            Presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' The window is maximized only when Open returned a presentation.
            If Not Presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Records presentation settings in the same userParameters object, which TestComplete
            ' passes to RestoreParamPresentation.
            My.Component.Init.SaveParamPresentation(userParameters)

            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch waex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU2x6316_Init_Error
            Trace.TraceError("Error : " & waex.ToString)
            FinTrace(Me.GetType.ToString, "Init")
            Throw waex
        Finally
            ' Local references are cleared on every exit, whether the phase succeeds, returns
            ' early or throws.
            myFolderInfos = Nothing
            myFileInfos = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "Init")
        Return (MyBase.Init)

    End Function

    ' ****************************************************************************
    ' Summary : complete creation of the AU
    ' ****************************************************************************
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Works on the presentation that Init opened, so Init must have completed first.
            My.Component.InitComplete.CommonTasks(Presentation)

            ' Shows slide 1 in Normal view; the tagging, lookups and measurements below all work
            ' on slide 1 only.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

            ' The three squares are found by the tag names held in resources Var_TagSquare1 to
            ' Var_TagSquare3; PreTest repeats these lookups with the same arguments.
            returnSquare1 = tag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare1"), True)
            returnSquare2 = tag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare2"), True)
            returnSquare3 = tag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare3"), True)

            ' Baseline positions are read from the shapes as they stand now, after tagging and
            ' before any user edits, and Test later compares against them.
            leftSquare1 = (My.Component.ApplicationManager.Application.ActivePresentation.Slides.Item(1).Shapes.Item(returnSquare1.ShapeIndex)).Left
            leftSquare2 = (My.Component.ApplicationManager.Application.ActivePresentation.Slides.Item(1).Shapes.Item(returnSquare2.ShapeIndex)).Left
            leftSquare3 = (My.Component.ApplicationManager.Application.ActivePresentation.Slides.Item(1).Shapes.Item(returnSquare3.ShapeIndex)).Left
            topSquare2 = (My.Component.ApplicationManager.Application.ActivePresentation.Slides.Item(1).Shapes.Item(returnSquare2.ShapeIndex)).Top

            ' Saves the active presentation through the FileSave ribbon command once the shapes
            ' are tagged and measured.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Only this final step can make InitComplete return early; a failure in any earlier
            ' step throws instead.
            Dim returnReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If returnReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "InitComplete")
                Return returnReadyState
            End If

        Catch waex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU2x6316_InitComplete_Error
            Trace.TraceError("Error : " & waex.ToString)
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw waex
        End Try

        FinTrace(Me.GetType.ToString, "InitComplete")
        Return (MyBase.InitComplete)

    End Function

    ' ****************************************************************************
    ' Summary : check that the AU is ready to be tested
    ' ****************************************************************************
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim listShape As New List(Of Tools.Tag.ShapeState)
        Dim shapeState As Tools.Tag.ShapeState
        Dim returnReadyState As AssignedUnit.ReadyState
        ' Shape type that IsFormDeleted is given for each square in the loop below.
        Dim form As Microsoft.Office.Core.MsoAutoShapeType = Nothing
        DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            returnReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not returnReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            ' Brings the application forward before the presentation and its contents are checked.
            My.Component.ApplicationManager.Activate(False)

            ' Each check below gates the next one, so tags and slide count are examined only once
            ' the working presentation is found and active.
            returnReadyState = My.Component.PreTest.GetPresentation(Resources, Paths, Presentation, Resources.GetStringValue("File_DestinationName_1"))
            If Not returnReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            returnReadyState = My.Component.PreTest.IsPresentationActive(Resources, Presentation)
            If Not returnReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            returnReadyState = My.Component.PreTest.TagOk(Resources, Presentation)
            If Not returnReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            ' The slide check is passed an expected value of 4 for this presentation.
            returnReadyState = My.Component.PreTest.SlidesOk(Resources, Presentation, 4)
            If Not returnReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            ' The squares are looked up again with the same tag resources as in InitComplete, so
            ' the ShapeIndex values Test relies on match the presentation as it now stands.
            returnSquare1 = tag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare1"), True)
            returnSquare2 = tag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare2"), True)
            returnSquare3 = tag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare3"), True)

            listShape.Add(returnSquare1)
            listShape.Add(returnSquare2)
            listShape.Add(returnSquare3)
            form = Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle

            ' Each square must both still exist as a rectangle and not be grouped; the first
            ' square that fails stops PreTest with that helper's state.
            For Each shapeState In listShape
                returnReadyState = My.Component.PreTest.IsFormDeleted(Resources, Presentation, 1, shapeState, form)
                If Not returnReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    FinTrace(Me.GetType.ToString, "PreTest")
                    Return returnReadyState
                End If

                returnReadyState = My.Component.PreTest.IsFormGrouped(Resources, Presentation, 1, shapeState)
                If Not returnReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    FinTrace(Me.GetType.ToString, "PreTest")
                    Return returnReadyState
                End If
            Next

            returnReadyState = My.Component.PreTest.FinalTasks(Resources)
            If Not returnReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

        Catch waex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU2x6316_PreTest_Error
            Trace.TraceError("Error : " & waex.ToString)
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw waex
        Finally
            ' Clears the local list, loop variable and shape type on every exit path.
            listShape = Nothing
            shapeState = Nothing
            form = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "PreTest")
        Return (MyBase.PreTest)
    End Function

    ' ****************************************************************************
    ' Summary : test the AU
    ' ****************************************************************************
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "Test")

        ' A new Result is assigned before the Try, so the caller's reference is replaced even if
        ' grading throws.
        result = New Interfaces.AssignedUnit.Result

        Try

            ' VB's Or does not short-circuit, so SquareOK runs on all three squares even when the
            ' first one already fails; any failure gives response A.
            If Not SquareOK(Presentation.Slides.Item(1).Shapes.Item(returnSquare1.ShapeIndex)) Or _
               Not SquareOK(Presentation.Slides.Item(1).Shapes.Item(returnSquare2.ShapeIndex)) Or _
               Not SquareOK(Presentation.Slides.Item(1).Shapes.Item(returnSquare3.ShapeIndex)) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            ' Only the second square must keep its InitComplete top, compared after rounding to
            ' three decimals; for example, 120.0004 and 120.0001 both round to 120 and pass.
            If Math.Round(Presentation.Slides.Item(1).Shapes.Item(returnSquare2.ShapeIndex).Top, 3) <> Math.Round(topSquare2, 3) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            ' With square 2's top already confirmed as unchanged, response B means square 1 or
            ' square 3 does not have exactly the same top as square 2; these tops are compared
            ' without rounding.
            If Not (Presentation.Slides.Item(1).Shapes.Item(returnSquare2.ShapeIndex).Top = Presentation.Slides.Item(1).Shapes.Item(returnSquare1.ShapeIndex).Top) Or _
                Not (Presentation.Slides.Item(1).Shapes.Item(returnSquare2.ShapeIndex).Top = Presentation.Slides.Item(1).Shapes.Item(returnSquare3.ShapeIndex).Top) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            ' Reached only when all three tops agree, so a change in any left position still fails
            ' the attempt with response D.
            If Not (Presentation.Slides.Item(1).Shapes.Item(returnSquare1.ShapeIndex).Left = leftSquare1) Or _
               Not (Presentation.Slides.Item(1).Shapes.Item(returnSquare2.ShapeIndex).Left = leftSquare2) Or _
               Not (Presentation.Slides.Item(1).Shapes.Item(returnSquare3.ShapeIndex).Left = leftSquare3) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            ' Full score only when all four checks pass in order A, C, B, D; each failure sets
            ' score 0 but still returns Ok, because ReadyState reports the run and Score reports
            ' the grade.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch waex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU2x6316_Test_Error
            Trace.TraceError("Error : " & waex.ToString)
            FinTrace(Me.GetType.ToString, "Test")
            Throw waex
        End Try

        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
    End Function

    ' ****************************************************************************
    ' Summary : Test complete for verifying
    ' ****************************************************************************
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' When the common tasks do not return Ok, the working file is not closed through the
            ' normal path below and only the application settings are restored.
            Dim returnReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If returnReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state additionally closes everything in the working and template folders;
                ' if that also fails, its own state is returned instead of the common one.
                If returnReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim returnTestComplete As AssignedUnit.ReadyState
                    returnTestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If returnTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return returnTestComplete
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnReadyState
            End If

            ' On the normal path, presentation settings are restored before the working file is
            ' closed, then other files are closed and the application settings restored.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' If the other files cannot be closed, TestComplete returns before the application
            ' settings are restored and before the folder cleanup runs.
            returnReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If returnReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' The folders are cleared only after the working file and other files have been
            ' closed.
            returnReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If returnReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnReadyState
            End If

            ' Runs only after every close step has succeeded.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            returnReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If returnReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnReadyState
            End If

        Catch waex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU2x6316_TestComplete_Error
            Trace.TraceError("Error : " & waex.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw waex

        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        Presentation = Nothing
        tag = Nothing
        returnSquare1 = Nothing
        returnSquare2 = Nothing
        returnSquare3 = Nothing

        FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every cleanup step returned Ok.
        Return (MyBase.TestComplete)

    End Function

#End Region

#Region "PrivateMethods"

    ''' <summary>
    ''' Checks one shape for Test: it must be a rectangle AutoShape and its height, rounded to three
    ''' decimals, must equal 56.693. A type mismatch returns False before the height is read.
    ''' </summary>
    Private Function SquareOK(ByVal shape As Microsoft.Office.Interop.PowerPoint.Shape) As Boolean

        DebutTrace(Me.GetType.ToString, "SquareOK")

        Try
            If Not shape.AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle Then
                FinTrace(Me.GetType.ToString, "SquareOK", "False")
                Return (False)
            End If
            ' Rounding tolerates small float differences: a height of 56.6931 rounds to 56.693 and
            ' passes, while 56.6924 rounds to 56.692 and fails.
            If Math.Round(shape.Height, 3) <> 56.693 Then
                FinTrace(Me.GetType.ToString, "SquareOK", "False")
                Return (False)
            End If
            FinTrace(Me.GetType.ToString, "SquareOK", "True")
            Return (True)

        Catch waex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "SquareOK")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction SquareOK du point : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU2x6316_SquareOK_Error
            Trace.TraceError("Error : " & waex.ToString)
            FinTrace(Me.GetType.ToString, "SquareOK")
            Throw waex
        End Try
    End Function

    ''' <summary>
    ''' Typed view of the base field pioPaths; the cast in the getter throws if that field holds an
    ''' object that cannot be converted to Component.Paths.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

End Class
