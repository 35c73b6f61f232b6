' Drives one PowerPoint exercise through the assigned-unit stages and scores whether the user
' added a hierarchy-type organization chart SmartArt on slide 3. PreInit checks the environment
' and saves the application settings into userParameters. Init copies the starting file into the
' working folder and opens it. InitComplete tags slide 3 and the masters and saves the file.
' PreTest re-checks the presentation, and Test counts slide 3's SmartArts and reads a flat XML
' copy of the presentation to find the layout's category and identifier. TestComplete restores the
' saved settings and closes files, so userParameters and presentation carry state from the early
' stages to the last one.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports PowerPointInterop = Microsoft.Office.Interop.PowerPoint
Imports System.Xml

Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools


Friend Class AU2x6413

    Inherits AssignedUnitModel

#Region "Variables"

    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication, extended in Init by SaveParamPresentation, and
    ''' read back by the restore calls in TestComplete, so PreInit has to run before those stages.
    ''' </summary>
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Set when Init opens the working copy and used by every later stage; TestComplete's Finally
    ''' clears it on every exit, including failures.
    ''' </summary>
    Private presentation As PowerPointInterop.Presentation = Nothing

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

#End Region

#Region "Shared Properties"

    ''' <summary>
    ''' Hides the inherited member and exposes pioPaths as the PowerPoint component's path set;
    ''' Paths(Resources) is used both as the copy destination and as the folder for the XML
    ''' snapshot.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Constructors"

#End Region

#Region "Methods"

#Region "Initialisations Methods"

    ''' <summary>
    ''' Runs its checks in a fixed order and returns the first state that is not Ok without calling
    ''' the base class; MyBase.PreInit is reached only when every check passes.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim state As ReadyState

            ' The installation check comes first, so the dialog-box check and the later steps only
            ' run once the application is known to be present.
            state = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            state = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName(), Resources, Me.Paths())

            ' The settings captured here are what TestComplete restores, so this must happen
            ' before Init changes anything in the application.
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            state = My.Component.PreInit.FinalTasks(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If
        Catch jalralorEx As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so an error number set deeper
            ' down is kept; any other exception is wrapped below with this stage's own number.
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x6413_PreInit_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw jalralorEx


        Finally

        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copier le fichier de depart dans le dossier working
    ''' Ouvrir le fichier
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos = Nothing
        Dim folderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing

        Try
            Dim state As ReadyState

            ' If the shared init checks fail, nothing is copied or opened and the failing state
            ' goes back to the caller.
            state = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If

            ' Builds a single-file copy job: the source folder from Paths, the destination folder
            ' from Paths(Resources), and one file pair read from the resources.
            folderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths(Resources)


            ' File_DestinationName_1 also names the file opened below and the one PreTest looks
            ' up, so the three uses must stay in step.
            fileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            folderInfos.FileInfosList.Add(fileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

            'activer l'application
            My.Component.ApplicationManager.Application.Activate()

            'ouvrir le diaporama
            presentation =
                My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' The window is only maximized when the open returned a presentation; with Nothing the
            ' method still goes on to save parameters.
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Adds the presentation settings to the same userParameters object PreInit created, so
            ' TestComplete can restore both sets.
            My.Component.Init.SaveParamPresentation(userParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)

        Catch jalralorEx As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException
            jalralorEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x6413_Init_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw jalralorEx
        Finally
            ' Clearing the copy descriptors in Finally runs on success and on every exception path
            ' alike.
            folderInfos = Nothing
            fileInfos = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Prepares slide 3 before the user starts: it switches to normal view on that slide, tags its
    ''' existing shapes, tags the design and the master layout used by slide 3, and saves the file
    ''' so the tags are stored.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        Dim tag As New Tools.Tag
        Dim comm As New Tools.Common

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim state As ReadyState

            My.Component.InitComplete.CommonTasks(presentation)

            ' Slide index 3 here matches the slide that TagShapes, GetMasterCustomLayout and the
            ' Test stage all work on.
            My.Component.InitComplete.ActiveSlide(PowerPointInterop.PpViewType.ppViewNormal, 3, True)

            My.Component.InitComplete.TagShapes(presentation, 3, False)

            tag.TagDesignSM(presentation)

            ' The layout is found by the name of slide 3's custom layout, so a renamed layout
            ' changes which master layout gets tagged.
            tag.TagSlideMasterLayout(comm.GetMasterCustomLayout(presentation.Slides(3).CustomLayout.Name, presentation))

            ' Runs the built-in Save command on the active presentation, so the tags written above
            ' are persisted in the working file.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            state = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If
        Catch jalralorEx As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException
            jalralorEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x6413_InitComplete_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw jalralorEx
        Finally
            tag = Nothing
            comm = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Checks in order that the working presentation can still be found, is active, still carries
    ''' its tags, passes the slide check and passes the shape-in-master check; the first failing
    ''' state is returned as is.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim state As ReadyState

            state = My.Component.PreTest.CommonTasks(Me.Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            My.Component.ApplicationManager.Activate()

            ' The presentation is looked up again by the destination file name, so the user may
            ' have switched windows between stages.
            state = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, Resources.GetStringValue("File_DestinationName_1"))
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsPresentationActive(Resources, Me.presentation)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 5)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' The numeric arguments are passed through unchanged; slide 3 matches the slide the
            ' Test stage inspects.
            state = My.Component.PreTest.NewShapeInMask(Resources, 1, presentation, 3, 0, 0)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.FinalTasks(Me.Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch jalralorEx As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x6413_PreTest_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw jalralorEx
        Finally

        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Every outcome that is not an exception returns an Ok ready state; the grade is carried only
    ''' by result.Score and result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim comm As New Tools.Common
        Dim slide As PowerPointInterop.Slide = Nothing
        Dim smartArts As List(Of Tools.Common.GraphResult) = Nothing
        Dim hierarchie As Boolean = False
        Dim organigramme As Boolean = False
        Dim nextBtnClicked As Boolean = False

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A new Result replaces whatever the caller passed in, so the caller must read the ByRef
        ' argument after the call.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            'Lire les SmartArts de la diapositive 3

            smartArts = comm.GetSmartArtCount(presentation, 3)

            ' Counts the SmartArts on slide 3, tagged or not: none gives response A, more than one
            ' gives response B, and exactly one goes on to the tag and layout checks.
            If smartArts.Count = 0 Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New  _
                    TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf smartArts.Count > 1 Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New  _
                    TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else

                ' With exactly one item this loop inspects that single SmartArt; the flag is set
                ' only when it has no tag.
                For Each smartArt As Tools.Common.GraphResult In smartArts
                    If Not smartArt.IsTag Then
                        'SmartArt non tagge
                        nextBtnClicked = True
                        Exit For
                    End If
                Next

                ' A single SmartArt that carries a tag is scored the same as having none, response
                ' A, so only an untagged SmartArt is analysed.
                If Not nextBtnClicked Then

                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New  _
                        TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                Else

                    ' Both flags start False and are set by reference; the hierarchy check is
                    ' reported first, so a wrong category gives response C even if the layout
                    ' identifier is also wrong.
                    AnalyseSmartArt(hierarchie, organigramme)

                    If Not hierarchie Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_C")
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                        Return New  _
                            TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If

                    If Not organigramme Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_D")
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                        Return New  _
                            TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If


                    ' Full marks need all of: exactly one SmartArt on slide 3, no tag on it,
                    ' category hierarchy and layout identifier orgChart1.
                    result.Score = 100
                    result.Message = Resources.HtmlWellDone

                End If

            End If

        Catch jalralorEx As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x6413_Test_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw jalralorEx
        Finally
            slide = Nothing
            comm = Nothing
            smartArts = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Reached only after the full-marks branch, since every other branch above has already
        ' returned.
        Return New  _
            TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' The success path restores presentation settings, closes the working file, closes the user's
    ''' other files, restores application settings, closes files in the working and template
    ''' folders, quits the application for hidden presentations, and then runs the final tasks; any
    ''' failing state stops the sequence and is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim state As ReadyState

            'Menage commun
            state = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' When the common cleanup fails with a warning, the files in the working and
            ' template folders are closed first, and the method restores the application
            ' settings and returns early if that close fails. On any other failure the
            ' application settings are restored and the failed state is returned. Presentation
            ' settings are not restored on this path.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If state.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                'Restaurer les parametres de l'application
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            'Restaurer les parametre des presentations
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            'Fermer le fichier working
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Fermer les fichiers ouvert par l'utilisateur
            state = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Any failure here returns at once, before the application settings are restored
            ' below.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            'Restaurer les parametres de l'application
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            'Menage commun
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' The same folder pair as the warning path above: Paths(Resources) for the working
            ' folder and TemplateFolder for the template files.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            state = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If


        Catch jalralorEx As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException
            jalralorEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x6413_TestComplete_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw jalralorEx
        Finally
            ' Clears the presentation reference on every exit, so a later Test or PreTest on this
            ' object would have no presentation to work with.
            presentation = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#Region "Private Functions"

    ''' <summary>
    ''' Saves a flat XML copy of the presentation into the working folder, follows slide 3's diagram
    ''' layout relationship to the layout part, and sets the two flags from that part's category
    ''' type and unique identifier.
    ''' </summary>
    Private Sub AnalyseSmartArt(ByRef bHierarchyOk As Boolean, ByRef bOrganigramOk As Boolean)

        Dim xmlDoc As New XmlDocument
        Dim dataPartName As String = ""
        Dim layoutName As String = ""
        Dim layoutType As String = ""
        Dim xmlnsMgr As XmlNamespaceManager = Nothing
        Dim titleNav As XPath.XPathNavigator = Nothing
        Dim titleIter As XPath.XPathNodeIterator = Nothing
        Dim layoutNav As XPath.XPathNavigator = Nothing
        Dim subTree As Xml.XmlReader = Nothing

        ' The snapshot file is overwritten on each call and lives in the same folder that
        ' TestComplete closes files in.
        Dim fileFullname As String = Paths(Me.Resources) & "\PowerPoint.xml"

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "AnalyseSmartArt")


        Try
            ' SaveCopyAs writes a separate file and leaves the open presentation's path unchanged;
            ' the XPath below expects pkg:package and pkg:part elements in that file.
            presentation.SaveCopyAs(fileFullname, 34, Microsoft.Office.Core.MsoTriState.msoTriStateMixed)
            ' With no resolver, Load does not fetch external DTDs or entities the file refers to.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(fileFullname)

            xmlnsMgr = New XmlNamespaceManager(xmlDoc.NameTable)
            ' The pkg prefix is bound to whatever namespace the root element uses, so the XPath
            ' queries work whatever URI the saved package declares.
            xmlnsMgr.AddNamespace("pkg", xmlDoc.DocumentElement.NamespaceURI)

            titleNav = xmlDoc.CreateNavigator()

            'Get the name of the data stream
            titleIter = titleNav.Select("/pkg:package/pkg:part[@pkg:name='/ppt/slides/_rels/slide3.xml.rels']/pkg:xmlData", xmlnsMgr)
            ' Scans the relationship entries of slide 3 and keeps the Target of the first diagram
            ' layout relationship; if none is found, dataPartName stays empty and the next query
            ' matches no part.
            If titleIter.MoveNext Then
                subTree = titleIter.Current.ReadSubtree()
                Do While subTree.Read()
                    If subTree.NodeType = XmlNodeType.Element AndAlso subTree.Name = "Relationship" Then
                        'Check the relationship type because there's only one layout relationship in this stream
                        If subTree.GetAttribute("Type") = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/diagramLayout" Then
                            dataPartName = subTree.GetAttribute("Target")
                            ' Relationship targets are relative to /ppt/slides/, so a target such
                            ' as ../diagrams/layout1.xml becomes /ppt/diagrams/layout1.xml, the
                            ' form used in pkg:name.
                            dataPartName = dataPartName.Replace("../", "/ppt/")
                            Exit Do
                        End If
                    End If
                Loop
            End If

            'Get the Layout
            titleIter = titleNav.Select("/pkg:package/pkg:part[@pkg:name='" & dataPartName & "']/pkg:xmlData", xmlnsMgr)
            If titleIter.MoveNext Then
                ' Moves the iterator's current node from xmlData to its first child element, the
                ' layout definition root whose attributes are read next.
                titleIter.Current.MoveToChild(XPath.XPathNodeType.Element)
                ' The dgm prefix is registered from the namespace declared on that root so the
                ' catLst query below can resolve it.
                xmlnsMgr.AddNamespace("dgm", titleIter.Current.GetNamespace("dgm"))
                layoutName = titleIter.Current.GetAttribute("uniqueId", "")
                ' Strips the fixed prefix, so
                ' urn:microsoft.com/office/officeart/2005/8/layout/orgChart1 leaves orgChart1, the
                ' value compared at the end.
                layoutName = layoutName.Replace("urn:microsoft.com/office/officeart/2005/8/layout/", "")

                'Get the type
                layoutNav = titleIter.Current.SelectSingleNode("dgm:catLst", xmlnsMgr)
                ' Only the first child element of catLst is read, so a layout listing several
                ' categories is judged by the first one alone.
                If Not layoutNav Is Nothing AndAlso layoutNav.MoveToChild(XPath.XPathNodeType.Element) Then
                    layoutType = layoutNav.GetAttribute("type", "")
                End If
            End If

            ' If either lookup found nothing, its string stays empty and the matching flag ends
            ' False.
            bHierarchyOk = (layoutType = "hierarchy")
            bOrganigramOk = (layoutName = "orgChart1")

        Catch jalralorEx As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "AnalyseSmartArt")
            Throw

        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du fichier XML", ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x6413_AnalyseSmartArt_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "AnalyseSmartArt")
            Throw jalralorEx


        Finally
            xmlDoc = Nothing
            xmlnsMgr = Nothing
            layoutNav = Nothing
            titleNav = Nothing
            titleIter = Nothing
            subTree = Nothing
        End Try

    End Sub

#End Region

#End Region

#End Region

    ''' <summary>
    ''' One code per stage plus the XML analysis; each wrapping catch block sets the matching member
    ''' on the WindowsApplicationException it throws.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6413_PreInit_Error = 22492871
        AU2x6413_Init_Error = 22492872
        AU2x6413_InitComplete_Error = 22492873
        AU2x6413_PreTest_Error = 22492874
        AU2x6413_Test_Error = 22492875
        AU2x6413_TestComplete_Error = 22492876
        AU2x6413_AnalyseSmartArt_Error = 22492877
    End Enum

End Class
