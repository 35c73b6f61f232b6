' Runs one graded PowerPoint exercise through the plugin lifecycle: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. The phases must run in that order, because later phases read
' state that earlier ones set. PreInit saves the user's application settings into userParameters.
' Init copies the exercise file into the working folder and opens it into presentation. The later
' phases prepare slide 4, check that the presentation is still intact, grade its first chart from
' a flat XML copy, then close files and restore the saved settings. Each phase stops at the first
' helper that returns a non-Ok ReadyState and passes that state back; any exception other than
' WindowsApplicationException is wrapped with the phase's own error number.
Imports System.Xml
Imports System.Xml.XPath
Imports Microsoft.Office.Interop.PowerPoint
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports com = TelbeFen.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' The shared state is userParameters and presentation; each lifecycle override reads what an
''' earlier override stored there.
''' </summary>
Friend Class AU2x8404

    Inherits AssignedUnitModel

#Region "Const"
    ''' <summary>
    ''' Each lifecycle phase and the XML analysis has its own number, set as ErrorNumber on the
    ''' wrapped exception so a logged failure shows which step raised it.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x8404_preinit_error = 74531839
        AU2x8404_init_error = 74531840
        AU2x8404_initcomplete_error = 74531841
        AU2x8404_pretest_error = 74531842
        AU2x8404_test_error = 74531843
        AU2x8404_testcomplete_error = 74531844
        AU2x8404_getgraphinformation_error = 74531845
    End Enum
#End Region

#Region "Properties"
    ''' <summary>
    ''' Filled by PreInit and used by Init to save presentation settings and by TestComplete to
    ''' restore both presentation and application settings.
    ''' </summary>
    Private userParameters As Tools.UserParameters

#Region " Working Objects"

#Region "Documents"
    ''' <summary>
    ''' Opened in Init, used by InitComplete, PreTest and GetGraphInformation, and cleared in
    ''' TestComplete's Finally block whichever way that phase ends.
    ''' </summary>
    Private presentation As Presentation = Nothing
#End Region
#End Region

#End Region

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base field pioPaths; called with Resources it gives the working folder,
    ''' which receives the copied exercise file and the XML export.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Overrides"


#Region "Cycle de vie de l'unité"

    ''' <summary>
    ''' Each check returns early with its own ReadyState, so the base PreInit is reached only when
    ''' all three checks report Ok.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            ' The target application must be installed before anything else is attempted.
            Dim ReadyState = My.Component.PreInit.isApplicationInstalled(MyBase.Resources)

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")

                Return ReadyState

            End If

            ' A dialog box left open in the application would block the automation, so that check
            ' comes before the settings are captured.
            ReadyState = My.Component.PreInit.IsDialogBoxClosed(MyBase.Resources)

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")

                Return ReadyState

            End If

            My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName, MyBase.Resources, Me.Paths)

            ' These captured settings are the ones TestComplete restores, so this call must happen
            ' before Init changes anything.
            Me.userParameters = My.Component.PreInit.SaveParamApplication(MyBase.Resources)

            ReadyState = My.Component.PreInit.FinalTasks(MyBase.Resources)

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")

                Return ReadyState

            End If

        Catch ex1 As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' Rethrown unchanged so that an error number already set by a helper is kept instead
            ' of being replaced by the preinit number.
            Throw

        Catch ex2 As Exception

            ' Any other failure is wrapped so the caller always receives a
            ' WindowsApplicationException carrying this phase's number, with the original
            ' exception as inner exception.
            Dim AU2x8404Exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex2)

            AU2x8404Exception.ErrorNumber = enuExceptionNumber.AU2x8404_preinit_error

            Trace.TraceError("Error : " & AU2x8404Exception.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")

            Throw AU2x8404Exception

        End Try

        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise file, opens the copy and stores it in presentation, which every later
    ''' phase works on.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim FileInfos As com.FileInfos

        Try

            Dim ReadyState = My.Component.Init.CommonTasks(MyBase.Resources, Me.Paths)

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "Init")

                Return ReadyState

            End If

            ' The source comes from Paths.SourceFilePath and the destination is the working
            ' folder, so the user edits a copy and never the source file.
            Dim FolderInfos As New com.FolderInfos With {
                .SourceFolder = Me.Paths.SourceFilePath,
                .DestinationFolder = Me.Paths(MyBase.Resources)
            }

            ' Both file names come from resources; the destination name is the same key that
            ' openFile and PreTest later use to find the copy.
            FileInfos = New com.FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), MyBase.Resources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(FileInfos)

            com.FileSystem.FileCopy(FolderInfos)

            'Donne le focus à l'application et place le premier plan
            My.Component.ApplicationManager.Application.Activate()

            Me.presentation = My.Component.Init.openFile("File_DestinationName_1", MyBase.Resources, Me.Paths)

            ' The window is maximised only when a presentation was actually opened, because
            ' ActiveWindow would otherwise refer to an unrelated window or none at all.
            If Me.presentation IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized

            My.Component.Init.SaveParamPresentation(Me.userParameters)

            My.Component.Init.FinalTasks(MyBase.Resources, Me.Paths, Me.userParameters)

        Catch ex1 As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex2 As Exception

            Dim AU2x8404Exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex2)

            AU2x8404Exception.ErrorNumber = enuExceptionNumber.AU2x8404_init_error

            Trace.TraceError("Error : " & AU2x8404Exception.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")

            Throw AU2x8404Exception

        Finally

            ' Runs on success and on failure alike, dropping the local reference once the copy is
            ' done.
            FileInfos = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Prepares the opened presentation for the user: normal view on slide 4, shapes tagged, then
    ''' the file saved.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try

            My.Component.InitComplete.CommonTasks(Me.presentation)

            ' On active le mode page.
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 4, True)

            ' The shapes on slide 4 are tagged so PreTest's TagOk and ObjectDeletedOrAdded can
            ' later tell whether the user replaced or removed them.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)

            ' Runs PowerPoint's own FileSave command so that the tags written just before are on
            ' disk before the user starts.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim ReadyState = My.Component.InitComplete.FinalTasks(MyBase.Resources, Me.Paths)

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")

                Return ReadyState

            End If

        Catch ex1 As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex2 As Exception

            Dim AU2x8404Exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex2)

            AU2x8404Exception.ErrorNumber = enuExceptionNumber.AU2x8404_initcomplete_error

            Trace.TraceError("Error : " & AU2x8404Exception.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")

            Throw AU2x8404Exception

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' A chain of checks, run in order, that the working presentation is still usable for grading;
    ''' the first non-Ok result is returned and the rest are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            Dim ReadyState = My.Component.PreTest.CommonTasks(MyBase.Resources)

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return ReadyState

            End If

            My.Component.ApplicationManager.Activate()

            ' Locates the working copy by its destination file name, so that it is still found if
            ' the user has moved between open windows.
            ReadyState = My.Component.PreTest.GetPresentation(MyBase.Resources, Me.Paths, Me.presentation, MyBase.Resources.GetStringValue("File_DestinationName_1"))

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return ReadyState

            End If

            ReadyState = My.Component.PreTest.IsPresentationActive(MyBase.Resources, Me.presentation)

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return ReadyState

            End If

            ReadyState = My.Component.PreTest.TagOk(MyBase.Resources, Me.presentation)

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return ReadyState

            End If

            ' Checks the presentation against an expected slide count of 5; if the user deleted or
            ' inserted a slide, the slide numbers used in this phase no longer match.
            ReadyState = My.Component.PreTest.SlidesOk(MyBase.Resources, Me.presentation, 5)

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return ReadyState

            End If

            ' Checks slide 4 for the tagged object named in resources; its result decides whether
            ' grading can go on.
            ReadyState = My.Component.PreTest.ObjectDeletedOrAdded(MyBase.Resources, Me.presentation, 4, "JALRALOR2", True, 1, MyBase.Resources.GetBaseStringValue("Var_ObjectName1"))

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState

            End If

            ' Checks the chart's series before GetGraphInformation reads the chart XML in Test.
            ReadyState = My.Component.PreTest.SeriesGraph(MyBase.Resources, Me.presentation, Me.Paths)

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState

            End If

            ReadyState = My.Component.PreTest.FinalTasks(MyBase.Resources)

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return ReadyState

            End If

        Catch ex1 As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex2 As Exception

            Dim AU2x8404Exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex2)
            AU2x8404Exception.ErrorNumber = enuExceptionNumber.AU2x8404_pretest_error
            Trace.TraceError("Error : " & AU2x8404Exception.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")

            Throw AU2x8404Exception

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Test always returns Ok; the outcome of grading travels in result, scored all or nothing.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' A fresh Result replaces whatever the caller passed in, so an earlier score can never
        ' leak into this run.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            ' A False result from GetGraphInformation means one chart setting did not match. The
            ' user then gets score 0 with the resource message, and the call is still not treated
            ' as an error.
            If GetGraphInformation() = False Then

                result.Score = 0

                result.Message = Resources.GetStringValue("Html_Response_SRF")

                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else

                result.Score = 100

                result.Message = Resources.HtmlWellDone

            End If

        Catch ex1 As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex2 As Exception

            Dim AU2x8404Exception As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex2)
            AU2x8404Exception.ErrorNumber = enuExceptionNumber.AU2x8404_test_error
            Trace.TraceError("Error : " & AU2x8404Exception.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")

            Throw AU2x8404Exception

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Closes the exercise and restores the user's settings; presentation is cleared in Finally on
    ''' every path, including the early returns.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            Dim ReadyState = My.Component.TestComplete.CommonTasks(MyBase.Resources)

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' A None state from CommonTasks triggers a cleanup pass over the working and
                ' template folders before the settings are restored; if that cleanup also fails,
                ' its own state is returned instead.
                If ReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim CloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(MyBase.Resources), Me.Paths.TemplateFolder(MyBase.Resources), MyBase.Resources)

                    If CloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

                        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                        Return CloseReadyState

                    End If

                End If

                ' Any non-Ok state still restores the application settings captured in PreInit
                ' before returning.
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                Return ReadyState

            End If

            ' On the normal path, presentation settings are restored while the working file is
            ' still open; only then is file 1 closed.
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            My.Component.TestComplete.CloseWorkingFile(MyBase.Resources, 1)

            ReadyState = My.Component.TestComplete.CloseOtherFiles(MyBase.Resources)

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                Return ReadyState

            End If

            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            ' Clears any files still open from the working or template folder after the
            ' application settings have been restored.
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(MyBase.Resources), Me.Paths.TemplateFolder(MyBase.Resources), MyBase.Resources)

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                Return ReadyState

            End If

            ' Called only after every file has been closed and every setting restored.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ReadyState = My.Component.TestComplete.FinalTasks(MyBase.Resources, Me.Paths)

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                Return ReadyState

            End If


        Catch ex1 As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex2 As Exception

            Dim AU2x8404Exception As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex2)
            AU2x8404Exception.ErrorNumber = enuExceptionNumber.AU2x8404_testcomplete_error
            Trace.TraceError("Error : " & AU2x8404Exception.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            Throw AU2x8404Exception

        Finally

            Me.presentation = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function
#End Region

#End Region

#Region "Test"

    ''' <summary>
    ''' Grades the first chart by exporting a flat XML copy of the presentation and checking
    ''' chart1.xml in order. The title must exist and must not overlay the chart. The category and
    ''' value axes must be shown and must have titles. A series axis, if present, must be hidden.
    ''' The legend must exist, sit on the right and not overlay the chart. Category major tick marks
    ''' must be none. The method returns False at the first rule broken.
    ''' </summary>
    Private Function GetGraphInformation() As Boolean

        Dim ZXmlDocument As New XmlDocument
        Dim ZXmlNamespaceManager As XmlNamespaceManager = Nothing
        Dim ZXmlNodeList As XPathNodeIterator = Nothing
        Dim ZXmlSubNodeList As XPathNodeIterator = Nothing
        Dim ZChartTitleNode As XPathNavigator = Nothing
        Dim ZXChartAxeNode As XPathNavigator = Nothing
        Dim ZYChartAxeNode As XPathNavigator = Nothing
        Dim ZSChartAxeNode As XPathNavigator = Nothing
        Dim ZLegendNode As XPathNavigator = Nothing
        Dim ZLegendPosNode As XPathNavigator = Nothing

        ' The XML copy goes into the working folder under a fixed name, so each call overwrites
        ' the previous export.
        Dim filePathXml As String = String.Concat(Me.Paths(MyBase.Resources), "\PowerPoint.xml")

        Tracehelp.DebutTrace(Me.GetType.ToString(), "GetGraphInformation")

        Try

            ' SaveCopyAs leaves the open presentation and its file name unchanged, and writes
            ' every package part as a pkg:part element in one XML document.
            Me.presentation.SaveCopyAs(filePathXml, PpSaveAsFileType.ppSaveAsXMLPresentation)

            ZXmlDocument.Load(filePathXml)

            ZXmlNamespaceManager = New XmlNamespaceManager(ZXmlDocument.NameTable)
            ' The pkg prefix is bound to the root element's own namespace so the XPath below
            ' matches whatever URI the export uses.
            ZXmlNamespaceManager.AddNamespace("pkg", ZXmlDocument.DocumentElement.NamespaceURI)

            ' Only the part named /ppt/charts/chart1.xml is read, so when there are several charts
            ' just that one is graded.
            ZXmlNodeList = ZXmlDocument.CreateNavigator.Select("/pkg:package/pkg:part[@pkg:name='/ppt/charts/chart1.xml']/pkg:xmlData", ZXmlNamespaceManager)

            ' When the chart1 part or its c:chart element is missing, none of the checks below run
            ' and the method reaches Return True.
            If ZXmlNodeList.MoveNext() Then

                ' deplace le noeud courrant sur le premier noeud enfant de type element
                ZXmlNodeList.Current.MoveToChild(XPathNodeType.Element)

                ' The c prefix is taken from the declarations in scope on the chart root element,
                ' so the following c: queries use the chart schema the file itself declares.
                ZXmlNamespaceManager.AddNamespace("c", ZXmlNodeList.Current.GetNamespace("c"))

                ZXmlSubNodeList = ZXmlNodeList.Current.Select("c:chart", ZXmlNamespaceManager)

                If ZXmlSubNodeList.MoveNext() Then

                    ' Récupère la balise Title
                    ZChartTitleNode = ZXmlSubNodeList.Current.SelectSingleNode("c:title", ZXmlNamespaceManager)

                    ' contrôle la présence de la balise c:title
                    If ZChartTitleNode Is Nothing Then

                        Tracehelp.FinTrace(Me.GetType.ToString(), "GetGraphInformation", "False -> c:title")

                        Return False

                    End If

                    ' contrôle de la surimposition
                    Dim labelOverlay As XPathNavigator = ZChartTitleNode.SelectSingleNode("c:overlay", ZXmlNamespaceManager)

                    ' contrôle la valeur conçernant le titre
                    If labelOverlay IsNot Nothing AndAlso labelOverlay.GetAttribute("val", "") <> "0" Then

                        Tracehelp.FinTrace(Me.GetType.ToString(), "GetGraphInformation", "False -> c:overlay+val")

                        Return False

                    End If

                    ' Récupère les balises Axis
                    ZXChartAxeNode = ZXmlSubNodeList.Current.SelectSingleNode("c:plotArea/c:catAx", ZXmlNamespaceManager)
                    ' The category and value axes are used without a null check, so a chart
                    ' without them raises an exception here, which is wrapped as
                    ' getgraphinformation_error.
                    ZYChartAxeNode = ZXmlSubNodeList.Current.SelectSingleNode("c:plotArea/c:valAx", ZXmlNamespaceManager)
                    ' The series axis exists only on some 3D charts, so it is allowed to be
                    ' missing.
                    ZSChartAxeNode = ZXmlSubNodeList.Current.SelectSingleNode("c:plotArea/c:serAx", ZXmlNamespaceManager)

                    ' contrôle 3D
                    If ((ZXChartAxeNode.SelectSingleNode("c:delete", ZXmlNamespaceManager) IsNot Nothing AndAlso ZXChartAxeNode.SelectSingleNode("c:delete", ZXmlNamespaceManager).GetAttribute("val", "") <> "0") _
                        Or (ZYChartAxeNode.SelectSingleNode("c:delete", ZXmlNamespaceManager) IsNot Nothing AndAlso ZYChartAxeNode.SelectSingleNode("c:delete", ZXmlNamespaceManager).GetAttribute("val", "") <> "0") _
                        Or (ZSChartAxeNode IsNot Nothing AndAlso ZSChartAxeNode.SelectSingleNode("c:delete", ZXmlNamespaceManager) IsNot Nothing AndAlso ZSChartAxeNode.SelectSingleNode("c:delete", ZXmlNamespaceManager).GetAttribute("val", "") <> "1")) Then

                        ' An axis whose c:delete val is not 0 is hidden, so a hidden category or
                        ' value axis fails. The series axis is the reverse: a c:delete with val 0
                        ' means a visible series axis and fails too, while val 1 passes.
                        Tracehelp.FinTrace(Me.GetType.ToString(), "GetGraphInformation", "False -> c:delete+val")

                        Return False

                    End If

                    'contrôle le titre des axes

                    If ZXChartAxeNode.SelectSingleNode("c:title", ZXmlNamespaceManager) Is Nothing Then

                        Tracehelp.FinTrace(Me.GetType.ToString(), "GetGraphInformation", "False -> c:titleX")

                        Return False

                    End If

                    ' Both axes need a c:title child; a title on only the category axis is not
                    ' enough.
                    If ZYChartAxeNode.SelectSingleNode("c:title", ZXmlNamespaceManager) Is Nothing Then

                        Tracehelp.FinTrace(Me.GetType.ToString(), "GetGraphInformation", "False -> c:titleY")

                        Return False

                    End If

                    ' Récupère les balises Legend
                    ZLegendNode = ZXmlSubNodeList.Current.SelectSingleNode("c:legend", ZXmlNamespaceManager)

                    ' A chart with no c:legend element at all fails here.
                    If ZLegendNode Is Nothing Then

                        Tracehelp.FinTrace(Me.GetType.ToString(), "GetGraphInformation", "False -> c:legendPos")

                        Return False

                    End If

                    ' Récupère la balise Legend.
                    ZLegendPosNode = ZLegendNode.SelectSingleNode("c:legendPos", ZXmlNamespaceManager)

                    ' contrôle legend  
                    If (ZLegendPosNode IsNot Nothing AndAlso ZLegendPosNode.GetAttribute("val", "") <> "r") _
                        Or (ZLegendNode.SelectSingleNode("c:overlay", ZXmlNamespaceManager) IsNot Nothing AndAlso ZLegendNode.SelectSingleNode("c:overlay", ZXmlNamespaceManager).GetAttribute("val", "") <> "0") Then

                        ' For example, legendPos val t (top) fails because it is not r, and a
                        ' legend with overlay val 1 fails even when it sits on the right; a
                        ' missing legendPos is not checked.
                        Tracehelp.FinTrace(Me.GetType.ToString(), "GetGraphInformation", "False -> c:overlay+val")

                        Return False

                    End If

                    ' contrôle de la toute marks type
                    If ZXChartAxeNode.SelectSingleNode("c:majorTickMark", ZXmlNamespaceManager) Is Nothing Then

                        ' Unlike the other checks, a missing c:majorTickMark fails at once, and
                        ' its val must be exactly none.
                        Tracehelp.FinTrace(Me.GetType.ToString(), "GetGraphInformation", "False -> c:majorTickMark1")

                        Return False

                    End If

                    If ZXChartAxeNode.SelectSingleNode("c:majorTickMark", ZXmlNamespaceManager).GetAttribute("val", "") <> "none" Then

                        Tracehelp.FinTrace(Me.GetType.ToString(), "GetGraphInformation", "False -> c:majorTickMark2+val")

                        Return False

                    End If

                End If

            End If

            ' Reached once every rule has passed, or when the chart part or c:chart element was
            ' not found.
            Tracehelp.FinTrace(Me.GetType.ToString(), "GetGraphInformation", "True")

            Return True

        Catch ex1 As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "GetGraphInformation")

            ' Rethrown unchanged, so the error number it carries reaches Test, which rethrows it
            ' in turn.
            Throw

        Catch ex2 As Exception

            ' Any other failure while saving or parsing, including a missing axis node, is wrapped
            ' with the analysis error number; Test then rethrows it unchanged as a
            ' WindowsApplicationException.
            Dim AU2x8404Exception = New WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du fichier XML", ex2)

            AU2x8404Exception.ErrorNumber = enuExceptionNumber.AU2x8404_getgraphinformation_error

            Trace.TraceError("Error : " & AU2x8404Exception.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString(), "GetGraphInformation")

            Throw AU2x8404Exception

        Finally

            'Libère la mémoire de la variable objet.
            ZXmlDocument = Nothing
            ' Runs on every exit, including each early Return False, dropping the XML document and
            ' all navigators.
            ZXmlNamespaceManager = Nothing
            ZXmlNodeList = Nothing
            ZXmlSubNodeList = Nothing
            ZChartTitleNode = Nothing
            ZXChartAxeNode = Nothing
            ZYChartAxeNode = Nothing
            ZSChartAxeNode = Nothing
            ZLegendNode = Nothing
            ZLegendPosNode = Nothing

        End Try

    End Function


#End Region

End Class
