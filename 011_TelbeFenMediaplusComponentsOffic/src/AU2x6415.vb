' Runs one graded PowerPoint exercise through the lifecycle overrides PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, each returning a ReadyState where the first helper step that is
' not Ok is returned at once and only full success falls through to the base implementation. Init
' copies a source file into the working folder and opens it, and the resulting presentation field
' is shared with the later phases until TestComplete clears it. Application settings captured in
' PreInit are handed to Init and restored in TestComplete, so the phases depend on running in that
' order. Test grades the learner by saving a flat XML copy of the presentation, following slide
' 3's relationships to its diagram layout, colour and quick style parts, and comparing their
' identifiers with expected values. Any exception other than WindowsApplicationException is
' wrapped with a phase-specific number from enuExceptionNumber.
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Xml.XPath

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.Behavior
Imports TelbeFen.Common.Collections
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools

Imports ppt = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' Assessment unit whose state lives in two fields: the user's saved application settings and the
''' presentation being graded.
''' </summary>
Friend Class AU2x6415
    Inherits AssignedUnitModel

#Region " Déclaration des variables "
    Private userParams As Tools.UserParameters
    ''' <summary>
    ''' Set by Presentations.Open in Init, passed to every PreTest check and to StyleSmartArtOk, and
    ''' reset to Nothing in TestComplete's Finally block.
    ''' </summary>
    Private presentation As ppt.Presentation = Nothing
#End Region

#Region " Constructeur "
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region " Propriétés "
    ''' <summary>
    ''' Returns System.Guid.Empty instead of a value that belongs to this unit.
    ''' </summary>
    Public Overrides ReadOnly Property [Guid]() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property
    ''' <summary>
    ''' Typed view over the inherited pioPaths field; if pioPaths holds an object of an incompatible
    ''' type, the CType in the getter throws InvalidCastException.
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

#Region " Méthodes qui peuvent être modifiées "
    ''' <summary>
    ''' Checks run in a fixed order: application installed, dialog box closed, common setup,
    ''' settings capture, final tasks. The first ReadyState that is not Ok goes back to the caller,
    ''' and MyBase.PreInit is reached only after every check passes.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim state As Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return state
            End If

            state = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return state
            End If

            ' No ReadyState comes back from this call, so it cannot short-circuit the phase; only
            ' a thrown exception stops it.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            ' The settings must be captured here, before Init changes anything, because
            ' TestComplete restores exactly this object.
            userParams = My.Component.PreInit.SaveParamApplication(Resources)

            state = My.Component.PreInit.FinalTasks(Resources)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return state
            End If

        Catch wap As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException are rethrown unchanged with
            ' Throw, which keeps the original stack trace and error number.
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As System.Exception
            ' Any other exception is wrapped with the PreInit number, logged through
            ' Trace.TraceError and rethrown, so callers see only WindowsApplicationException from
            ' this phase.
            Dim wap As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            wap.ErrorNumber = enuExceptionNumber.AU2x6415_PreInit_Error
            Trace.TraceError("Error : " & wap.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw wap
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Prepares the working copy. It runs the common init checks, copies one file into the working
    ''' folder, opens that copy in PowerPoint, maximises its window and then records presentation
    ''' settings against userParams.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim fi As FileInfos = Nothing
        Dim fis As FolderInfos = Nothing

        Try
            Dim state As Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return state
            End If

            ' One FolderInfos entry maps the resource-named source file in Paths.SourceFilePath to
            ' the resource-named destination in the working folder, so the learner edits a copy
            ' and never the source.
            fis = New FolderInfos
            fis.SourceFolder = Paths.SourceFilePath
            fis.DestinationFolder = Paths.WorkingFolder(Resources)
            fi = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fis.FileInfosList.Add(fi)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(fis, False)

            My.Component.ApplicationManager.Application.Activate()

            ' Presentations.Open takes ReadOnly, Untitled and WithWindow in that order. The values
            ' False, False and True open the copy editable, under its own file name, in a visible
            ' window.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' The window is maximised only when Open returned an object; the ActiveWindow access
            ' assumes the window just opened is the active one.
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            My.Component.Init.SaveParamPresentation(userParams)

            My.Component.Init.FinalTasks(Resources, Paths, userParams)

        Catch wap As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As System.Exception
            Dim wap As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            wap.ErrorNumber = enuExceptionNumber.AU2x6415_Init_Error
            Trace.TraceError("Error : " & wap.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw wap

        Finally
            ' Both locals are released in Finally, so this runs whether the copy or open step
            ' succeeded or threw.
            fis = Nothing
            fi = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Puts the opened presentation into its starting state: common tasks, slide activation in
    ''' normal view, shape tagging, then a save so the tags are stored in the working file.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            My.Component.InitComplete.CommonTasks(presentation)

            ' The 3 here matches the slide index that PreTest reads with Slides(3) and that
            ' StyleSmartArtOk reads as slide3.xml.rels.
            My.Component.InitComplete.ActiveSlide(ppt.PpViewType.ppViewNormal, 3, True)

            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 3, False)

            ' ExecuteMso("FileSave") runs PowerPoint's built-in Save command on the active
            ' presentation, which writes the tags added just above into the working file.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim state As Base.AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return state
            End If

        Catch wap As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As System.Exception
            Dim wap As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            wap.ErrorNumber = enuExceptionNumber.AU2x6415_InitComplete_Error
            Trace.TraceError("Error : " & wap.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw wap
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Validates the learner's file before grading. Each check can return a state other than Ok,
    ''' such as a dialog to show, and the SmartArt node check returns ShowDialogAndStartAgain with a
    ''' prepared warning message.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim mbc As New MessageBoxContent
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim state As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            ' PowerPoint is brought forward before the presentation is looked up again by its
            ' destination file name on the next call.
            My.Component.ApplicationManager.Activate(False)

            state = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            state = My.Component.PreTest.TagOk(Resources, presentation)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            state = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            ' Confirms that the tagged object on slide 3 is still in place. The tag text and the
            ' resource name Var_ObjectName3 are passed through to the helper as given.
            state = My.Component.PreTest.ObjectDeletedOrAdded(Resources, presentation, 3, "JALRALOR2", True, Tools.enuTypeObject.Forme, Resources.GetBaseStringValue("Var_ObjectName3"))
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            ' Checks the second shape on slide 3 for a SmartArt diagram with no nodes before Test
            ' reads the diagram XML. Any COM error raised by this access falls through to the
            ' generic handler and is reported with the PreTest number.
            If CType(presentation.Slides(3), ppt.Slide).Shapes(2).SmartArt.Nodes.Count = 0 Then

                With mbc
                    .Message = Resources.GetStringValue("General_Message_D")
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Windows.Forms.MessageBoxButtons.OK
                    .Icon = Windows.Forms.MessageBoxIcon.Exclamation
                End With
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest", "ShowDialogAndStartAgain")
                ' The message box content goes back inside the ReadyState instead of being shown
                ' here, which leaves display and restart to the caller.
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mbc)
            End If


            state = My.Component.PreTest.FinalTasks(Resources)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

        Catch wap As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As System.Exception
            Dim wap As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            wap.ErrorNumber = enuExceptionNumber.AU2x6415_PreTest_Error
            Trace.TraceError("Error : " & wap.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw wap
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the diagram with three ordered checks: layout type, then colours, then quick style.
    ''' The first failure sets Score 0 and its own message. The returned ReadyState is Ok either
    ''' way, so the grade travels only in the ByRef result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        Dim objShapeState As New Tools.Tag.ShapeState
        Dim objReturn As New StyleSmartArtValid()
        Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' A fresh Result object replaces whatever the caller passed in, so stale scores never
        ' carry over.
        result = New Interfaces.AssignedUnit.Result
        Try

            ' StyleSmartArtOk computes all three flags in one pass, but only the first false flag
            ' is reported. For example, wrong colours with a wrong style give Html_Response_B and
            ' no score for style.
            objReturn = StyleSmartArtOk(presentation)

            If Not objReturn.TypeDiagramOk Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If Not objReturn.ColorOk Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If Not objReturn.StyleOk Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This line is reached only when all three flags are still True from the all-True
            ' initialisation in StyleSmartArtOk.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch wap As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As System.Exception
            Dim wap As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            wap.ErrorNumber = enuExceptionNumber.AU2x6415_Test_Error
            Trace.TraceError("Error : " & wap.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw wap
        Finally
            objShapeState = Nothing
            objReturn = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Tears the exercise down along one of two paths. If the common tasks are not Ok, it may close
    ''' files in the folders and restores application settings before returning that state. If they
    ''' are Ok, it restores presentation settings, closes files, restores application settings,
    ''' closes folder files, quits a hidden PowerPoint and runs the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim state As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state is handled as a case that still needs the working and template
                ' folders closed. If that close fails, its own state replaces the original one.
                If state.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim state2 As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If state2.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        ' Application settings are restored on both early-return paths of this
                        ' branch, before control goes back to the caller.
                        My.Component.TestComplete.RestoreParamApplication(userParams)
                        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return state2
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(userParams)

                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            Else
                ' Presentation settings are restored while the working file is still open, because
                ' the next call closes it.
                My.Component.TestComplete.RestoreParamPresentation(userParams)

                My.Component.TestComplete.CloseWorkingFile(Resources, 1)

                state = My.Component.TestComplete.CloseOtherFiles(Resources)
                If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                    Return state
                End If
                ' This restore follows the file closing steps, so an early return from
                ' CloseOtherFiles leaves this line unreached.
                My.Component.TestComplete.RestoreParamApplication(userParams)

                state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                    Return state
                End If

                My.Component.TestComplete.QuitAppForHiddenPresentation()

                state = My.Component.TestComplete.FinalTasks(Resources, Paths)
                If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                    Return state
                End If
            End If

        Catch wap As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As System.Exception
            Dim wap As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            wap.ErrorNumber = enuExceptionNumber.AU2x6415_TestComplete_Error
            Trace.TraceError("Error : " & wap.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw wap
        Finally
            ' Clearing the field in Finally means no path out of TestComplete, including a thrown
            ' exception, keeps the old presentation reference.
            presentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Méthodes privées "
    ''' <summary>
    ''' Saves a copy of the presentation in the flat XML format, in which every package part is a
    ''' pkg:part element named by its part path. It then reads slide 3's relationship part to find
    ''' the diagram layout, colour and quick style parts, extracts each part's uniqueId and first
    ''' category type, and compares them with fixed expected values.
    ''' </summary>
    Private Function StyleSmartArtOk(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation) As StyleSmartArtValid

        Dim xmlDoc As New XmlDocument
        Dim ns As XmlNamespaceManager = Nothing
        Dim xpathNav As XPath.XPathNavigator = Nothing
        Dim xNodeIterat As XPath.XPathNodeIterator = Nothing
        Dim xnav As XPath.XPathNavigator = Nothing
        Dim reader As XmlReader = Nothing
        ' The XML copy is written to the working folder under a fixed name, so each call writes to
        ' the same path.
        Dim strDoc As String = (CType(Paths, TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)).WorkingFolder(Resources) & "\" & "PowerPoint.xml"
        Dim strLayoutPartName As String = ""
        Dim strColorsPartName As String = ""
        Dim strQuickStylePartName As String = ""

        Dim strTypeCatColor As String = ""
        Dim strUniqueIdColor As String = ""
        Dim strUniqueIdLayout As String = ""
        Dim strTypeCatLayout As String = ""
        Dim strUniqueIdQuickstyle As String = ""
        Dim strTypeCatQuickstyle As String = ""

        ' All flags start True, and each comparison below can only clear its flag.
        Dim objReturn As New StyleSmartArtValid(True)

        Tracehelp.DebutTrace(Me.GetType().ToString(), "StyleSmartArtOk")

        Try

            ' SaveCopyAs writes the XML snapshot while leaving the open presentation's own file
            ' and name unchanged.
            presentation.SaveCopyAs(strDoc, Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsXMLPresentation)

            xmlDoc.Load(strDoc)

            ns = New XmlNamespaceManager(xmlDoc.NameTable)
            ' The pkg prefix is bound to whatever namespace the saved document's root element
            ' uses, so the XPath queries work without writing that URI out in full.
            ns.AddNamespace("pkg", xmlDoc.DocumentElement.NamespaceURI)
            xpathNav = xmlDoc.CreateNavigator()

            ' If slide 3 has no relationship part, the three part names stay empty and the later
            ' queries match nothing, so every string remains empty and all three flags end up
            ' False.
            xNodeIterat = xpathNav.Select("/pkg:package/pkg:part[@pkg:name='/ppt/slides/_rels/slide3.xml.rels']/pkg:xmlData", ns)
            If xNodeIterat.MoveNext() Then
                reader = xNodeIterat.Current.ReadSubtree()
                While reader.Read()
                    If reader.NodeType = XmlNodeType.Element AndAlso reader.Name = "Relationship" Then
                        Select Case reader.GetAttribute("Type")
                            Case "http://schemas.openxmlformats.org/officeDocument/2006/relationships/diagramLayout"
                                ' Relationship targets are relative to the slides folder. For
                                ' example, "../diagrams/layout1.xml" becomes
                                ' "/ppt/diagrams/layout1.xml", the form used in pkg:name.
                                strLayoutPartName = reader.GetAttribute("Target").Replace("../", "/ppt/")
                            Case "http://schemas.openxmlformats.org/officeDocument/2006/relationships/diagramColors"
                                strColorsPartName = reader.GetAttribute("Target").Replace("../", "/ppt/")
                            Case "http://schemas.openxmlformats.org/officeDocument/2006/relationships/diagramQuickStyle"
                                strQuickStylePartName = reader.GetAttribute("Target").Replace("../", "/ppt/")
                        End Select
                    End If
                End While
            End If

            xNodeIterat = xpathNav.Select("/pkg:package/pkg:part[@pkg:name='" & strLayoutPartName & "']/pkg:xmlData", ns)
            If xNodeIterat.MoveNext() Then
                ' Moves from pkg:xmlData down to the part's root element, which carries uniqueId
                ' and contains dgm:catLst.
                xNodeIterat.Current.MoveToChild(XPathNodeType.Element)
                ' The dgm prefix takes the namespace URI that the root element has in scope for
                ' dgm, so the catLst query matches the document's own declaration.
                ns.AddNamespace("dgm", xNodeIterat.Current.GetNamespace("dgm"))
                strUniqueIdLayout = xNodeIterat.Current.GetAttribute("uniqueId", "")
                ' Removing the URN prefix leaves the short id. For example,
                ' "urn:microsoft.com/office/officeart/2005/8/layout/orgChart1" becomes
                ' "orgChart1".
                strUniqueIdLayout = strUniqueIdLayout.Replace("urn:microsoft.com/office/officeart/2005/8/layout/", "")
                xnav = xNodeIterat.Current.SelectSingleNode("dgm:catLst", ns)
                If xnav IsNot Nothing Then
                    If xnav.MoveToChild(XPathNodeType.Element) Then
                        ' Only the first element child of catLst is read, so the type of any later
                        ' category is ignored.
                        strTypeCatLayout = xnav.GetAttribute("type", "")
                    End If
                End If
            End If

            xNodeIterat = xpathNav.Select("/pkg:package/pkg:part[@pkg:name='" & strColorsPartName & "']/pkg:xmlData", ns)
            If xNodeIterat.MoveNext() Then
                xNodeIterat.Current.MoveToChild(XPathNodeType.Element)
                ' The prefix is registered only if no earlier part already registered it, so the
                ' first part found supplies the URI.
                If Not ns.HasNamespace("dgm") Then ns.AddNamespace("dgm", xNodeIterat.Current.GetNamespace("dgm"))
                strUniqueIdColor = xNodeIterat.Current.GetAttribute("uniqueId", "")
                strUniqueIdColor = strUniqueIdColor.Replace("urn:microsoft.com/office/officeart/2005/8/colors/", "")
                xnav = xNodeIterat.Current.SelectSingleNode("dgm:catLst", ns)
                If xnav IsNot Nothing Then
                    If xnav.MoveToChild(XPathNodeType.Element) Then
                        strTypeCatColor = xnav.GetAttribute("type", "")
                    End If
                End If
            End If

            xNodeIterat = xpathNav.Select("/pkg:package/pkg:part[@pkg:name='" & strQuickStylePartName & "']/pkg:xmlData", ns)
            If xNodeIterat.MoveNext() Then
                xNodeIterat.Current.MoveToChild(XPathNodeType.Element)
                If Not ns.HasNamespace("dgm") Then ns.AddNamespace("dgm", xNodeIterat.Current.GetNamespace("dgm"))
                strUniqueIdQuickstyle = xNodeIterat.Current.GetAttribute("uniqueId", "")
                strUniqueIdQuickstyle = strUniqueIdQuickstyle.Replace("urn:microsoft.com/office/officeart/2005/8/quickstyle/", "")
                xnav = xNodeIterat.Current.SelectSingleNode("dgm:catLst", ns)
                If xnav IsNot Nothing Then
                    If xnav.MoveToChild(XPathNodeType.Element) Then
                        strTypeCatQuickstyle = xnav.GetAttribute("type", "")
                    End If
                End If
            End If

            ' Or evaluates both sides, so the flag is cleared when either value differs. A layout
            ' in the hierarchy category whose id is not orgChart1 still fails.
            If Not (strTypeCatLayout = "hierarchy") Or Not (strUniqueIdLayout = "orgChart1") Then
                objReturn.TypeDiagramOk = False
            End If


            ' Colours pass only with category accent1 and stripped id accent1_5.
            If Not (strTypeCatColor = "accent1") Or Not (strUniqueIdColor = "accent1_5") Then
                objReturn.ColorOk = False
            End If

            ' The quick style passes only with category 3D and stripped id 3d1. Both comparisons
            ' are case-sensitive.
            If Not (strTypeCatQuickstyle = "3D") Or Not (strUniqueIdQuickstyle = "3d1") Then
                objReturn.StyleOk = False
            End If

            Tracehelp.FinTrace(Me.GetType().ToString(), "StyleSmartArtOk", "oReturn")
            Return objReturn

        Catch wap As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "StyleSmartArtOk")
            Throw
        Catch ex As System.Exception
            ' The wrapped exception carries the StyleSmartArtOk number; Test catches it and
            ' rethrows it unchanged because it is already a WindowsApplicationException.
            Dim wap As New WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du fichier XML", ex)
            wap.ErrorNumber = enuExceptionNumber.AU2x6415_StyleSmartArtOk_Error
            Trace.TraceError("Error : " & wap.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "StyleSmartArtOk")
            Throw wap
        Finally
            xmlDoc = Nothing
            ns = Nothing
            xpathNav = Nothing
            xNodeIterat = Nothing
            xnav = Nothing
            reader = Nothing
        End Try

    End Function

#End Region

#Region " Enumération "
    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per method that wraps, with consecutive values.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6415_PreInit_Error = 22492885
        AU2x6415_Init_Error = 22492886
        AU2x6415_InitComplete_Error = 22492887
        AU2x6415_PreTest_Error = 22492888
        AU2x6415_Test_Error = 22492889
        AU2x6415_TestComplete_Error = 22492890
        AU2x6415_StyleSmartArtOk_Error = 22492891
    End Enum
#End Region

    ''' <summary>
    ''' Result of StyleSmartArtOk, holding one flag per graded aspect. The parameterless default has
    ''' all three False, so the grading path uses New(True).
    ''' </summary>
    Private Structure StyleSmartArtValid
        Dim TypeDiagramOk As Boolean
        Dim ColorOk As Boolean
        Dim StyleOk As Boolean
        ''' <summary>
        ''' Passing False leaves the fields at their default of False, which gives the same result
        ''' as the parameterless form.
        ''' </summary>
        Public Sub New(ByVal InitTrue As Boolean)
            ' New est obligatoire si on veut Initialiser des variables lors du déclaration et dans une structure ( sinon erreur de compilation BC30629: Les structures ne peuvent pas avoir d'initialiseurs de champ explicites. )
            If (InitTrue = True) Then
                Me.TypeDiagramOk = True
                Me.ColorOk = True
                Me.StyleOk = True
            End If
        End Sub
    End Structure
End Class
