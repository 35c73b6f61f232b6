' Drives one PowerPoint exercise through the plugin's phase overrides. PreInit checks the
' application and saves its settings. Init copies the source file into the working folder and
' opens the copy. InitComplete prepares slide 4 and saves, PreTest validates the open
' presentation, Test grades the learner's chart, and TestComplete restores settings and closes
' files. The userParameters field set in PreInit and the presentation field set in Init carry
' state between phases, so the phases must run in that order.
Imports System.Xml
Imports TelbeFen.Common.Exceptions

Friend Class AU2x6403 : Inherits AssignedUnitModel

   ''' <summary>
   ''' Filled by SaveParamApplication in PreInit and read back by Init and by every restore call in
   ''' TestComplete; it is not set when PreInit returns before that step.
   ''' </summary>
   Private userParameters As Tools.UserParameters
   ''' <summary>
   ''' Opened in Init from the working copy and used by InitComplete, PreTest, Test and
   ''' GetGraphInformation; TestComplete's Finally clears it on every exit.
   ''' </summary>
   Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

   Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Hides the base class's Paths behind a protected accessor over the inherited pioPaths field,
    ''' so every Paths use in this class reads and writes that same field.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#Region "Constructor/Destructor"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Méthodes"

#Region "PreInit"

    ''' <summary>
    ''' Runs readiness checks in order and stops at the first non-Ok state: the application must be
    ''' installed, then no dialog box may be open. Only after both pass are the common tasks run and
    ''' the application settings saved into userParameters. FinalTasks' state is returned only when
    ''' it is not Ok; otherwise the base PreInit supplies the result.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim PreInitReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Vérifie si l'application est installée
            PreInitReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)

            ' Returning here skips SaveParamApplication, so this call leaves userParameters unset
            ' for the later phases.
            If PreInitReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return PreInitReadyState
            End If

            ' Vérifie si aucun boite de dialogue n'est active
            PreInitReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)

            If PreInitReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return PreInitReadyState
            End If

            'Tâches communes à tous les preinit
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, _
                                          Me.Resources, _
                                          Me.Paths, _
                                          Nothing)

            'Sauvegarde des paramètres de l'application
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            'Tâches finales
            PreInitReadyState = My.Component.PreInit.FinalTasks(Me.Resources)

            If PreInitReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return PreInitReadyState
            End If
        Catch wae As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' The caught exception becomes the inner exception, and the phase-specific
            ' enuExceptionNumber identifies which phase failed.
            Dim WAE As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            WAE.ErrorNumber = enuExceptionNumber.AU2x6403_PreInit_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", WAE.ToString))
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WAE
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every checked state was Ok; the base class then produces the final
        ' ReadyState.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Copies one source file into the working folder, opens the copy in PowerPoint and maximises
    ''' its window, then saves the presentation settings. It relies on userParameters from PreInit
    ''' and fills the presentation field for the later phases.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can clear them whether or not an exception
        ' is thrown.
        Dim FI As Client.Plugin.Base.Component.FileInfos
        Dim FIS As Client.Plugin.Base.Component.FolderInfos

        Try
            Dim InitReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Tâches communes à tous les init
            InitReadyState = My.Component.Init.CommonTasks(Me.Resources, _
                                                        Me.Paths)

            If InitReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return InitReadyState
            End If

            ' The resource key File_DestinationName_1 names the copy here, names the file to open
            ' below, and is passed to PreTest to find it again, so these uses must stay in step.
            FIS = New Client.Plugin.Base.Component.FolderInfos
            FIS.SourceFolder = Paths.SourceFilePath
            FIS.DestinationFolder = Paths.WorkingFolder(Me.Resources)

            FI = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            FIS.FileInfosList.Add(FI)

            Client.Plugin.Base.Component.FileSystem.FileCopy(FIS, False)

            ' PowerPoint is activated before Open, and the lines after it work on ActiveWindow,
            ' which they take to be the newly opened presentation's window.
            My.Component.ApplicationManager.Application.Activate()

            ' WorkingFile builds the full path of the copied file from the same destination name
            ' used for the copy.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            ' The window is only maximised when Open returned a presentation.
            If Not presentation Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            ' Sauvegarde des paramètres de la présentation
            My.Component.Init.SaveParamPresentation(userParameters)

            ' Tâches finales
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)
        Catch wae As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim WAE As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            WAE.ErrorNumber = enuExceptionNumber.AU2x6403_Init_Error
            Trace.TraceError(String.Concat("Error : ", WAE.ToString))
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WAE
        Finally
            FIS = Nothing
            FI = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Prepares the opened presentation: after the common tasks it shows slide 4 in normal view,
    ''' tags the shapes on slide 4, and saves through the FileSave command so the tagged file is on
    ''' disk. TagShapes works on ActivePresentation rather than the field, so the working
    ''' presentation must be the active one here.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Tâches communes à tous les initcomplete
            My.Component.InitComplete.CommonTasks(presentation)

            'Sélection du 4° Diapo
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 4, True)

            'Tag des shapes de la 4ème diapositive
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)

            'Sauvegarde de la présentation
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Tâches finales
            Dim InitCompleteReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Only FinalTasks' state can end this phase early; the steps before it report failure
            ' only by throwing.
            InitCompleteReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If InitCompleteReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return InitCompleteReadyState
            End If
        Catch wae As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim WAE As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WAE.ErrorNumber = enuExceptionNumber.AU2x6403_InitComplete_Error
            Trace.TraceError("Error : " & WAE.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WAE
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest"
    ''' <summary>
    ''' Checks the state of the working presentation in order: common pretest tasks, obtaining the
    ''' presentation, that it is active, its tags, the slide check, and the JALRALOR2 shape on slide
    ''' 4. The first non-Ok state is returned and the later checks are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim PreTestReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Tâches communes à tous les pretest
            PreTestReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If PreTestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTestReadyState
            End If

            'Activation et/ou ouverture de l'application
            My.Component.ApplicationManager.Activate(False)

            'Obtention de la présentation
            PreTestReadyState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If PreTestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTestReadyState
            End If

            'Vérifie si la présentation est active
            PreTestReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, _
                                                                             presentation)
            If PreTestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTestReadyState
            End If


            ' TagOk runs only after IsPresentationActive has passed, so it always checks the
            ' presentation confirmed as active.
            PreTestReadyState = My.Component.PreTest.TagOk(Me.Resources, _
                                                        presentation)
            If PreTestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTestReadyState
            End If

            ' The slide numbers are literals here and in InitComplete, so they must be changed
            ' together if the exercise file changes.
            PreTestReadyState = My.Component.PreTest.SlidesOk(Me.Resources, _
                                                           presentation, _
                                                           5)

        If PreTestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTestReadyState
            End If
            ' Vérifie la présence de la forme JALRALOR2 sur la 4ème diapositive
            PreTestReadyState = My.Component.PreTest.ObjectDeletedOrAdded(Me.Resources, _
                                                                       presentation, _
                                                                       4, _
                                                                       "JALRALOR2", _
                                                                       True, _
                                                                       1, _
                                                                       Me.Resources.GetBaseStringValue("Var_ObjectName1"))

            ' The last argument of ObjectDeletedOrAdded comes from GetBaseStringValue rather than
            ' GetStringValue, so it reads the base resource value for Var_ObjectName1.
            If PreTestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTestReadyState
            End If

            'Tâches finales
            PreTestReadyState = My.Component.PreTest.FinalTasks(Me.Resources)

            If PreTestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTestReadyState
            End If
        Catch WAE As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim WAE As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            WAE.ErrorNumber = enuExceptionNumber.AU2x6403_PreTest_Error

            Trace.TraceError("Error : " & WAE.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WAE
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Grades the learner's chart from an XML copy of the presentation. A chart type other than
    ''' bar3DChart or a grouping other than standard gives Html_Response_B. A series count other
    ''' than 3 gives Html_Response_A with #1 replaced by the count. Only when all three match is the
    ''' score 100. Every graded outcome, pass or fail, returns Ok; only exceptions signal an error.
    ''' Example: a standard 3D bar chart with 2 series scores 0 and the message shows 2.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is replaced on entry, so the caller never keeps a previous score even when an
        ' exception follows.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Dim GraphInformation As GraphInformation
        Try
            GraphInformation = Me.GetGraphInformation

            ' Checks run as chart type, then grouping, then series count, so a wrong type hides
            ' any series-count problem. A missing chart part leaves GraphType Nothing, which also
            ' fails here.
            If GraphInformation.GraphType <> "bar3DChart" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Compared case-sensitively with the literal standard; a Nothing value from a missing
            ' c:grouping element also fails.
            If GraphInformation.SsGraphType <> "standard" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            If GraphInformation.DataSeriesCount <> 3 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A").Replace("#1", GraphInformation.DataSeriesCount.ToString)
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Reached only when all three checks passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch wae As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim WAE As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            WAE.ErrorNumber = enuExceptionNumber.AU2x6403_Test_Error
            Trace.TraceError("Error : " & WAE.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WAE
        Finally
            GraphInformation = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Restores the user's settings and closes files. If the common tasks fail, application
    ''' settings are restored and that state is returned. When that state is None, the files in the
    ''' working and template folders are closed first, and a failure there is returned instead. On
    ''' the normal path the presentation settings are restored, files are closed, application
    ''' settings are restored, PowerPoint is quit for the hidden presentation, and the final tasks
    ''' run.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim TestCompleteReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Tâches communes à tous les testcomplete
            TestCompleteReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' Every exit from this branch restores application settings first, so the user's
            ' settings are put back even when the phase ends early.
            If TestCompleteReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then

                'Erreur Bloquante : Fermer tous les fichiers
                If TestCompleteReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.None Then
                    Dim CloseFilesReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
                    CloseFilesReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If CloseFilesReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return CloseFilesReadyState
                    End If
                End If

                '------------- RESTAURATION DES PARAMETRES DE L'APPLICATION -------------

                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return TestCompleteReadyState
            End If

            'Restauration des paramètres de la présentation
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            ' Fermer le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Fermer tous les fichiers
            TestCompleteReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            ' A failure here returns before the application settings are restored below.
            If TestCompleteReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return TestCompleteReadyState
            End If

            ' Restaurer les paramètres d'application
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            ' Fermer tous les fichiers
            TestCompleteReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

            If TestCompleteReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return TestCompleteReadyState
            End If

            ' Runs only after the working file and all other files are closed and the application
            ' settings are restored.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' Tâches finales
            TestCompleteReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If TestCompleteReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return TestCompleteReadyState
            End If

        Catch wae As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim WAE As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            WAE.ErrorNumber = enuExceptionNumber.AU2x6403_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", WAE.ToString))

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WAE
        Finally
            ' Cleared on every exit, early returns included, so the presentation must be reopened
            ' by Init before it can be used again.
            presentation = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Other Methods "

    ''' <summary>
    ''' Saves the presentation as a single-file XML package and reads only the part
    ''' /ppt/charts/chart1.xml. Within its plotArea, the chart type element's local name becomes
    ''' GraphType, the first attribute of c:grouping becomes SsGraphType, and each c:ser element
    ''' adds one to DataSeriesCount. If the part or plotArea is missing, the structure comes back
    ''' with Nothing strings and a count of 0, which Test grades as a wrong type.
    ''' </summary>
    Private Function GetGraphInformation() As GraphInformation
        Dim document As New XmlDocument
        Dim nsmgr As XmlNamespaceManager = Nothing
        Dim xpnavXMLfile As Xml.XPath.XPathNavigator = Nothing
        Dim xpniterXMLfile As Xml.XPath.XPathNodeIterator = Nothing
        Dim xpniterSheets As Xml.XPath.XPathNodeIterator = Nothing
        ' A fixed file name in the working folder, so every call writes its copy to the same path.
        Dim sCopyFileName As String = String.Concat(Me.Paths.WorkingFolder(Me.Resources), "\PowerPoint.xml")
        Dim GraphInformation As New GraphInformation

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "GetGraphInformation")
        Try
            ' SaveCopyAs exports the presentation's current state, including changes not yet
            ' saved, without changing the file the presentation is open from.
            presentation.SaveCopyAs(sCopyFileName, Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsXMLPresentation)

            document.Load(sCopyFileName)
            nsmgr = New XmlNamespaceManager(document.NameTable)
            ' The pkg prefix is bound to whatever namespace the package root uses, so the XPath
            ' query matches that namespace exactly.
            nsmgr.AddNamespace("pkg", document.DocumentElement.NamespaceURI)
            xpnavXMLfile = document.CreateNavigator()
            xpniterXMLfile = xpnavXMLfile.Select("/pkg:package/pkg:part[@pkg:name='/ppt/charts/chart1.xml']/pkg:xmlData", nsmgr)
            If xpniterXMLfile.MoveNext Then
                ' Moves from pkg:xmlData to its first element child, the root of the chart part,
                ' whose declaration of the c prefix is registered for the next query.
                xpniterXMLfile.Current.MoveToChild(Xml.XPath.XPathNodeType.Element)
                nsmgr.AddNamespace("c", xpniterXMLfile.Current.GetNamespace("c"))
                xpniterSheets = xpniterXMLfile.Current.Select("c:chart/c:plotArea", nsmgr)
                If xpniterSheets.MoveNext Then
                    ' ReadSubtree limits the reader to plotArea and its descendants, so the loop
                    ' below stops at plotArea's end tag.
                    Dim subReader As XmlReader = xpniterSheets.Current.ReadSubtree
                    ' The first Read lands on plotArea and two more move on twice, so GraphType is
                    ' the local name of the third node counted from plotArea. Example: if
                    ' plotArea's first child is an empty element followed by bar3DChart, GraphType
                    ' becomes bar3DChart.
                    If subReader.Read Then
subReader.Read()
subReader.Read()
                        GraphInformation.GraphType = subReader.LocalName
                    End If
                    Do While subReader.Read
                        ' Name is the prefixed name, so elements are matched only when the file
                        ' uses the prefix c literally.
                        If subReader.Name = "c:grouping" And subReader.NodeType = Xml.XmlNodeType.Element Then
                            If subReader.HasAttributes Then
                                ' Takes the value of the element's first attribute; if several
                                ' c:grouping elements occur, the last one read wins.
                                GraphInformation.SsGraphType = subReader.GetAttribute(0)
                            End If
                        End If
                        If subReader.Name = "c:ser" And subReader.NodeType = Xml.XmlNodeType.Element Then
                            ' Counts every c:ser start tag anywhere under plotArea, so series from
                            ' several chart groups add together; three c:ser elements give 3,
                            ' which Test accepts.
                            GraphInformation.DataSeriesCount += 1
                        End If

                    Loop
                End If
            End If

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "GetGraphInformation")
            Return GraphInformation
        Catch wae As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "GetGraphInformation")
            Throw
        Catch ex As Exception
            ' Any failure from saving the XML copy through parsing ends here, under the
            ' GetGraphInformation error number.
            Dim WAE As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'analyse du fichier XML"), ex)
            WAE.ErrorNumber = enuExceptionNumber.AU2x6403_GetGraphInformation_Error

            Trace.TraceError(String.Concat("Error : ", WAE.ToString))
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "GetGraphInformation")
            Throw WAE
        Finally
            document = Nothing
            nsmgr = Nothing
            xpnavXMLfile = Nothing
            xpniterXMLfile = Nothing
            xpniterSheets = Nothing
        End Try

    End Function

#End Region

#End Region

    ''' <summary>
    ''' Result of GetGraphInformation. As a value type it starts with Nothing strings and a zero
    ''' count, which is what Test receives when no chart is found.
    ''' </summary>
    Private Structure GraphInformation
        Public GraphType As String
        Public DataSeriesCount As Integer
        Public SsGraphType As String
    End Structure

    ''' <summary>
    ''' Error numbers set on the wrapping WindowsApplicationException: one for each of the six
    ''' phases and one for GetGraphInformation, so a logged failure shows where it arose.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6403_PreInit_Error = 22492806
        AU2x6403_Init_Error = 22492807
        AU2x6403_InitComplete_Error = 22492808
        AU2x6403_PreTest_Error = 22492809
        AU2x6403_Test_Error = 22492810
        AU2x6403_TestComplete_Error = 22492811
        AU2x6403_GetGraphInformation_Error = 22492812
    End Enum

End Class
