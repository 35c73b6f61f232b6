' Grades a PowerPoint exercise in stages run in a fixed order. PreInit checks the application and
' saves its settings, Init copies the exercise file and opens it, and InitComplete records
' baseline values from slide 3. PreTest validates the presentation and locates the target shape
' and word, Test scores the formatting of that word, and TestComplete restores the settings and
' closes the files. State passes between stages through fields: userParameters from PreInit
' onward, presentation from Init onward, baseline values from InitComplete, and the shape state
' and word position from PreTest to Test. A helper result that is not Ok ends a stage early, and
' exceptions are wrapped with a per-stage error number unless they are already
' WindowsApplicationException.
Imports System.Windows.Forms
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.Helper
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Interop.PowerPoint
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports AssignedUnit = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Interfaces = TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports PreInit2 = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreInit
Imports Init2 = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.Init
Imports InitComplete2 = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.InitComplete
Imports PreTest2 = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest
Imports TestComplete2 = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete

Friend Class AU2x6201
    Inherits AssignedUnitModel
#Region "Attributes"
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit. InitComplete stores the baseline paragraph count
    ''' in it, PreTest compares against that count, and TestComplete hands it back to the restore
    ''' calls.
    ''' </summary>
    Private userParameters As UserParameters
    ''' <summary>
    ''' Result of TagDesignSM in InitComplete, passed later to IsSlideMasterOK in PreTest as the
    ''' reference count.
    ''' </summary>
    Private shapeCount As Integer = 0
    ''' <summary>
    ''' Result of tagging the master layout that matches slide 3's layout, passed to IsSlideMasterOK
    ''' together with shapeCount.
    ''' </summary>
    Private shapeLayout As Integer = 0
    ''' <summary>
    ''' Starts as Nothing and is handed to IsSlideMasterOK before CheckLayout reads its second
    ''' shape. TestComplete clears it at the end of each cycle.
    ''' </summary>
    Private customLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout = Nothing
    ''' <summary>
    ''' Handed to TagShapeOk in PreTest. Its ShapeIndex is then used to reach the graded shape on
    ''' slide 3 in IsNumberparagraphOK, IsWordOK and Test.
    ''' </summary>
    Private shapeStateJALRALOR2_3 As Tag.ShapeState
    ''' <summary>
    ''' Handed to IsWordOK in PreTest and used by Test as the word index inside paragraph 8 of the
    ''' graded shape.
    ''' </summary>
    Private wordPosition As Integer
    ''' <summary>
    ''' RGB colour of shape 2's text on slide 3, captured in InitComplete before the user edits
    ''' anything. Test fails with response D when the word still has this colour.
    ''' </summary>
    Private initialColor As Integer
    ''' <summary>
    ''' Opened in Init, passed to the PreTest checks and read by Test. TestComplete sets it to
    ''' Nothing.
    ''' </summary>
    Private presentation As Presentation = Nothing
    ''' <summary>
    ''' Timing log that PreTest replaces on each run, so entries from earlier runs do not
    ''' accumulate.
    ''' </summary>
    Private tmpResult As New System.Text.StringBuilder

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
#End Region
#Region "Properties"

    ''' <summary>
    ''' Surcharge de la propriété pour utiliser celle du modèle
    ''' </summary>

    Protected Shadows Property Paths() As Component.Paths
        Get
            ' CType raises InvalidCastException if the base stores a different paths type. Shadows
            ' hides the base property, so code in this class reaches the component-specific
            ' members such as SourceFilePath, WorkingFile and TemplateFolder.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property
#End Region

#Region "PreInit Method"
    '------------------------------------------------------------------------------>
    ' PreInit
    '------------------------------------------------------------------------------>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState


        Dim StateResult As AssignedUnit.ReadyState

        ' Each early return below calls FinTrace first, so the start trace written here is closed
        ' on those paths too.
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            ' Checks run in order: the application must be installed, and then no dialog box may
            ' be open. The first result that is not Ok is returned unchanged, and the remaining
            ' steps are skipped.
            StateResult = PreInit2.isApplicationInstalled(MyBase.Resources)
            If StateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return StateResult
            End If

            StateResult = PreInit2.IsDialogBoxClosed(MyBase.Resources)
            If StateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return StateResult
            End If


            ' The result of CommonTasks is not checked, so PreInit continues past it whatever
            ' happens inside.
            PreInit2.CommonTasks(MyBase.Resources.ApplicationProcessName, MyBase.Resources, Paths, Nothing)


            ' Saves the application settings before any later stage changes them. TestComplete
            ' restores from this same object, so it must be set before Init and TestComplete run.
            Me.userParameters = PreInit2.SaveParamApplication(MyBase.Resources)



            StateResult = PreInit2.FinalTasks(MyBase.Resources)
            If StateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return StateResult
            End If

        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw


        Catch exc As Exception

            ' Wraps the failure with the class name and the PreInit number from
            ' enuExceptionNumber, then logs it before rethrowing.
            Dim newException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), exc)
            newException.ErrorNumber = enuExceptionNumber.AU2x6201_PreInit_Error

            Trace.TraceError("Error : " & newException.ToString)

            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw newException

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Reached only when every check returned Ok, and the base class then supplies the final
        ' state.
        Return MyBase.PreInit()

    End Function
#End Region

#Region "Init"
    '------------------------------------------------------------------------------>
    ' Init
    '------------------------------------------------------------------------------>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim currentFileInfos As FileInfos
        Dim currentFolderInfos As FolderInfos

        Try


            ' If the common tasks are not Ok, the copy and open steps do not run.
            Dim StateResult = Init2.CommonTasks(MyBase.Resources, Paths)

            If StateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return StateResult
            End If

            currentFolderInfos = New FolderInfos
            currentFolderInfos.SourceFolder = Paths.SourceFilePath
            ' Paths is indexed by the resource manager through its default property to get the
            ' destination folder. The same expression is used again in TestComplete to close files
            ' there.
            currentFolderInfos.DestinationFolder = Paths(MyBase.Resources)

            ' One source/destination pair is named by resource keys. The destination name is
            ' reused to open the working file here and to locate it again in PreTest.
            currentFileInfos = New FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), MyBase.Resources.GetStringValue("File_DestinationName_1"))
            currentFolderInfos.FileInfosList.Add(currentFileInfos)

            ' The file must be copied before the Open call below, which opens it from the working
            ' path built from the destination name.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(currentFolderInfos, False)

            ' The application is activated before Open, and ActiveWindow is read straight after
            ' Open, so the window that is maximised is expected to be the one for the newly opened
            ' file.
            My.Component.ApplicationManager.Application.Activate()
            Me.presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(MyBase.Resources, MyBase.Resources.GetStringValue("File_DestinationName_1")))
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            ' Needs userParameters from PreInit. If PreInit did not run, this receives Nothing.
            Init2.SaveParamPresentation(Me.userParameters)

            Init2.FinalTasks(MyBase.Resources, Paths, Me.userParameters)

        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw


        Catch exc As Exception

            Dim newException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), exc)
            newException.ErrorNumber = enuExceptionNumber.AU2x6201_Init_Error

            Trace.TraceError("Error : " & newException.ToString)

            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw newException

        Finally

            ' Runs on every exit, including rethrows, and only releases the local references.
            currentFolderInfos = Nothing
            currentFileInfos = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function
#End Region

#Region "InitComplete Method"

    '------------------------------------------------------------------------------>
    ' InitComplete
    '------------------------------------------------------------------------------>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim utilsTag As New Tag()
        Dim utilsCommon As New Tools.Common()

        Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            ' Works on the presentation opened in Init, so InitComplete must follow a successful
            ' Init.
            InitComplete2.CommonTasks(Me.presentation)

            ' Puts slide 3 in normal view, because the shapes tagged and read below are on that
            ' slide.
            InitComplete2.ActiveSlide(PpViewType.ppViewNormal, 3, True)


            ' Tags the shapes on slide 3 before the baseline values are read and the file is
            ' saved.
            InitComplete2.TagShapes(presentation, 3, False)

            shapeCount = utilsTag.TagDesignSM(presentation, 0)

            ' Looks up the master custom layout by the name of slide 3's layout, tags it, and
            ' keeps the returned count for IsSlideMasterOK.
            shapeLayout = utilsTag.TagSlideMasterLayout(utilsCommon.GetMasterCustomLayout(presentation.Slides(3).CustomLayout.Name, presentation, 1))

            ' The baseline paragraph count comes from shape index 2. PreTest later reaches the
            ' shape through shapeStateJALRALOR2_3.ShapeIndex and compares its count with this
            ' value.
            Me.userParameters.NumberParagraph = presentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs().Count()
            ' Reads the baseline colour from the whole text range of the same shape, not from the
            ' target word.
            Me.initialColor = presentation.Slides(3).Shapes(2).TextFrame.TextRange.Font.Color.RGB

            ' Runs the ribbon save command so that the tags and setup written above are stored in
            ' the working file before the user edits it.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim StateResult = InitComplete2.FinalTasks(MyBase.Resources, Paths)
            If StateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return StateResult
            End If

        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw


        Catch exc As Exception

            Dim newException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), exc)
            newException.ErrorNumber = enuExceptionNumber.AU2x6201_InitComplete_Error

            Trace.TraceError("Error : " & newException.ToString)

            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw newException

        Finally

            utilsTag = Nothing
            utilsCommon = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function
#End Region

#Region "PreTest Method"
    '------------------------------------------------------------------------------>
    ' PreTest
    '------------------------------------------------------------------------------>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState


        Dim stateResult As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Dim swTest As Stopwatch

        Try
            ' A fresh builder and stopwatch are created for each PreTest. Only the CommonTasks
            ' timing is appended, and Reset clears the stopwatch after it.
            tmpResult = New System.Text.StringBuilder()
            swTest = New Stopwatch
            swTest.Start()

            stateResult = PreTest2.CommonTasks(MyBase.Resources)
            swTest.Stop()
            tmpResult.AppendLine("PreTest.CommonTasks : " & swTest.ElapsedMilliseconds.ToString)
            swTest.Reset()

            If stateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return stateResult
            End If

            ' Brings the application forward before the presentation checks read the open file.
            My.Component.ApplicationManager.Activate(False)

            ' Finds the working file again by its destination name, using the presentation field
            ' as its reference.
            stateResult = PreTest2.GetPresentation(MyBase.Resources, Paths, Me.presentation, MyBase.Resources.GetStringValue("File_DestinationName_1"))
            If stateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return stateResult
            End If

            stateResult = PreTest2.IsPresentationActive(MyBase.Resources, Me.presentation)
            If stateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return stateResult
            End If

            ' The checks run in a fixed order because later ones use values from earlier ones.
            ' TagShapeOk receives shapeStateJALRALOR2_3, and its ShapeIndex is then read by the
            ' paragraph check and the word check.
            stateResult = PreTest2.TagOk(MyBase.Resources, Me.presentation)
            If stateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return stateResult
            End If

            ' Checks the slide set with the value 5. Like the other checks, the first result that
            ' is not Ok stops PreTest.
            stateResult = PreTest2.SlidesOk(MyBase.Resources, Me.presentation, 5)
            If stateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return stateResult
            End If

            ' The theme of the slide master is checked separately from the master layout check
            ' further down.
            stateResult = PreTest2.isFacetteTheme(MyBase.Resources, Me.presentation.SlideMaster.Theme)
            If stateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return stateResult
            End If

            stateResult = PreTest2.TagShapeOk(MyBase.Resources, Me.presentation, 3, "JALRALOR2", Me.shapeStateJALRALOR2_3, False)
            If stateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return stateResult
            End If

            ' Compares the graded shape's paragraph count with the count recorded in InitComplete.
            ' This guards the fixed paragraph 8 used by IsWordOK and Test.
            stateResult = PreTest2.IsNumberparagraphOK(MyBase.Resources, Me.presentation, 3, shapeStateJALRALOR2_3.ShapeIndex, userParameters.NumberParagraph)
            If stateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return stateResult
            End If

            ' The search word comes from the Var_SearchWord resource. Its length also limits the
            ' character loops in Test.
            stateResult = PreTest2.IsWordOK(MyBase.Resources, Me.presentation, 3, Me.shapeStateJALRALOR2_3.ShapeIndex, 8, MyBase.Resources.GetStringValue("Var_SearchWord"), Me.wordPosition)
            If stateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return stateResult
            End If

            ' Uses shapeCount and shapeLayout from InitComplete, slide 3, the value 5 and the
            ' customLayout field. CheckLayout reads that same field next.
            stateResult = PreTest2.IsSlideMasterOK(MyBase.Resources, Me.presentation, shapeCount, 3, 5, Me.customLayout, Me.shapeLayout)
            If stateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return stateResult
            End If

            ' CheckLayout returns ShowDialogAndStartAgain, carrying a warning message, when the
            ' master text style or the layout's text placeholder has been changed.
            Dim newStateResult = Me.CheckLayout(MyBase.Resources, Me.presentation, Me.customLayout)
            If newStateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return newStateResult
            End If

            stateResult = PreTest2.FinalTasks(MyBase.Resources)
            If stateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return stateResult
            End If

        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch exc As Exception

            Dim newException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), exc)
            newException.ErrorNumber = enuExceptionNumber.AU2x6201_PreTest_Error

            Trace.TraceError("Error : " & newException.ToString)

            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw newException

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function
#End Region

#Region "Test Method"


    '------------------------------------------------------------------------------>
    ' Test
    '------------------------------------------------------------------------------>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim RGB As Integer

        Dim textRange As Microsoft.Office.Interop.PowerPoint.TextRange = Nothing
        Dim textRange2 As Microsoft.Office.Core.TextRange2 = Nothing


        Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' A new Result is created on entry. Each grading branch below sets Score and Message and
        ' still returns an Ok state, so a failed answer is reported through result rather than
        ' through the ReadyState.
        result = New Interfaces.AssignedUnit.Result()

        Dim i, j As Integer

        Try

            ' Paragraph 8 is hard-coded here and in the IsWordOK call in PreTest.
            ' shapeStateJALRALOR2_3 and wordPosition are the values handed to TagShapeOk and
            ' IsWordOK there, so Test depends on PreTest having returned Ok. The TextRange2
            ' copy is needed because the shadow check in JustWordUnderline reads Font.Shadow
            ' from the Office core text range.
            textRange = presentation.Slides(3).Shapes(shapeStateJALRALOR2_3.ShapeIndex).TextFrame.TextRange.Paragraphs(8).Words(wordPosition)
            textRange2 = presentation.Slides(3).Shapes(shapeStateJALRALOR2_3.ShapeIndex).TextFrame2.TextRange.Paragraphs(8).Words(wordPosition)

            'vérifié le Word est souligné.
            Dim [boolean] As Microsoft.Office.Core.MsoTriState = textRange.Characters(1, 1).Font.Underline

            ' Compares the underline state of each character, from 2 up to the search word's
            ' length, with character 1. For a 7-letter word, characters 2 to 7 are compared. Any
            ' difference gives response B, and a 1-letter word skips the loop.
            For i = 2 To MyBase.Resources.GetStringValue("Var_SearchWord").Length
                If textRange.Characters(i, 1).Font.Underline <> [boolean] Then
                    result.Score = 0
                    result.Message = MyBase.Resources.GetStringValue("Html_Response_B")
                    Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next i

            ' Once the underline is consistent, the trimmed word as a whole must be underlined,
            ' otherwise response A. Because of this order, a word with no underline at all reaches
            ' A rather than B.
            If textRange.TrimText().Font.Underline <> Microsoft.Office.Core.MsoTriState.msoTrue Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'la formule dans une forme de texte de la diapositive 3a
            If presentation.Slides(3).Shapes(shapeStateJALRALOR2_3.ShapeIndex).TextFrame.TextRange.Font.Underline = Microsoft.Office.Core.MsoTriState.msoTrue Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Vérifié formatage de la police doit avoir que changé appliqué qu’au mot formule.


            If JustWordUnderline(textRange.TrimText(), textRange2.TrimText()) = False Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_G")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' la couleur de police de la formule a été modifiée ?
            If textRange.TrimText().Font.Color.RGB = initialColor Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_D")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Control la couleur du forme vide 
            If Me.presentation.Slides(3).Shapes(shapeStateJALRALOR2_3.ShapeIndex).TextFrame.TextRange.Font.Color.RGB <> -2147483648 Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_F")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'la formule n’a pas la même couleur de police de taille
            RGB = textRange.TrimText().Characters(1, 1).Font.Color.RGB
            For j = 2 To MyBase.Resources.GetStringValue("Var_SearchWord").Length
                If textRange.TrimText().Characters(j, 1).Font.Color.RGB <> RGB Then
                    result.Score = 0
                    result.Message = MyBase.Resources.GetStringValue("Html_Response_E")
                    Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next j


            ' Reached only when every check above passed. The order of the checks decides which
            ' single message is shown when several faults are present.
            result.Score = 100
            result.Message = MyBase.Resources.HtmlWellDone

        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch exc As Exception

            Dim newException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), exc)
            newException.ErrorNumber = enuExceptionNumber.AU2x6201_Test_Error

            Trace.TraceError("Error : " & newException.ToString)

            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw newException

        Finally
            ' Only textRange is released here. textRange2 remains assigned until the method
            ' returns.
            textRange = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "TestComplete Method"
    '------------------------------------------------------------------------------>
    ' TestComplete
    '------------------------------------------------------------------------------>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            ' When the common tasks are not Ok, the application settings are still restored before
            ' returning, so they are not left changed.
            Dim StateResult = TestComplete2.CommonTasks(MyBase.Resources)

            If StateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state also closes all files in the working and template folders. A failed
                ' close is returned instead of the original state, after the settings are
                ' restored.
                If StateResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeResult = TestComplete2.CloseAllFilesInJalralorFolders(Paths(MyBase.Resources), Paths.TemplateFolder(MyBase.Resources), MyBase.Resources)
                    If closeResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TestComplete2.RestoreParamApplication(Me.userParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeResult
                    End If
                End If

                TestComplete2.RestoreParamApplication(Me.userParameters)
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return StateResult
            End If

            ' The presentation settings are restored while the working file is still open, before
            ' CloseWorkingFile closes it.
            TestComplete2.RestoreParamPresentation(Me.userParameters)

            TestComplete2.CloseWorkingFile(MyBase.Resources, 1)

            StateResult = TestComplete2.CloseOtherFiles(MyBase.Resources)
            If StateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return StateResult
            End If

            ' The application settings are restored after the other files are closed and before
            ' the folders are cleaned up.
            TestComplete2.RestoreParamApplication(Me.userParameters)

            StateResult = TestComplete2.CloseAllFilesInJalralorFolders(Paths(MyBase.Resources), Paths.TemplateFolder(MyBase.Resources), MyBase.Resources)
            If StateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return StateResult
            End If

            ' Runs only after all files have been closed above.
            TestComplete2.QuitAppForHiddenPresentation()

            StateResult = TestComplete2.FinalTasks(MyBase.Resources, Paths)
            If StateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return StateResult
            End If

        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw


        Catch exc As Exception

            Dim newException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), exc)
            newException.ErrorNumber = enuExceptionNumber.AU2x6201_TestComplete_Error

            Trace.TraceError("Error : " & newException.ToString)

            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw newException

        Finally
            ' Runs on every exit and drops the references, so the next cycle must repeat Init and
            ' PreTest before Test can use them again.
            Me.presentation = Nothing
            Me.shapeStateJALRALOR2_3 = Nothing
            Me.customLayout = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region
#Region "JustWordUnderline function"
    '------------------------------------------------------------------------------>
    ' JustWordUnderline
    '------------------------------------------------------------------------------>
    ''' <summary>
    '''Function return value = true si il y a aucune formatage caractère appliqué au Word par devor underline.
    ''' </summary>
    ''' <param name="word">Selecter word.</param>
    Private Function JustWordUnderline(ByVal word As Microsoft.Office.Interop.PowerPoint.TextRange, ByVal word2 As Microsoft.Office.Core.TextRange2) As Boolean

        Tracehelp.DebutTrace(Me.GetType().ToString(), "JustWordUnderline")

        Try

            ' The word fails if bold, emboss or italic is fully on, or if its shadow is visible.
            ' The shadow state is read from the TextRange2 copy. Or does not short-circuit, so
            ' every property is read even after one matches.
            If word.TrimText().Font.Bold = Microsoft.Office.Core.MsoTriState.msoTrue Or word.TrimText().Font.Emboss = Microsoft.Office.Core.MsoTriState.msoTrue Or word.TrimText().Font.Italic = Microsoft.Office.Core.MsoTriState.msoTrue Or _
               word2.Font.Shadow.Visible = Microsoft.Office.Core.MsoTriState.msoTrue Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "JustWordUnderline", "False")
                Return False
            End If

            ' Mixed states also fail, and this includes underline. For example, if one letter is
            ' bold, Bold reports msoTriStateMixed and the result is False.
            If word.TrimText().Font.Bold = Microsoft.Office.Core.MsoTriState.msoTriStateMixed Or word.TrimText().Font.Emboss = Microsoft.Office.Core.MsoTriState.msoTriStateMixed Or word.TrimText().Font.Italic = Microsoft.Office.Core.MsoTriState.msoTriStateMixed Or _
               word2.Font.Shadow.Visible = Microsoft.Office.Core.MsoTriState.msoTriStateMixed Or word.TrimText().Font.Underline = Microsoft.Office.Core.MsoTriState.msoTriStateMixed Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "JustWordUnderline", "False")
                Return False
            End If

            Tracehelp.FinTrace(Me.GetType().ToString(), "JustWordUnderline", "True")
            Return True

        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString(), "JustWordUnderline")
            Throw

        Catch exc As Exception

            Dim newException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de la fonction JustWordUnderline de la classe : " & Me.GetType().ToString(), exc)
            newException.ErrorNumber = enuExceptionNumber.AU2x6201_JustWordUnderline_Error

            Trace.TraceError("Error : " & newException.ToString)

            Tracehelp.FinTrace(Me.GetType().ToString(), "JustWordUnderline")
            Throw newException

        End Try

    End Function
#End Region
#Region "CheckLayout fonction"


    '------------------------------------------------------------------------------>
    ' CheckLayout
    '------------------------------------------------------------------------------>
    Private Function CheckLayout(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal presentation As Presentation, ByVal customLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout) As AssignedUnit.ReadyState

        ' The warning message is built before the check and is attached to both the retry result
        ' and the Ok result.
        Dim ContentMessage As New MessageBoxContent()

        Tracehelp.DebutTrace(Me.GetType().ToString(), "CheckLayout")

        Try

            'Message diapositive maître niveau 1 de texte
            With ContentMessage
                .Message = resources.GetStringValue("General_Message_N")
                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Warning
            End With

            ' Four conditions are checked: the first paragraph of the layout's shape 2 and of the
            ' master body text style must not be underlined, and their colours must equal a fixed
            ' value. If customLayout is Nothing, the member access throws, and the exception is
            ' wrapped with the CheckLayout error number.
            If customLayout.Shapes(2).TextFrame.TextRange.Paragraphs(1).Font.Underline = Microsoft.Office.Core.MsoTriState.msoTrue Or presentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(1).Font.Underline = Microsoft.Office.Core.MsoTriState.msoTrue Or _
               customLayout.Shapes(2).TextFrame.TextRange.Paragraphs(1).Font.Color.RGB <> 4210752 Or presentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(1).Font.Color.RGB <> 4210752 Then
                'le layout de la diapo maître (Office)a été modifié, donc on affiche la boite d’erreur
                Tracehelp.FinTrace(Me.GetType().ToString(), "CheckLayout", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, ContentMessage)
            End If

            Tracehelp.FinTrace(Me.GetType().ToString(), "CheckLayout", "OK")

            ' The Ok result still carries the message content, although PreTest continues whenever
            ' the state is Ok.
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok, ContentMessage)

        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString(), "CheckLayout")
            Throw

        Catch exc As Exception

            Dim newException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de la fonction CheckLayout de la classe : " & Me.GetType().ToString(), exc)
            newException.ErrorNumber = enuExceptionNumber.AU2x6201_CheckLayout_Error

            Trace.TraceError("Error : " & newException.ToString)

            Tracehelp.FinTrace(Me.GetType().ToString(), "CheckLayout")
            Throw newException

        End Try

    End Function
#End Region

    ''' <summary>
    ''' One consecutive number per stage or helper, set only on exceptions that this class wraps.
    ''' Rethrown WindowsApplicationExceptions keep their own numbers.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6201_PreInit_Error = 22492539
        AU2x6201_Init_Error = 22492540
        AU2x6201_InitComplete_Error = 22492541
        AU2x6201_PreTest_Error = 22492542
        AU2x6201_Test_Error = 22492543
        AU2x6201_TestComplete_Error = 22492544
        AU2x6201_JustWordUnderline_Error = 22492545
        AU2x6201_CheckLayout_Error = 22492546
    End Enum

End Class
