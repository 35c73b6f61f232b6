Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component
Imports Microsoft.Office.Core

Class AU2x8201
    Inherits AssignedUnitModel

#Region "Standard properties and methods"

#Region "Private enumerations"

    ''' <summary> Exception numbers </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' There is one distinct error number for each phase and helper, so the number alone
        ''' identifies where a wrapped exception came from. New entries must not reuse an existing
        ''' value.
        ''' </summary>
        AU2x8201_preinit_error = 74531565
        AU2x8201_init_error = 74531566
        AU2x8201_initcomplete_error = 74531567
        AU2x8201_pretest_error = 74531568
        AU2x8201_test_error = 74531569
        AU2x8201_testcomplete_error = 74531570
        AU2x8201_justwordunderline_error = 74531571
        AU2x8201_checklayout_error = 74531572
    End Enum

#End Region

#Region "GUID class"

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            ' This fixed identifier is returned for this unit, and every instance returns the same
            ' value.
            Return New Guid("A5A8D4B3-3E0B-4eb7-9B0B-F5D06EE867AA")
        End Get
    End Property

#End Region

#Region "Properties"

    Protected Shadows Property Paths() As Paths
        Get
            ' DirectCast throws InvalidCastException if the base holds an object that is not this
            ' Paths type.
            Return DirectCast(MyBase.pioPaths, Paths)
        End Get
        Set(value As Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods"

#Region "PreInit"

    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim readyState As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(resources:=Me.Resources)
            If Not readyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' FinTrace is called before every return and throw, so that each DebutTrace stays
                ' paired in the trace.
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

            readyState = My.Component.PreInit.IsDialogBoxClosed(resources:=Me.Resources)
            If Not readyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

            ' *******************************************************************************
            ' Call the component CommonTasks to perform the common tasks of all Office assigned units.
            ' Paramaters:
            ' - string: Contains the application process name.
            ' - TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager: Contains the resource manager.
            ' - Paths: Contains the path of the plugin.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)
            '*************************************************************************************************
            'Sauvegarde des paramtres de l'application
            '*************************************************************************************************
            userParameters = My.Component.PreInit.SaveParamApplication(resources:=Me.Resources)

            ' ***************************************************************************
            ' Always the last lines of of PreInit subroutine
            ' ***************************************************************************
            readyState = My.Component.PreInit.FinalTasks(Resources)
            If Not readyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so that its ErrorNumber is kept.
            ' Only other exceptions are wrapped with this phase's number. The same pattern is used
            ' in every phase.
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' *******************************************************************************
            ' " Error in the pre - initialization phase of class: " + class_name "
            ' *******************************************************************************
            Throw

        Catch ex As Exception
            ' An error is generated. it is trapped by the system and made available
            ' The component is responsible to process the error 
            ' - It sets its ErrorNumber 
            ' - wrapped in a WindowsApplicationException error that handles
            '   More high-level lab applications
            Dim e As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x8201_preinit_error
            Trace.TraceError("Error : " & e.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw e

        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit runs only when every check above returned Ok.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileTolink As FileInfos

        Try
            ' *******************************************************************************
            ' The assigned unit begins with the common tasks of the Office plugins
            ' warning! Do not remove this section of code.
            ' It initializes the resources of the office components
            ' Call the ComponentTasks component to perform asked tasks.
            ' Error management
            ' The error is handled by the main form
            ' Choice of handling errors
            ' An error is generated. It is trapped by the system. The form
            ' treatment: 
            ' - Fill the property ErrorNumber of to Pre-Test method
            Dim readyState = My.Component.Init.CommonTasks(Resources, Paths)
            If Not readyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return readyState
            End If

            ' Open file 'powerpoint slides.pptx'.
            'Copy of source file before opening.
            Dim CopyFolder As New FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Resources)}
            fileTolink = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            CopyFolder.FileInfosList.Add(fileTolink)
            ' The learner always works on a fresh copy in the destination folder, never on the
            ' source file.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(CopyFolder, False)

            ' The application is brought to the front before the copy is opened.
            My.Component.ApplicationManager.Application.Activate()
            presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)

            ' openFile can return Nothing. In that case the window is not maximised, but
            ' SaveParamPresentation and FinalTasks still run.
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            '*************************************************************************************************
            'Sauvegarde de la prsentation 
            '*************************************************************************************************
            My.Component.Init.SaveParamPresentation(userParameters)
            ' *******************************************************************************
            ' Call the ComponentTasks component to perform asked tasks.
            ' Choice of handling errors
            ' An error is generated. it is trapped by the system. The
            ' Initialization form is responsible for handling:
            ' - Fill the property ErrorNumber of to method Init
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")

            ' *******************************************************************************
            ' " Error initialization phase of class:Exception "
            ' *******************************************************************************
            Throw

        Catch ex As Exception
            ' An error is generated. It is trapped by the system and made available
            ' The component is responsible to process the error 
            ' - fill the property  ErrorNumber  
            ' -  Adopt an management higher level application of labs 
            Dim e As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x8201_init_error
            Trace.TraceError("Error : " & e.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw e
        Finally
            ' The local reference is released whether the copy and open succeed or fail.
            fileTolink = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' InitComplete - Method
    ''' Contains the administrative tasks and the creation of the environment's test. At the end of this function, the user can with one or more items 
    ''' from different programs that he will practice. This includes instructions that simulate the user setup portion such as opening the word 
    ''' and inserting objects.
    ''' Once implemented the user places the cursor where needed and starts to perform the procedure requested.
    ''' </summary>
    ''' <returns>The result of the method in the form of an object ReadyState</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim Tag As New Tools.Tag
        Dim c As New Tools.Common

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' *******************************************************************************
            ' Perform the following set of tasks common to all components.
            ' Choice of handling errors
            ' An error is generated. it is trapped by the system. The user
            ' register shape: 
            ' - Fill the property ErrorNumber of to Pre-Test method
            My.Component.InitComplete.CommonTasks(presentation)

            ' *******************************************************************************
            ' Activate the relevant slide - Initialization of the page on which to start the exercise
            ' Select the slide that the script will target in order to execute the first instructions.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)
            ' *******************************************************************************
            ' Tag shapes
            My.Component.InitComplete.TagShapes(presentation, 3, False)
            ' *****************************************************************************
            shapeCount = Tag.TagDesignSM(presentation, 0)
            ' The design tag count and the layout tag value are compared again by IsSlideMasterOK
            ' in the pre-test phase.
            shapeLayout = Tag.TagSlideMasterLayout(c.GetMasterCustomLayout(presentation.Slides(3).CustomLayout.Name, presentation, 1))
            'sauvegarder le nombre de paragraphe
            userParameters.NumberParagraph = presentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs.Count
            'sauvegarder la couleur 
            initialColor = presentation.Slides(3).Shapes(2).TextFrame.TextRange.Font.Color.RGB

            ' The template name is checked again by isFacetteTheme in the pre-test phase.
            userParameters.Theme = presentation.TemplateName

            ' Save file. 
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            '*******************************************************************************
            ' Finishing common tasks 
            ' Choice of handling errors
            Dim readyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If Not readyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readyState
            End If
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch ex As Exception
            Dim e As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x8201_initcomplete_error
            Trace.TraceError("Error : " & e.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw e
        Finally
            '*********************************************************************
            ' Finally
            '*********************************************************************
            Tag = Nothing
            c = Nothing

        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()


    End Function

#End Region

#Region "PreTest"

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        'Initialisation pour garder une trace du temps passe
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            tmpResult = New System.Text.StringBuilder
            Dim readyState As AssignedUnit.ReadyState
            Dim sw As New Stopwatch
            sw.Start()

            readyState = My.Component.PreTest.CommonTasks(Resources)
            sw.Stop()
            tmpResult.AppendLine("PreTest.CommonTasks : " & sw.ElapsedMilliseconds.ToString)
            sw.Reset()

            If Not readyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' The application is activated before the presentation is looked up. GetPresentation
            ' then reads from it.
            My.Component.ApplicationManager.Activate(False)

            ' This call fetches the working presentation by its destination file name, which is
            ' the same resource key used in Init.
            readyState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If Not readyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If Not readyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.TagOk(Resources, presentation)
            If Not readyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' The presentation must still match the slide count of 5 expected by this exercise.
            readyState = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If Not readyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.isFacetteTheme(Resources, userParameters.Theme)
            If Not readyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' shapeStateJALRALOR2_3 is given a value only through this call. The checks after it,
            ' and the Test phase, index the shape through ShapeIndex, so this call has to come
            ' before them.
            readyState = My.Component.PreTest.TagShapeOk(Resources, presentation, 3, "JALRALOR2", shapeStateJALRALOR2_3, False)
            If Not readyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If


            ' The paragraph count recorded in InitComplete must still match, so that Paragraphs(8)
            ' in the Test phase refers to the same paragraph. The shape index comes from
            ' TagShapeOk, not the fixed 2 that was used when recording.
            readyState = My.Component.PreTest.IsNumberparagraphOK(Resources, presentation, 3, shapeStateJALRALOR2_3.ShapeIndex, userParameters.NumberParagraph)
            If Not readyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' The word index found here is used by the Test phase as Words(wordPosition).
            readyState = My.Component.PreTest.IsWordOK(Resources, presentation, 3, shapeStateJALRALOR2_3.ShapeIndex, 8, Resources.GetStringValue("Var_SearchWord"), wordPosition)
            If Not readyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' customLayout is passed here and then read by CheckLayout just below. No other code
            ' in this class assigns it except the reset to Nothing.
            readyState = My.Component.PreTest.IsSlideMasterOK(Resources, presentation, shapeCount, 3, 5, customLayout, shapeLayout)
            If Not readyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            readyState = CheckLayout(Resources, presentation, customLayout)
            If Not readyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            ' Call the ComponentTasks component to perform tasks
            ' final.
            ' Error management
            ' Choice of handling errors
            readyState = My.Component.PreTest.FinalTasks(Resources)
            If Not readyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            ' *******************************************************************************
            ' " Error in the phase of Pre - of class: Exception "
            ' *******************************************************************************
            Throw

        Catch ex As Exception
            ' An error is generated. It is trapped by the system and made available
            ' The component is responsible to process the error
            ' - fill the property  ErrorNumber  
            ' -  Adopt an management higher level application of labs 
            Dim e As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x8201_pretest_error
            Trace.TraceError("Error : " & e.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw e

        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim word As Microsoft.Office.Interop.PowerPoint.TextRange = Nothing

        Dim word2 As Microsoft.Office.Core.TextRange2 = Nothing

        ' This holds the underline state of the first character, and every other character must
        ' match it.
        Dim underlineCount As MsoTriState

        Dim colorCount As Integer

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            ' The paragraph index 8 must match the paragraph that IsWordOK searched in PreTest.
            ' wordPosition is assigned nowhere else in this class, so the Test phase depends on
            ' that PreTest call having run first.
            word = presentation.Slides(3).Shapes(shapeStateJALRALOR2_3.ShapeIndex).TextFrame.TextRange.Paragraphs(8).Words(wordPosition)
            ' This is the same word as the line above, taken through TextFrame2, because the
            ' shadow check reads TextRange2.Font.Shadow.
            word2 = presentation.Slides(3).Shapes(shapeStateJALRALOR2_3.ShapeIndex).TextFrame2.TextRange.Paragraphs(8).Words(wordPosition)

            'test soulignement
            underlineCount = word.Characters(start:=1, Length:=1).Font.Underline
            ' Each character must have the same underline state as the first one, so a word that
            ' is only partly underlined fails with Html_Response_B. The bound is the length of the
            ' expected search word, not of the range. For a 5-letter word, characters 2 to 5 are
            ' compared with character 1. For a 1-letter word, no comparison runs.
            For i = 2 To Resources.GetStringValue("Var_SearchWord").Length
                If word.Characters(start:=i, Length:=1).Font.Underline <> underlineCount Then
                    ' Every failed check sets Score to 0 and still returns Ok. A wrong answer is a
                    ' normal graded result, and only exceptions report an error. The first failing
                    ' check decides the message, so reordering the checks changes what the learner
                    ' is told.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
                End If
            Next


            ' test soulignement right word 
            If word.TrimText.Font.Underline <> MsoTriState.msoTrue Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' test soulignment others words
            If presentation.Slides(3).Shapes(shapeStateJALRALOR2_3.ShapeIndex).TextFrame.TextRange.Font.Underline = MsoTriState.msoTrue Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' test just word selected
            If JustWordUnderline(word.TrimText, word2.TrimText) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)

            End If

            ' The word must no longer have the color that InitComplete read from the whole shape.
            ' If it still matches initialColor, the learner underlined but did not recolour, which
            ' gives Html_Response_D.
            If word.TrimText.Font.Color.RGB = initialColor Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' The color of the whole text range must equal this exact constant. Any other value
            ' fails with Html_Response_F, even when the word itself was recoloured correctly.
            If presentation.Slides(3).Shapes(shapeStateJALRALOR2_3.ShapeIndex).TextFrame.TextRange.Font.Color.RGB <> -2147483648 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' This holds the RGB value of the first trimmed character, which is the reference for
            ' the color loop below.
            colorCount = word.TrimText.Characters(start:=1, Length:=1).Font.Color.RGB
            ' Each character of the trimmed word must share the color of its first character,
            ' otherwise Html_Response_E. This uses the same bound as the underline loop, so a
            ' 1-letter word skips it.
            For i = 2 To Resources.GetStringValue("Var_SearchWord").Length
                If word.TrimText.Characters(start:=i, Length:=1).Font.Color.RGB <> colorCount Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_E")
                    Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
                End If
            Next

            ' ******************************************************************************
            ' To assign a successful result of the test must comply with the following instructions
            ' ******************************************************************************
            ' Choice of handling errors
            ' An error is generated. It is trapped by the system and made available
            ' The test form is responsible for handling:
            ' - Fill the property  ErrorNumber if  method test
            ' - Fill the property  Result of the  Result object with the method test's parameter
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            ' An error is generated. It is trapped by the system and made available
            ' The test form is responsible for handling:
            ' - Fill the property  ErrorNumber if  method test
            ' - Adopt an management higher level application of labs  if 
            Dim e As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x8201_test_error
            Trace.TraceError("Error : " & e.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw e
        Finally
            word = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Only a word that passes every check above reaches this point, with Score set to 100.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' *******************************************************************************
            ' Call the ComponentTasks component to perform tasks
            ' common to all components.
            ' Error management
            '  Choice of handling errors

            Dim readyState = My.Component.TestComplete.CommonTasks(Resources)

            ' Choice of handling errors
            If readyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                If readyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.None Then

                    ' Only a Ko result closes all files in the working folders here. Any other
                    ' non-Ok state skips the closing, restores the application settings and
                    ' returns.
                    Dim closeReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState
                    End If
                End If

                ' *******************************************************************************
                ' Restoration of parameters of the PowerPoint application
                ' *******************************************************************************
                My.Component.TestComplete.RestoreParamApplication(userParameters)

                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState

            Else

                ' *******************************************************************************
                ' Restoration of parameters of the presentation before closing it
                ' *******************************************************************************
                My.Component.TestComplete.RestoreParamPresentation(userParameters)

                ' *******************************************************************************
                ' Sub TestComplete.CloseWorkingFile: close any open PowerPoint file 
                ' *******************************************************************************
                My.Component.TestComplete.CloseWorkingFile(Resources, 1)

                ' Close any other item
                readyState = My.Component.TestComplete.CloseOtherFiles(resources:=Me.Resources)
                ' Choice of handling errors
                If Not readyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                    Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return readyState
                End If

                ' *******************************************************************************
                ' Restoration of parameters of the PowerPoint application
                ' *******************************************************************************
                My.Component.TestComplete.RestoreParamApplication(userParameters)

                readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                If readyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                    Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return readyState
                End If
                '****************************************************
                ' Sub TestComplete.QuitAppForHiddenPresentation 
                ' close any forgotten item
                '****************************************************
                My.Component.TestComplete.QuitAppForHiddenPresentation()

            End If

            ' Call the ComponentTasks component to perform tasks
            ' Choice of handling errors
            readyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            ' FinalTasks runs on the Ok path and after the non-Ko restore path has returned early,
            ' so in practice only the Ok path reaches it.
            If readyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            ' *******************************************************************************
            ' " Error in the phase of TestComplete of class: Exception "
            ' *******************************************************************************
            Throw

        Catch ex As Exception
            ' An error is generated. It is trapped by the system and made available
            ' The component test is responsible for handling:
            ' - Fill the property  ErrorNumber if  method test
            ' -  Adopt an management higher level application of labs  if 
            Dim e As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x8201_testcomplete_error
            Trace.TraceError("Error : " & e.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw e

        Finally
            '*********************************************************************
            ' Finally
            '*********************************************************************
            presentation = Nothing
            shapeStateJALRALOR2_3 = Nothing
            customLayout = Nothing

        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#End Region 'Methods

#End Region

#Region "Private methods"

#Region "JustWordUnderline "
    Private Function JustWordUnderline(ByVal word As Microsoft.Office.Interop.PowerPoint.TextRange, ByVal word2 As Microsoft.Office.Core.TextRange2) As Boolean
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "JustWordUnderline")
        Try
            ' In VB, True compares equal to -1, which is msoTrue, so any bold, emboss, italic or
            ' visible shadow rejects the word. Or does not short-circuit, so all four properties
            ' are read every time.
            If word.TrimText.Font.bold = True Or word.TrimText.Font.Emboss = True Or word.TrimText.Font.Italic = True Or word2.Font.Shadow.Visible = True Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "JustWordUnderline", "False")
                Return False
            Else
                ' This rejects -2 (msoTriStateMixed), where only part of the word has one of these
                ' formats. Underline is checked here only for mixed, because the caller has
                ' already required a full underline.
                If word.TrimText.Font.bold = MsoTriState.msoTriStateMixed Or word.TrimText.Font.Emboss = MsoTriState.msoTriStateMixed Or word.TrimText.Font.Italic = MsoTriState.msoTriStateMixed Or word2.Font.Shadow.Visible = MsoTriState.msoTriStateMixed Or word.TrimText.Font.Underline = MsoTriState.msoTriStateMixed Then
                    Tools.Tracehelp.FinTrace(Me.GetType.ToString, "JustWordUnderline", "False")
                    Return False
                End If
            End If
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "JustWordUnderline", "True")
            Return True

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "JustWordUnderline")
            ' *******************************************************************************
            ' " Error in the phase of  function JustWordUnderline of class: Exception "
            ' *******************************************************************************
            Throw

        Catch ex As Exception
            Dim e As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de la fonction JustWordUnderline de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x8201_justwordunderline_error
            Trace.TraceError("Error : " & e.ToString)

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "JustWordUnderline")
            ' *******************************************************************************
            ' " Error in the phase of  function JustWordUnderline of class: Exception "
            ' *******************************************************************************
            Throw e
        End Try
    End Function
#End Region 'JustWordUnderline

#Region "CheckLayout"
    ''' <summary>
    ''' If customLayout is Nothing, the first access throws. That exception is then wrapped with
    ''' AU2x8201_checklayout_error.
    ''' </summary>
    Private Function CheckLayout(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal customLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout) As AssignedUnit.ReadyState
        Dim warningMessage As New MessageBoxContent
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "CheckLayout")
        Try

            ' Tasks to perform
            warningMessage.Message = resources.GetStringValue("General_Message_N")
            warningMessage.Title = resources.GetStringValue("MessageBox_Title_Warning")
            warningMessage.Buttons = MessageBoxButtons.OK
            warningMessage.Icon = MessageBoxIcon.Exclamation
            ' If the layout placeholder or the master body style has any underline, or a color
            ' other than this fixed value, the learner gets a warning and must start again instead
            ' of receiving a score. This keeps changes made to the layout or master from counting
            ' as slide formatting.
            If (customLayout.Shapes(2).TextFrame.TextRange.Paragraphs(1).Font.Underline = True Or presentation.SlideMaster.TextStyles(Microsoft.Office.Interop.PowerPoint.PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(1).Font.Underline = True) Or _
               (Not customLayout.Shapes(2).TextFrame.TextRange.Paragraphs(1).Font.Color.RGB = 4210752) Or _
               (Not presentation.SlideMaster.TextStyles(Microsoft.Office.Interop.PowerPoint.PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(1).Font.Color.RGB = 4210752) Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout", "ShowDialogAndStartAgain")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.ShowDialogAndStartAgain, warningMessage)
            End If
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout")

            Throw

        Catch ex As Exception
            Dim e As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de la fonction CheckLayout de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x8201_checklayout_error
            Trace.TraceError("Error : " & e.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout")

            Throw e
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout", "OK")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok, warningMessage)
    End Function
#End Region 'CheckLayout

#End Region 'Private methods

#Region "Private properties"

    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' These are the values recorded in InitComplete that PreTest and the Test phase compare
    ''' against.
    ''' </summary>
    Private shapeCount As Integer = 0
    Private shapeLayout As Integer = 0
    Private customLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout = Nothing
    Private shapeStateJALRALOR2_3 As Tools.Tag.ShapeState
    ''' <summary>
    ''' This is a 1-based index into Words() of paragraph 8.
    ''' </summary>
    Private wordPosition As Integer
    Private initialColor As Integer
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
    Private tmpResult As New System.Text.StringBuilder

#End Region 'Private properties


End Class
