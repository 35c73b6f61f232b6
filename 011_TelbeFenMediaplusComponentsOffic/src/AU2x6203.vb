' Drives one PowerPoint exercise through the plug-in's phases. PreInit checks the application and
' saves its settings, Init copies the template into the working folder and opens it, and
' InitComplete tags slide 3 and records baselines. PreTest then gates the attempt, Test scores it,
' and TestComplete restores settings and closes files. The phases share state through private
' fields, so they must run in that order: InitComplete captures the master layout text and
' paragraph count that PreTest compares against, and PreTest fills the shape state and word
' position that Test reads. Test scores the word in paragraph 5 of the tagged shape and a flat XML
' copy of the presentation that IsTextRewrite inspects.
Imports System.Xml

Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Interop.PowerPoint

''' <summary>
''' Each phase follows one pattern. A non-Ok ready state from a helper is returned at once with its
''' trace closed. A WindowsApplicationException is rethrown as is, and any other exception is
''' wrapped with this class's phase-specific error number. The five phases other than Test end in
''' the base implementation when they succeed.
''' </summary>
Friend Class AU2x6203
    Inherits AssignedUnitModel

#Region " Attributes "

    ''' <summary>
    ''' Application and presentation settings captured in PreInit. The object is then handed to the
    ''' Init, InitComplete and TestComplete helpers, and InitComplete also stores the slide 3
    ''' paragraph count in it for PreTest.
    ''' </summary>
    Private savedParameters As Tools.UserParameters
    ''' <summary>
    ''' Count returned by TagDesignSM in InitComplete and passed to IsSlideMasterOK in PreTest;
    ''' initialized to Nothing, which for an Integer is 0.
    ''' </summary>
    Private shapeCount As Integer = Nothing
    ''' <summary>
    ''' Result of TagSlideMasterLayout on slide 3's master layout, passed to IsSlideMasterOK in
    ''' PreTest.
    ''' </summary>
    Private shapeLayout As Integer = Nothing
    ''' <summary>
    ''' Not assigned anywhere in this class. In PreTest it is passed to IsSlideMasterOK before
    ''' CheckLayout dereferences it, so calling CheckLayout first would pass Nothing on a first run.
    ''' </summary>
    Private slideMasterLayout As CustomLayout = Nothing
    Private shapeStateJALRALOR2_3 As Tag.ShapeState
    ''' <summary>
    ''' Word index within paragraph 5, reported by IsWordOK in PreTest and used by Test to pick the
    ''' word.
    ''' </summary>
    Private wordPosition As Integer
    ''' <summary>
    ''' Paragraph 2 text of shape 2 on slide 3's master custom layout as it stood during
    ''' InitComplete; CheckLayout treats any difference as a layout edit.
    ''' </summary>
    Private initialText As String
    ''' <summary>
    ''' Opened in Init, passed to GetPresentation in PreTest and cleared in TestComplete's Finally
    ''' block.
    ''' </summary>
    Private workingPresentation As Presentation = Nothing

#End Region 'Attributes

#Region " Exception numbers "

    ''' <summary>
    ''' Numbers stamped on wrapped exceptions, one per phase or helper, so a logged error shows
    ''' where it arose.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6203_PreInit_Error = 22492554
        AU2x6203_Init_Error = 22492555
        AU2x6203_InitComplete_Error = 22492556
        AU2x6203_PreTest_Error = 22492557
        AU2x6203_Test_Error = 22492558
        AU2x6203_TestComplete_Error = 22492559
        AU2x6203_IsTextRewrite_Error = 22492560
        AU2x6203_CheckLayout_Error = 22492561
    End Enum

#End Region 'Exception numbers

#Region " Properties "

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region 'Properties

#Region " Methods "

    ''' <summary>
    ''' Reinterprets the base class's pioPaths as this component's Paths type. DirectCast throws an
    ''' InvalidCastException if the stored object is of another type, and the setter writes straight
    ''' back to the same field.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return DirectCast(Me.pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#Region " Assigned Units phase "

    ''' <summary>
    ''' Runs the readiness checks in a fixed order and stops at the first non-Ok state, so settings
    ''' are never saved when the application is missing or a dialog is still open.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Dim oState As AssignedUnit.ReadyState

        Try
            oState = My.Component.PreInit.isApplicationInstalled(Resources)
            If oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oState
            End If

            oState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            ' This snapshot is what every RestoreParamApplication call in TestComplete receives.
            savedParameters = My.Component.PreInit.SaveParamApplication(Resources)


            oState = My.Component.PreInit.FinalTasks(Resources)
            If oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oState
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU2x6203_PreInit_Error
            Trace.TraceError("Error : " & myEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw myEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the template to the working folder, opens the copy and maximizes its window, then
    ''' hands the saved parameters to the presentation-setting helpers.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim fileInfos As Base.Component.FileInfos
        Dim folderInfos As Base.Component.FolderInfos

        Try
            Dim myState As AssignedUnit.ReadyState
            myState = My.Component.Init.CommonTasks(Resources, Paths)
            If myState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                Return myState
            End If

            'Copy file template in working directory
            folderInfos = New Base.Component.FolderInfos
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.WorkingFolder(Resources)

            ' The destination name from resources is reused to open the copy below and to locate
            ' it again in PreTest.
            fileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            folderInfos.FileInfosList.Add(fileInfos)
            Base.Component.FileSystem.FileCopy(folderInfos, False)
            '----------------------------------------

            ApplicationManager.Application.Activate()

            ' Presentations.Open takes read-only false, untitled false and with-window true, so
            ' the copy opens editable under its own file name in a visible window.
            workingPresentation = ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' ActiveWindow is only touched when Open returned a presentation.
            If Not workingPresentation Is Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            'Modif Param Presentations
            My.Component.Init.SaveParamPresentation(savedParameters)

            ' Its return value is ignored, unlike the CommonTasks state checked above.
            My.Component.Init.FinalTasks(Resources, Paths, savedParameters)

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU2x6203_Init_Error
            Trace.TraceError("Error : " & myEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw myEx
        Finally
            folderInfos = Nothing
            fileInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Prepares slide 3 and records the baselines later phases compare against, then saves the file
    ''' so the tags are written to disk.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim tagHelper As New Tag()
        Dim CommonHelper As New Tools.Common()
        Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            My.Component.InitComplete.CommonTasks(workingPresentation)

            ' Shows slide 3, the exercise slide used throughout, in normal view.
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 3, True)

            My.Component.InitComplete.TagShapes(workingPresentation, 3, False)

            ' The count returned here becomes shapeCount, which IsSlideMasterOK receives in
            ' PreTest.
            shapeCount = tagHelper.TagDesignSM(workingPresentation, 0)

            ' GetMasterCustomLayout looks up the layout by the name of slide 3's custom layout;
            ' the next line calls it again with identical arguments.
            shapeLayout = tagHelper.TagSlideMasterLayout(CommonHelper.GetMasterCustomLayout(workingPresentation.Slides(3).CustomLayout.Name, workingPresentation, 1))

            ' Captures the baseline for CheckLayout from paragraph 2 of shape 2 on that layout. An
            ' index beyond the shape or paragraph counts raises a COM error, which the generic
            ' Catch wraps with the InitComplete number.
            initialText = CommonHelper.GetMasterCustomLayout(workingPresentation.Slides(3).CustomLayout.Name, workingPresentation, 1).Shapes(2).TextFrame.TextRange.Paragraphs(2).Text

            ' Counts paragraphs in shape 2 of slide 3 by position; PreTest compares this with the
            ' paragraph count of the shape found by its tag.
            savedParameters.NumberParagraph = workingPresentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs.Count

            'Save Working file
            ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            '------------------

            Dim myState As AssignedUnit.ReadyState
            ' Only a non-Ok state here ends the phase early; earlier steps report failure by
            ' throwing.
            myState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If myState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return myState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU2x6203_InitComplete_Error
            Trace.TraceError("Error : " & myEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw myEx
        Finally
            tagHelper = Nothing
            CommonHelper = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Gates Test behind a chain of checks in dependency order. Each check returns at the first
    ''' non-Ok state, so later checks can rely on the fields filled by earlier ones.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            Dim myState As AssignedUnit.ReadyState
            myState = My.Component.PreTest.CommonTasks(Resources)
            If myState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myState
            End If

            ApplicationManager.Activate(False)

            ' Locates the working copy by the destination file name from resources.
            myState = My.Component.PreTest.GetPresentation(Resources, Paths, workingPresentation, Resources.GetStringValue("File_DestinationName_1"))
            If myState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myState
            End If

            myState = My.Component.PreTest.IsPresentationActive(Resources, workingPresentation)
            If myState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myState
            End If

            myState = My.Component.PreTest.TagOk(Resources, workingPresentation)
            If myState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myState
            End If

            myState = My.Component.PreTest.SlidesOk(Resources, workingPresentation, 5)
            If myState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myState
            End If

            ' From here on, shapeStateJALRALOR2_3.ShapeIndex identifies the shape that the
            ' paragraph check and Test read on slide 3.
            myState = My.Component.PreTest.TagShapeOk(Resources, workingPresentation, 3, "JALRALOR2", shapeStateJALRALOR2_3, False)
            If myState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myState
            End If

            ' Uses the index filled by TagShapeOk just above and the count recorded in
            ' InitComplete.
            myState = My.Component.PreTest.IsNumberparagraphOK(Resources, workingPresentation, 3, shapeStateJALRALOR2_3.ShapeIndex, savedParameters.NumberParagraph)
            If myState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myState
            End If

            ' Searches paragraph 5 of shape index 2 on slide 3 for Wood and reports its position
            ' in wordPosition; Test then applies that position to the tagged shape's index.
            myState = My.Component.PreTest.IsWordOK(Resources, workingPresentation, 3, 2, 5, "Wood", wordPosition)

            If myState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myState
            End If
            '----------------------------------------

            myState = My.Component.PreTest.IsSlideMasterOK(Resources, workingPresentation, shapeCount, 3, 5, slideMasterLayout, shapeLayout)

            If myState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myState
            End If

            ' A changed layout paragraph yields ShowDialogAndStartAgain, which is returned from
            ' here together with the warning content.
            myState = CheckLayout(Resources, workingPresentation, slideMasterLayout)

            If myState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myState
            End If

            myState = My.Component.PreTest.FinalTasks(Resources)
            If myState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU2x6203_PreTest_Error
            Trace.TraceError("Error : " & myEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw myEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Answers Ok unless an exception occurs. The outcome is carried in result: score 0 with a
    ''' response message for each failure case, or 100 for success.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim wordBois As TextRange = Nothing

        Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' result is replaced even when the caller passed one in, so no earlier score or message
        ' carries over.
        result = New Interfaces.AssignedUnit.Result()

        Try
            ' wordPosition and shapeStateJALRALOR2_3 are never set in this class, so Test depends
            ' on PreTest having reached TagShapeOk and IsWordOK. A Words range can include its
            ' trailing space, which is why Trim is used below.
            wordBois = workingPresentation.Slides(3).Shapes(shapeStateJALRALOR2_3.ShapeIndex).TextFrame.TextRange.Paragraphs(5).Words(wordPosition)

            ' The trimmed word is compared with the uppercase form WOOD here and with Wood below.
            ' A word matching the uppercase form takes response A before the exact check runs.
            If wordBois.Text.Trim = "Wood".ToUpper Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Any other word, such as Woods, gives response B.
            If wordBois.Text.Trim <> "Wood" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the word is exactly Wood, and the XML check decides between
            ' response C and full marks. Example: word Wood with IsTextRewrite False gives score
            ' 100.
            If IsTextRewrite(workingPresentation) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU2x6203_Test_Error
            Trace.TraceError("Error : " & myEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw myEx
        Finally
            wordBois = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Cleans up in a fixed order: presentation settings, the working file, other files,
    ''' application settings, files in the working and template folders, the hidden-presentation
    ''' application, then final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            Dim myState As AssignedUnit.ReadyState
            myState = My.Component.TestComplete.CommonTasks(Resources)
            If myState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers folder cleanup. If that cleanup
                ' fails, its state is returned instead of the original one.
                If myState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim myState2 As AssignedUnit.ReadyState
                    myState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If myState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(savedParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return myState2
                    End If
                End If
                ' Application settings are restored on every non-Ok CommonTasks path before
                ' returning.
                My.Component.TestComplete.RestoreParamApplication(savedParameters)
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return myState
            End If

            'Restore Param Presentation
            My.Component.TestComplete.RestoreParamPresentation(savedParameters)
            '----------------------------------------

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' If this returns non-Ok, the phase ends before the application settings below are
            ' restored.
            myState = My.Component.TestComplete.CloseOtherFiles(Resources)

            If myState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return myState
            End If

            'Restore Param Application
            My.Component.TestComplete.RestoreParamApplication(savedParameters)
            '----------------------------------------

            myState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)

            If myState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return myState
            End If

            ' Reached only after the folder cleanup returned Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            myState = My.Component.TestComplete.FinalTasks(Resources, Paths)

            If myState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return myState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU2x6203_TestComplete_Error
            Trace.TraceError("Error : " & myEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw myEx
        Finally
            ' The Finally runs on every exit, including early returns, so a later Test call would
            ' meet Nothing references until Init and PreTest run again.
            workingPresentation = Nothing
            shapeStateJALRALOR2_3 = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region 'Assigned Units phase

#Region " Functions "

    'Checks the XML file to see if the text "Wood" has been rewritten by the user.
    Private Function IsTextRewrite(checkedPresentation As Presentation) As Boolean
        ' Writes a flat XML copy of the presentation and finds the second shape element in slide
        ' 3's part. It then walks that shape's text runs until it meets one whose text is Wood,
        ' recording whether that run's first child has a dirty attribute.
        Dim xmlDoc As New XmlDocument()
        Dim nsmgr As XmlNamespaceManager = Nothing
        Dim navigator As XPath.XPathNavigator = Nothing
        Dim expression As XPath.XPathNodeIterator = Nothing
        Dim xmlIterator As XPath.XPathNodeIterator = Nothing
        ' Fixed file name in the working folder, so every call writes to the same path.
        Dim xmlPath As String = Paths.WorkingFolder(Resources) & "\PowerPoint.xml"

        Dim IsDiry As Boolean = False
        Dim TextRewrite As Boolean = False

        Tracehelp.DebutTrace(Me.GetType.ToString(), "IsTextRewrite")

        Try
            ' ppSaveAsXMLPresentation writes a single XML package document whose parts appear as
            ' pkg:part elements, which the XPath below navigates.
            checkedPresentation.SaveCopyAs(xmlPath, PpSaveAsFileType.ppSaveAsXMLPresentation)
            ' With no resolver, Load does not fetch external DTDs or entities.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(xmlPath)
            nsmgr = New XmlNamespaceManager(xmlDoc.NameTable)
            ' XPath needs a prefix even for a default namespace, so pkg is bound to the root
            ' element's namespace URI.
            nsmgr.AddNamespace("pkg", xmlDoc.DocumentElement.NamespaceURI)
            navigator = xmlDoc.CreateNavigator()
            ' Selects the inline XML of the part named /ppt/slides/slide3.xml. If the part is
            ' absent, both flags stay False and the function returns True.
            expression = navigator.Select("/pkg:package/pkg:part[@pkg:name='/ppt/slides/slide3.xml']/pkg:xmlData", nsmgr)
            If expression.MoveNext() Then
                ' Moves from pkg:xmlData to its first element child, the slide root, whose
                ' namespace declarations supply the p and a prefixes.
                expression.Current.MoveToChild(XPath.XPathNodeType.Element)
                nsmgr.AddNamespace("p", expression.Current.GetNamespace("p"))
                nsmgr.AddNamespace("a", expression.Current.GetNamespace("a"))
                ' sp[2] is the second p:sp element directly under spTree, counted by position in
                ' the XML rather than by PowerPoint shape index.
                xmlIterator = expression.Current.Select("p:cSld/p:spTree/p:sp[2]/p:txBody", nsmgr)
                If xmlIterator.MoveNext() Then
                    Dim r As XmlReader = xmlIterator.Current.ReadSubtree()
                    While r.Read()
                        ' r.Name includes the prefix as written in the file, so only runs
                        ' serialized with the a prefix match.
                        If r.Name = "a:r" Then
                            ' Advances to the run's first child, normally a:rPr, where the dirty
                            ' attribute is read.
                            r.Read()
                            IsDiry = (r.GetAttribute("dirty") IsNot Nothing)
                            ' Skips to the run's a:t sibling; ReadElementContentAsString then
                            ' reads its text and moves past it.
                            r.ReadToNextSibling("a:t")
                            ' The first run whose text is exactly Wood ends the scan; runs with
                            ' other text leave TextRewrite unchanged.
                            If r.ReadElementContentAsString() = "Wood" Then
                                TextRewrite = IsDiry
                                Exit While
                            End If
                        End If
                    End While
                End If
            End If
            Tracehelp.FinTrace(Me.GetType.ToString(), "IsTextRewrite")
            ' Returns the negation: True when no Wood run was found or the found run had no dirty
            ' attribute, and False only when it had one. Example: dirty="0" still counts as
            ' present and gives False.
            Return Not TextRewrite

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "IsTextRewrite")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du fichier XML", ex)
            myEx.ErrorNumber = enuExceptionNumber.AU2x6203_IsTextRewrite_Error
            Trace.TraceError("Error : " & myEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "IsTextRewrite")
            Throw myEx
        Finally
            xmlDoc = Nothing
            nsmgr = Nothing
            navigator = Nothing
            expression = Nothing
            xmlIterator = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Compares paragraph 2 of shape 2 on the given layout with initialText captured in
    ''' InitComplete. Any difference, even in whitespace, returns ShowDialogAndStartAgain carrying
    ''' the warning message.
    ''' </summary>
    Private Function CheckLayout(resourceManager As Client.Plugin.Base.V1.ResourceManager, checkedPresentation As Presentation, layoutToCheck As CustomLayout) As AssignedUnit.ReadyState
        Dim messageBoxContent As New V1.Forms.MessageBoxContent

        Tracehelp.DebutTrace(Me.GetType.ToString(), "CheckLayout")

        Try
            ' The message box content is built before the comparison and attached to both returned
            ' states.
            With messageBoxContent
                .Message = resourceManager.GetStringValue("General_Message_N")
                .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                .Buttons = Windows.Forms.MessageBoxButtons.OK
                .Icon = Windows.Forms.MessageBoxIcon.Exclamation
            End With

            ' A Nothing layoutToCheck raises an exception here, which the generic Catch wraps with
            ' the CheckLayout number.
            If layoutToCheck.Shapes(2).TextFrame.TextRange.Paragraphs(2).Text <> initialText Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "CheckLayout", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
            End If

            Tracehelp.FinTrace(Me.GetType.ToString(), "CheckLayout", "OK")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok, messageBoxContent)

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "CheckLayout")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase de la fonction CheckLayout de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU2x6203_CheckLayout_Error
            Trace.TraceError("Error : " & myEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "CheckLayout")
            Throw myEx
        End Try
    End Function

#End Region 'Functions

#End Region 'Methods

End Class 'AU2x6203
