' Grades one PowerPoint exercise: it copies a source presentation into a working folder, opens it,
' records a baseline from slide 3 and that slide's master layout, and then checks that a word in
' paragraph 5 of the tagged text shape reads "Wood". The overridden phases share state through
' fields. PreInit saves application settings, Init opens the presentation, and InitComplete tags
' shapes and captures the baseline values. PreTest validates the document and locates the word,
' Test scores it, and TestComplete restores settings and closes files. Each phase reads fields set
' by earlier ones, so the phases only work in the order PreInit, Init, InitComplete, PreTest,
' Test, TestComplete.
Imports TelbeFen.Mediaplus.Client.Plugin.V1
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools

Friend Class AU2x8203
  Inherits AssignedUnitModel

#Region "Declaration"

  ''' <summary>
  ''' Error numbers attached to wrapped exceptions, one per method that wraps. The values run
  ''' consecutively from 74531580, so the number in a trace shows which phase failed.
  ''' </summary>
  Friend Enum enuExceptionNumber
    AU2x8203_preinit_error = 74531580
    AU2x8203_init_error = 74531581
    AU2x8203_initcomplete_error = 74531582
    AU2x8203_pretest_error = 74531583
    AU2x8203_test_error = 74531584
    AU2x8203_testcomplete_error = 74531585
    AU2x8203_istextrewrite_error = 74531586
    AU2x8203_checklayout_error = 74531587
  End Enum

  ''' <summary>
  ''' Filled by PreInit from the application's current settings. InitComplete also stores the
  ''' baseline paragraph count in it, which PreTest compares against. TestComplete uses it to
  ''' restore the application and presentation settings.
  ''' </summary>
  Private userParameters As Tools.UserParameters
  ''' <summary>
  ''' Set by TagDesignSM in InitComplete and handed to IsSlideMasterOK in PreTest, so the master
  ''' check is made against the count captured before the user edited anything.
  ''' </summary>
  Private shapeCount As Integer = 0
  ''' <summary>
  ''' Result of TagSlideMasterLayout on slide 3's master layout in InitComplete. Like shapeCount, it
  ''' is only consumed by IsSlideMasterOK.
  ''' </summary>
  Private shapeLayout As Integer = 0
  ''' <summary>
  ''' Starts as Nothing. It is passed to IsSlideMasterOK, and then CheckLayout reads its shapes, so
  ''' CheckLayout must never be called before that check.
  ''' </summary>
  Private customlayout As Microsoft.Office.Interop.PowerPoint.CustomLayout = Nothing

  ''' <summary>
  ''' Describes the "JALRALOR2" shape on slide 3 as found by TagShapeOk. Its ShapeIndex is what
  ''' IsNumberparagraphOK and Test use to reach the shape. TestComplete clears it.
  ''' </summary>
  Private shapeStateJALRALOR2_3 As Tools.Tag.ShapeState
  ''' <summary>
  ''' Passed to IsWordOK in PreTest and then used by Test as the word index inside paragraph 5, so
  ''' Test depends on PreTest having run.
  ''' </summary>
  Private wordPosition As Integer
  ''' <summary>
  ''' Text of paragraph 2 in shape 2 of the master custom layout, captured in InitComplete.
  ''' CheckLayout compares the live layout against it to detect edits to the master.
  ''' </summary>
  Private initialText As String

  Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#End Region

#Region "Interface IAssignedUnit"

  Public Overrides ReadOnly Property Guid() As System.Guid
    Get
    End Get
  End Property

#End Region

#Region "Accesseur"

  Protected Property Paths() As Component.Paths
    Get
      Return pioPaths
    End Get
    Set(ByVal value As Component.Paths)
      pioPaths = value
    End Set
  End Property

#End Region

#Region "Interface IAssignedUnitEvents"

  Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
    ' From here on, each method follows the same pattern. It returns the first non-Ok ReadyState
    ' from a check, which skips the base call. It rethrows WindowsApplicationException unchanged
    ' and wraps anything else with this class's error number. Only a fully successful run returns
    ' the base implementation's state.
    Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

    Try
      'Connexion à l'application
      Dim rs As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
      If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return rs
      End If

      rs = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
      If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return rs
      End If

      Dim param_string As String = Resources.ApplicationProcessName
      My.Component.PreInit.CommonTasks(param_string, Resources, Paths, Nothing)

      ' Must run before Init and InitComplete, which both dereference userParameters.
      userParameters = My.Component.PreInit.SaveParamApplication(Resources)

      rs = My.Component.PreInit.FinalTasks(Resources)
      If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return rs
      End If
    Catch ex As Common.Exceptions.WindowsApplicationException
      Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw
    Catch ex As Exception
      Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, _
                                  ex)
      newEx.ErrorNumber = enuExceptionNumber.AU2x8203_preinit_error
      Trace.TraceError("Error : " & newEx.ToString)
      Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw newEx
    End Try

    Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

    Return MyBase.PreInit
  End Function

  Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
    Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")
    Dim fileParam As Client.Plugin.Base.Component.FileInfos

    Try
      Dim rs As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
      If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
        Return rs
      End If
      ' The destination folder Paths(Resources) is the same folder that IsTextRewrite later writes
      ' PowerPoint.xml into and that TestComplete closes files in.
      Dim foldersParam As Client.Plugin.Base.Component.FolderInfos = New Client.Plugin.Base.Component.FolderInfos() With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Resources)}
      fileParam = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
      foldersParam.FileInfosList.Add(fileParam)
      ' The working copy is named by File_DestinationName_1. The same resource key is used below
      ' to open it and in PreTest to find it again.
      Client.Plugin.Base.Component.FileSystem.FileCopy(foldersParam, False)

      My.Component.ApplicationManager.Application.Activate()
      presentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)
      ' Maximising is skipped if openFile returned Nothing, but the later phases still dereference
      ' presentation. A missing file therefore surfaces as a wrapped exception in InitComplete.
      If presentation IsNot Nothing Then
        My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
      End If
      My.Component.Init.SaveParamPresentation(userParameters)

      My.Component.Init.FinalTasks(Resources, Paths, userParameters)

    Catch ex As Common.Exceptions.WindowsApplicationException
      Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
      Throw
    Catch ex As Exception
      Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _
                                      ex)
      newEx.ErrorNumber = enuExceptionNumber.AU2x8203_init_error
      Trace.TraceError("Error : " & newEx.ToString)
      Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
      Throw newEx
    Finally
      ' Runs on every exit path, including the rethrows above.
      fileParam = Nothing
    End Try
    Tracehelp.FinTrace(Me.GetType.ToString(), "Init")

    Return MyBase.Init()
  End Function

  Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
    Dim tagHelper As Tools.Tag = New Tools.Tag
    Dim commonHelper As Tools.Common = New Tools.Common
    Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
    Try

      My.Component.InitComplete.CommonTasks(presentation)

      ' Switches to normal view on slide 3, the only slide whose content this unit inspects.
      My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)

      ' Tags the shapes of slide 3 so TagShapeOk can find "JALRALOR2" during PreTest.
      My.Component.InitComplete.TagShapes(presentation, 3, False)

      ' The baseline values below are taken from the untouched copy. PreTest and CheckLayout later
      ' compare the user's edited presentation against them.
      shapeCount = tagHelper.TagDesignSM(presentation, 0)
      ' The master layout is looked up by the name of slide 3's custom layout, so it is the layout
      ' actually applied to that slide.
      shapeLayout = tagHelper.TagSlideMasterLayout(commonHelper.GetMasterCustomLayout(presentation.Slides(3).CustomLayout.Name, presentation, 1))
      ' Reads the same layout twice, once here and once above. Shape 2, paragraph 2 must exist in
      ' that layout, or this throws and the phase fails with the initcomplete error number.
      initialText = commonHelper.GetMasterCustomLayout(presentation.Slides(3).CustomLayout.Name, presentation, 1).Shapes(2).TextFrame.TextRange.Paragraphs(2).Text

      ' Baseline paragraph count of slide 3's shape 2. IsNumberparagraphOK compares the tagged
      ' shape against it, for example rejecting the attempt if the user added or removed a
      ' paragraph.
      userParameters.NumberParagraph = presentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs.Count

      ' Runs PowerPoint's own Save command on the active presentation, so the tags and baseline
      ' state are written to the working file.
      My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

      Dim rs As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
      If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return rs
      End If
    Catch ex As Common.Exceptions.WindowsApplicationException
      Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Throw
    Catch ex As Exception
      Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _
                                                ex)
      newEx.ErrorNumber = enuExceptionNumber.AU2x8203_initcomplete_error
      Trace.TraceError("Error : " & newEx.ToString)
      Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Throw newEx
    Finally
      ' Released on every exit path, including thrown exceptions.
      tagHelper = Nothing
      commonHelper = Nothing
    End Try
    Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

    Return MyBase.InitComplete()

  End Function

#End Region

#Region "Interface IAssignedUnitTests"

  Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
    Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")

    Try

      ' Each check below can end PreTest early. The order matters because later checks rely on
      ' values produced by earlier ones.
      Dim rs As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
      If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return rs
      End If

      My.Component.ApplicationManager.Activate(False)

      ' Passes the presentation field along with the destination file name, so the check is made
      ' against the working copy opened in Init.
      rs = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
      If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return rs
      End If

      rs = My.Component.PreTest.IsPresentationActive(Resources, presentation)
      If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return rs
      End If

      rs = My.Component.PreTest.TagOk(Resources, presentation)
      If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return rs
      End If

      rs = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
      If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return rs
      End If

      ' The False argument matches the one given to TagShapes in InitComplete.
      rs = My.Component.PreTest.TagShapeOk(Resources, presentation, 3, "JALRALOR2", shapeStateJALRALOR2_3, False)
      If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return rs
      End If

      ' Needs shapeStateJALRALOR2_3, so it must stay after TagShapeOk.
      rs = My.Component.PreTest.IsNumberparagraphOK(Resources, presentation, 3, shapeStateJALRALOR2_3.ShapeIndex, userParameters.NumberParagraph)
      If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return rs
      End If

      ' Looks for "Wood" on slide 3. Test later reads word wordPosition of paragraph 5 in the
      ' tagged shape, so this call must come before Test.
      rs = My.Component.PreTest.IsWordOK(Resources, presentation, 3, 2, 5, "Wood", wordPosition)
      If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return rs
      End If

      ' Compares against shapeCount and shapeLayout captured in InitComplete.
      rs = My.Component.PreTest.IsSlideMasterOK(Me.Resources, presentation, shapeCount, 3, 5, customlayout, shapeLayout)
      If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return rs
      End If

      ' Must follow IsSlideMasterOK, because customlayout is handed to that call before
      ' CheckLayout reads its second shape.
      rs = CheckLayout(Resources, presentation, customlayout)
      If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return rs
      End If

      rs = My.Component.PreTest.FinalTasks(Resources)
      If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return rs
      End If
    Catch ex As Common.Exceptions.WindowsApplicationException
      Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw
    Catch ex As Exception
      Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, _
                                  ex)
      newEx.ErrorNumber = enuExceptionNumber.AU2x8203_pretest_error
      Trace.TraceError("Error : " & newEx.ToString)
      Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw newEx
    End Try

    Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

    Return MyBase.PreTest
  End Function

  Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
    Dim text As Microsoft.Office.Interop.PowerPoint.TextRange = Nothing
    Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
    ' A fresh Result is created on every call, so no score or message from a previous attempt
    ' survives.
    result = New Client.Plugin.Interfaces.AssignedUnit.Result
    Try

      ' Picks a single word by index from paragraph 5 of the shape located by TagShapeOk. If that
      ' shape or word no longer exists, the exception is wrapped with the test error number.
      text = presentation.Slides(3).Shapes(shapeStateJALRALOR2_3.ShapeIndex).TextFrame.TextRange.Paragraphs(5).Words(wordPosition)
      ' Trim removes surrounding whitespace such as a trailing space kept with the word. This
      ' first branch catches a word equal to the all-capital form "WOOD" and scores 0.
      If text.Text.Trim = "Wood".ToUpper Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_SRF")
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Anything other than the exact text "Wood" scores 0 with response B. For example, "wood" is
      ' not "WOOD" and not "Wood", so it lands here.
      If text.Text.Trim <> "Wood" Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_B")
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Only reached when the word reads exactly "Wood". The result then depends on the run markup
      ' found in the saved XML.
      If IsTextRewrite(presentation) Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_C")
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' The full score is reached only when none of the three failure branches returned.
      result.Score = 100
      result.Message = Resources.HtmlWellDone

    Catch ex As Common.Exceptions.WindowsApplicationException
      Tracehelp.FinTrace(Me.GetType.ToString, "Test")
      Throw
    Catch ex As Exception
      Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, _
                                 ex)
      newEx.ErrorNumber = enuExceptionNumber.AU2x8203_test_error
      Trace.TraceError("Error : " & newEx.ToString)
      Tracehelp.FinTrace(Me.GetType.ToString, "Test")
      Throw newEx
    Finally
      ' Released on every exit path, including the early returns inside the Try.
      text = Nothing
    End Try
    Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
  End Function

  Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
    Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
    Try

      ' When the common tasks fail, only application settings are restored before returning, not
      ' presentation settings. A None state additionally triggers an attempt to close every file
      ' in the working and template folders.
      Dim rs As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

      If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        If rs.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
          Dim closeState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
          If closeState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            ' Restores settings even when closing fails, so the application is not left with this
            ' unit's settings.
            My.Component.TestComplete.RestoreParamApplication(userParameters)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return closeState
          End If
        End If
        My.Component.TestComplete.RestoreParamApplication(userParameters)
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return rs
      End If

      ' Presentation settings are restored before the working file is closed, while the
      ' presentation is still open.
      My.Component.TestComplete.RestoreParamPresentation(userParameters)

      My.Component.TestComplete.CloseWorkingFile(Resources, 1)

      ' If closing other files fails, the method returns here, before RestoreParamApplication and
      ' the later cleanup run.
      rs = My.Component.TestComplete.CloseOtherFiles(Resources)
      If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return rs
      End If

      My.Component.TestComplete.RestoreParamApplication(userParameters)

      rs = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
      If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return rs
      End If

      ' The remaining steps run only after every earlier cleanup step reported Ok.
      My.Component.TestComplete.QuitAppForHiddenPresentation()

      rs = My.Component.TestComplete.FinalTasks(Resources, Paths)
      If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return rs
      End If
    Catch ex As Common.Exceptions.WindowsApplicationException
      Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw
    Catch ex As Exception
      Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, _
                                   ex)
      newEx.ErrorNumber = enuExceptionNumber.AU2x8203_testcomplete_error
      Trace.TraceError("Error : " & newEx.ToString)
      Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw newEx
    Finally
      ' The Finally block runs on every return, including early ones. This clears the presentation
      ' and shape state so that nothing from this run is reused by a later one.
      presentation = Nothing
      shapeStateJALRALOR2_3 = Nothing
    End Try
    Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
    Return MyBase.TestComplete
  End Function

#End Region

#Region "Methode Private"

  ''' <summary>
  ''' Saves a copy of the presentation as a single-file XML package and inspects the text body of
  ''' the second p:sp element on slide 3. It returns False only when the first run whose text
  ''' contains "Wood" has a "dirty" attribute on the node read right after the run start. In every
  ''' other case it returns True, including when the slide, shape or word is not found.
  ''' </summary>
  Private Function IsTextRewrite(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Boolean
    Dim xmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
    Dim nsmgr As Xml.XmlNamespaceManager = Nothing
    Dim ps As Xml.XPath.XPathNodeIterator = Nothing
    Dim xi As Xml.XPath.XPathNodeIterator = Nothing
    ' Written into the working folder from Init. Each call overwrites the previous copy.
    Dim filePath As String = Paths(Resources) & "\PowerPoint.xml"
    Dim rewrite As Boolean = False
    Dim IsTextRewriteFlag As Boolean = False

    Tracehelp.DebutTrace(Me.GetType.ToString, "IsTextRewrite")

    Try
      ' SaveCopyAs leaves the open presentation and its file name unchanged, so later phases keep
      ' working on the original file.
      presentation.SaveCopyAs(filePath, Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsXMLPresentation)
      ' With no resolver, Load does not fetch external DTDs or entities referenced by the file.
      xmlDoc.XmlResolver = Nothing
      xmlDoc.Load(filePath)
      nsmgr = New Xml.XmlNamespaceManager(xmlDoc.NameTable)

      ' The package namespace is taken from the root element rather than hard-coded, so the pkg
      ' prefix matches whatever the saved file declares.
      nsmgr.AddNamespace("pkg", xmlDoc.DocumentElement.NamespaceURI)

      ' Obtient le Xpath iterator du root de la NodeList
      ps = xmlDoc.CreateNavigator().Select("/pkg:package/pkg:part[@pkg:name='/ppt/slides/slide3.xml']/pkg:xmlData", nsmgr)

      'Permet de se positionner sur la balise <pkg:xmlData>
      If ps.MoveNext Then

        ' Steps from pkg:xmlData to the slide's root element. The p and a prefixes are then bound
        ' to the namespaces declared there.
        ps.Current.MoveToChild(Xml.XPath.XPathNodeType.Element)
        nsmgr.AddNamespace("p", ps.Current.GetNamespace("p"))
        nsmgr.AddNamespace("a", ps.Current.GetNamespace("a"))

        ' XPath positions are 1-based, so sp[2] is the second p:sp child of the shape tree.
        xi = ps.Current.Select("p:cSld/p:spTree/p:sp[2]/p:txBody", nsmgr)

        If xi.MoveNext Then
          Dim xr As System.Xml.XmlReader = xi.Current.ReadSubtree
          While xr.Read
            If xr.Name = "a:r" Then
              ' Advances to the node right after the run start and reads its "dirty" attribute.
              ' Only a run whose text contains "Wood" lets that value decide the result.
              xr.Read()
              rewrite = xr.GetAttribute("dirty") IsNot Nothing
              xr.ReadToNextSibling("a:t")
              ' ReadElementContentAsString reads the run's text and moves past it. The loop stops
              ' at the first match, so later runs containing "Wood" are ignored.
              If xr.ReadElementContentAsString.Contains("Wood") Then
                IsTextRewriteFlag = rewrite
                Exit While
              End If
            End If
          End While
        End If
      End If
      Tracehelp.FinTrace(Me.GetType.ToString, "IsTextRewrite")
      ' Inverted on return. For example, a matching run with the dirty attribute gives
      ' IsTextRewriteFlag True and a result of False, so Test awards the full score.
      Return Not IsTextRewriteFlag
    Catch ex As Common.Exceptions.WindowsApplicationException
      Tracehelp.FinTrace(Me.GetType.ToString, "IsTextRewrite")
      Throw
    Catch ex As Exception
      Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du fichier XML", _
                                                                    ex)
      newEx.ErrorNumber = enuExceptionNumber.AU2x8203_istextrewrite_error
      Trace.TraceError("Error : " & newEx.ToString)
      Tracehelp.FinTrace(Me.GetType.ToString, "IsTextRewrite")
      Throw newEx
    Finally
      xmlDoc = Nothing
      nsmgr = Nothing
      ps = Nothing
      xi = Nothing
    End Try
  End Function

  ''' <summary>
  ''' Returns ShowDialogAndStartAgain, together with a warning message box, when paragraph 2 of the
  ''' layout's second shape no longer equals initialText from InitComplete. Otherwise it returns Ok
  ''' carrying the same unused message content.
  ''' </summary>
  Private Function CheckLayout(ByVal resourceManager As Client.Plugin.Base.V1.ResourceManager, _
                            ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, _
                            ByVal layoutToCheck As Microsoft.Office.Interop.PowerPoint.CustomLayout) As Client.Plugin.Base.AssignedUnit.ReadyState

    Dim messageUp As Client.Plugin.Base.V1.Forms.MessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
    Tracehelp.DebutTrace(Me.GetType.ToString, "CheckLayout")
    Try
      messageUp.Message = resourceManager.GetStringValue("General_Message_N")
      messageUp.Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
      messageUp.Buttons = System.Windows.Forms.MessageBoxButtons.OK
      messageUp.Icon = System.Windows.Forms.MessageBoxIcon.Exclamation

      ' The comparison is on the full paragraph text, so any change, even in whitespace, counts as
      ' an edit.
      If layoutToCheck.Shapes(2).TextFrame.TextRange.Paragraphs(2).Text <> initialText Then
        Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout", "ShowDialogAndStartAgain")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageUp)
      End If

      Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout", "OK")
      Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok, messageUp)
    Catch ex As Common.Exceptions.WindowsApplicationException
      Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout")
      Throw
    Catch ex As Exception
      Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de la fonction CheckLayout de la classe : " & Me.GetType.ToString, _
                                                                    ex)
      newEx.ErrorNumber = enuExceptionNumber.AU2x8203_checklayout_error
      Trace.TraceError("Error : " & newEx.ToString)
      Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout")
      Throw newEx
    End Try
  End Function

#End Region

End Class
