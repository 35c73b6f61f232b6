Imports System
Imports System.Web
Imports System.Xml.XPath
Imports System.Diagnostics
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools

Class AU2x6412
    Inherits AssignedUnitModel


#Region "Members"
    Private objUserParameters As UserParameters
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    ''' <summary>
    ''' Each phase has its own error number, with consecutive values from 22492865 to 22492870. This
    ''' lets a logged error show which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6412_PreInit_Error = 22492865
        AU2x6412_Init_Error = 22492866
        AU2x6412_InitComplete_Error = 22492867
        AU2x6412_PreTest_Error = 22492868
        AU2x6412_Test_Error = 22492869
        AU2x6412_TestComplete_Error = 22492870
    End Enum
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the path summary of the component.
    ''' </summary>
    ''' <value></value>
    ''' <returns>The paths object.</returns>
    ''' <remarks>This class make the link between the file system and the working files.
    ''' </remarks>
    Protected Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Called before the initialization of the assigned unit. This indicate that the JALRALOR application is in a state where 
    ''' its initialization code can be called.
    ''' </summary>
    ''' <returns>A ReadyState object indicating the readiness state.</returns>
    ''' <remarks>This method may be called several times until the PreInit method return an Assigned Unit Object with 
    ''' its ReadyState property set to true.
    ''' </remarks>
    Public Overrides Function PreInit() As ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            Dim objReadyState As ReadyState

            objReadyState = My.Component.PreInit.isApplicationInstalled(Resources)

            ' Each readiness check hands its non-Ready state straight back to the host, which
            ' calls PreInit again later. FinTrace before every return keeps the start and end
            ' trace entries paired.
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return objReadyState
            End If

            objReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)

            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return objReadyState
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName(), Me.Resources, Me.Paths, Nothing)

            ' The user settings saved here are used by Init (SaveParamPresentation) and restored
            ' in TestComplete. If PreInit returns early before this line, the field stays Nothing.
            Me.objUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            objReadyState = My.Component.PreInit.FinalTasks(Me.Resources)

            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return objReadyState
            End If

        Catch bex As TelbeFen.Common.Exceptions.WindowsApplicationException
            'Called function throws an applicative Exception
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            'Called function throws an non applicative Exception
            'A new Class exception is built with error code
            Dim bex As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                            "Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                            & Me.GetType.ToString(), ex)
            ' Only non-application exceptions reach this handler and get wrapped.
            ' WindowsApplicationException is caught first and rethrown with Throw, which keeps its
            ' original stack and error number.
            bex.ErrorNumber = enuExceptionNumber.AU2x6412_PreInit_Error
            Trace.TraceError("Error : " & bex.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw bex

        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' The base PreInit is reached only when every check above returned Ready.
        Return MyBase.PreInit()
    End Function
    ''' <summary>
    ''' Called before 'testing' phasis. All environment and working files preparation work must be performed in this method.
    ''' </summary>
    ''' <returns>A ReadyState object indicating the readiness state.</returns>
    ''' <remarks>This method may be called several times until the Init method return an Assigned Unit Object with 
    ''' its ReadyState property set to true.
    ''' </remarks>
    Public Overrides Function Init() As ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim objFiles As FileInfos
        Dim objFolder As FolderInfos

        Try
            Dim objReadyState As ReadyState

            objReadyState = My.Component.Init.CommonTasks(Resources, Paths)

            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                Return objReadyState
            End If

            objFolder = New FolderInfos()

            'copy source file in working folder:
            objFolder.SourceFolder = Paths.SourceFilePath
            objFolder.DestinationFolder = Paths.WorkingFolder(Resources)

            ' File_DestinationName_1 names the working copy. Init opens it and PreTest looks it up
            ' by this key, so renaming the resource changes all three places.
            objFiles = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            objFolder.FileInfosList.Add(objFiles)

            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFolder, False)

            'activate PowerPoint:
            My.Component.ApplicationManager.Application.Activate()

            'opened file activation: 
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' The file was opened read-write, under its own name and with a window. Maximising is
            ' skipped when Open gave back Nothing.
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            My.Component.Init.SaveParamPresentation(objUserParameters)

            My.Component.Init.FinalTasks(Resources, Paths, objUserParameters)

        Catch bex As TelbeFen.Common.Exceptions.WindowsApplicationException
            'If called function throws an applicative Exception, we throw it again
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            'If called function throws an non applicative Exception
            'A new Class exception is built with error code
            Dim bex As WindowsApplicationException = New WindowsApplicationException( _
                           "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                           & Me.GetType.ToString(), ex)
            ' Init failures carry the Init code even when they come from the file copy or
            ' PowerPoint Open.
            bex.ErrorNumber = enuExceptionNumber.AU2x6412_Init_Error
            Trace.TraceError("Error : " & bex.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")

            Throw bex
        Finally
            objFolder = Nothing
            objFiles = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Called after the InitComplete. This is a chance for the Assigned Unit to initialize controls and JALRALOR application for display.
    ''' </summary>
    ''' <returns>A ReadyState object indicating the readiness state.</returns>
    ''' <remarks>This method may be called several times until the PostInit method return an Assigned Unit Object with its ReadyState property set to true.</remarks>
    Public Overrides Function InitComplete() As ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        ' The steps run in this order: show slide 2 in normal view, tag the shapes on slide 2,
        ' then save. The tags are written to the file before the trainee edits it, because PreTest
        ' (TagOk) and Test look up shapes by these tags.
        Try
            'Cette méthode est appelée lorsque le stagiaire a cliqué sur le bouton « Démarrage »

            'Button Start pressed
            My.Component.InitComplete.CommonTasks(presentation)

            'Creation of a presentation working tag (tagItemID) with a ItemID indide the slide 2

            'Active Slide
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)

            'Sub Insert Tag to shape
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)

            'Save
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Final task
            Dim objReadyState As ReadyState

            objReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)

            ' A non-Ready state from FinalTasks is returned after the tags have already been
            ' saved. A repeated call applies the tagging and saving again.
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return objReadyState
            End If

        Catch bex As TelbeFen.Common.Exceptions.WindowsApplicationException
            'If called function throws an applicative Exception, we throw it again
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            'If called function throws an non applicative Exception, we throw it again
            Dim bex As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " _
            & Me.GetType.ToString(), ex)
            bex.ErrorNumber = enuExceptionNumber.AU2x6412_InitComplete_Error
            Trace.TraceError("Error : " & bex.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw bex
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete

    End Function
    ''' <summary>
    ''' Called before the test phasis where the candidate assigned unit solution should be tested.
    ''' </summary>
    ''' <returns>A ReadyState object indicating the readiness state.</returns>
    ''' <remarks>This method is called just after the PreTest and can be called several times until the PreTest method return an Assigned Unit Object with its ReadyState property set to true.
    ''' </remarks>
    Public Overrides Function PreTest() As ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            Dim objReadyState As ReadyState
            Dim strTemp As String

            objReadyState = My.Component.PreTest.CommonTasks(Resources)

            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If

            'activate Windows Application
            My.Component.ApplicationManager.Activate(False)

            ' This is the same resource key Init used to copy and open the working file. PreTest
            ' can only find the presentation if both stay on the same key.
            strTemp = Resources.GetStringValue("File_DestinationName_1")

            objReadyState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, strTemp)

            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If

            '***********************
            'PRETEST COMMON TASKS
            '***********************

            objReadyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)

            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If

            '***********************
            'TAG CONTROLE
            '***********************

            objReadyState = My.Component.PreTest.TagOk(Resources, presentation)

            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If

            '***********************
            'PRETEST AU
            '***********************
            'Counting number of slides present in presentation object
            objReadyState = My.Component.PreTest.SlidesOk(Resources, presentation, 5)

            ' SlidesOk is given 5 as the expected slide count. Test reads slide 2 directly and
            ' depends on this check and the tag checks having passed first.
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If

            '1st verify ObjectID

            objReadyState = My.Component.PreTest.ObjectDeletedOrAdded(Resources, presentation, 2, "JALRALOR2", True, 1, Resources.GetBaseStringValue("Var_ObjectName2"))

            ' Slide 2 and the tag name JALRALOR2 used in this check must match the values Test
            ' passes to CheckPresentationShape.
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If


            objReadyState = My.Component.PreTest.FinalTasks(Resources)

            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If

        Catch bex As TelbeFen.Common.Exceptions.WindowsApplicationException
            'If called function throws an applicative Exception, we throw it again
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception
            'If called function throws an non applicative Exception, we throw it again
            Dim bex As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase de pré-test de la classe : " _
            & Me.GetType.ToString(), ex)
            ' PreTest failures are wrapped with the PreTest code, including failures while reading
            ' slides or tags.
            bex.ErrorNumber = enuExceptionNumber.AU2x6412_PreTest_Error
            Trace.TraceError("Error : " & bex.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw bex
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Called just after the preTest phasis on two occasions :
    ''' - After the initial content preparation ;
    ''' - After trainee presses the start training button.
    ''' 
    ''' It is in this method that the solution of the trainee should be tested and that the result should be provided.
    ''' </summary>
    ''' <param name="result">An output variable of Result class. This class indicate to the E-Novation application the result of the test.</param>
    ''' <returns>A ReadyState object indicating the readiness state.</returns>
    ''' <remarks>The result variable contain Result class which represent the result of the test step. The Score property is between 0 and 100. 
    ''' The Message property of result variable is a message displayed to the candidate.</remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim GestionTag As Tools.Tag = New Tools.Tag
        Dim ItemState As Tools.Tag.ShapeState = New Tools.Tag.ShapeState
        Dim objShape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing

        Dim objCommon As Tools.Common = New Tools.Common

        Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")

        'Create result
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try
            'Button Verify Test pressed
            'Cette méthode est appelée lorsque le stagiaire a cliqué sur le bouton « Vérifiez »

            '***********************************************************************
            'VERIFY OBJECT POSITION FOR THE SECOND SLIDE
            '***********************************************************************
            ItemState = GestionTag.CheckPresentationShape(presentation, 2, "JALRALOR2", True)

            ' ShapeIndex is the position on slide 2 of the shape found by the JALRALOR2 tag. Slide
            ' 2 and this tag name must stay the same as in InitComplete and in the PreTest object
            ' check.
            objShape = presentation.Slides(2).Shapes(ItemState.ShapeIndex)

            ' Left and Top are PowerPoint positions in points and come back as Single. Widening to
            ' Double adds binary noise, so 177.921F becomes 177.92100524902344, and rounding to 3
            ' decimals turns it back into 177.921 before the exact compare. If either coordinate
            ' misses its target after rounding, the answer scores 0.
            If Math.Round(CType(objShape.Left, Double), 3) <> CType(177.921, Double) Or _
               Math.Round(CType(objShape.Top, Double), 3) <> CType(177.165, Double) Then
                'Verify result with no result
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")

                ' A wrong answer still returns Ready, because ReadyState reports that the test
                ' step finished. Correctness is carried only by result.Score and result.Message.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            'Verify result with good result
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch bex As WindowsApplicationException
            'If called function throws an applicative Exception, we throw it again
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            'If called function throws an non applicative Exception, we throw it again
            Dim bex As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase du test de la classe : " _
             & Me.GetType.ToString(), ex)
            ' Errors raised while locating the tagged shape or reading its position end up here.
            ' This includes the case where the index does not exist on slide 2.
            bex.ErrorNumber = enuExceptionNumber.AU2x6412_Test_Error
            Trace.TraceError("Error : " & bex.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw bex
        Finally
            GestionTag = Nothing
            ItemState = Nothing
            objShape = Nothing
            objCommon = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        ' Reached only when both coordinates matched, after the score was set to 100.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)


    End Function

    ''' <summary>
    ''' Called in very much the same way as the TestComplete method of the JALRALOR application. It is intended to be to handle any cleanup that may be required.
    ''' </summary>
    ''' <returns>A ReadyState object indicating the readiness state.</returns>
    Public Overrides Function TestComplete() As ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        ' The Finally below clears the presentation field on every exit, including early returns
        ' and exceptions. After TestComplete, Test cannot run again without a new Init.
        Try
            Dim objReadyState As ReadyState

            'Cette méthode est appelée lorsque le stagiaire clique sur sortie

            'Modify Application Properties with UserParameters
            objReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' When CommonTasks is not Ready, only the NotReady state also closes every file in the
            ' working and template folders. Application settings are restored in both cases, and
            ' the non-Ready state is returned without running the remaining steps.
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                'Modify Application State Properties which are not common 
                If objReadyState.ReadyState = ReadyState.EnuReadyState.None Then

                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)

                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(objUserParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeState
                    End If

                End If

                ' This restore runs on the early-exit path as well, so application settings are
                ' put back even when cleanup stops here.
                My.Component.TestComplete.RestoreParamApplication(objUserParameters)

                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                Return objReadyState

            End If

            'Modify Presentation Properties with UserParameters
            My.Component.TestComplete.RestoreParamPresentation(objUserParameters)

            'Close WorkingFile
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Close Presentation for Corrige Files
            'Close Other files
            'Close Templates in INTERNETEXPLORER
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            ' If closing the other files fails, TestComplete stops before the application settings
            ' are restored. The host calls again later.
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return objReadyState
            End If

            'Modify Application Properties with UserParameters
            My.Component.TestComplete.RestoreParamApplication(objUserParameters)

            'Close all files in JALRALOR folder and Template folder
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)

            ' Every file in the working and template folders must be closed before the folder
            ' contents are deleted in FinalTasks.
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return objReadyState
            End If

            ' QuitAppForHiddenPresentation runs after all files are closed and before the
            ' temporary folders are deleted.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Delete Folder and Files in the enengine.temp directory
            objReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            ' FinalTasks deletes the working folder and files, so it must stay the last cleanup
            ' step.
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return objReadyState
            End If

        Catch bex As TelbeFen.Common.Exceptions.WindowsApplicationException
            'If called function throws an applicative Exception, we throw it again
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            'If called function throws an non applicative Exception, we throw it again
            Dim bex As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase du testcomplete de la classe : " _
             & Me.GetType.ToString(), ex)
            bex.ErrorNumber = enuExceptionNumber.AU2x6412_TestComplete_Error
            Trace.TraceError("Error : " & bex.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw bex
        Finally
            'Free
            presentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete
    End Function

#End Region

End Class
