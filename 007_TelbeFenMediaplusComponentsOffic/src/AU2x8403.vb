' Runs one PowerPoint exercise through the host's phases. PreInit checks the application and saves
' the user's settings. Init copies the exercise file into the working folder and opens it.
' InitComplete tags slide 4 and saves, PreTest checks that the presentation is still intact, Test
' grades the chart found in it, and TestComplete restores settings and closes files. The phases
' share two fields, the saved user parameters and the open presentation, so they must run in that
' order; each returns early on any non-Ok ReadyState from a helper, rethrows
' WindowsApplicationException unchanged and wraps any other exception with its own error number.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Win32
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.XPath

Imports Pres = Microsoft.Office.Interop.PowerPoint
Imports Base = TelbeFen.Mediaplus.Client.Plugin.Base
Imports AssignedUnit = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit

''' <summary>
''' Each public override pairs a DebutTrace on entry with a FinTrace on every exit path, including
''' early returns and rethrows, so the trace stays balanced; keep that pairing when adding a new
''' return point.
''' </summary>
Friend Class AU2x8403
    Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' Consecutive codes, one per phase plus one for the XML analysis; each is set as ErrorNumber
    ''' on the WindowsApplicationException that wraps an unexpected failure in that method.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Exception : Une erreur est survenue durant la phase de pré - initialisation de la classe
        ''' </summary>
        AU2x8403_preinit_error = 74531832

        ''' <summary>
        ''' Exception : Une erreur est survenue durant la phase d'initialisation de la classe
        ''' </summary>
        AU2x8403_init_error = 74531833

        ''' <summary>
        ''' Exception : Une erreur est survenue durant la phase d'initialisation de la classe
        ''' </summary>
        AU2x8403_initcomplete_error = 74531834

        ''' <summary>
        ''' Exception : Une erreur est survenue durant la phase pre-test de la classe
        ''' </summary>
        AU2x8403_pretest_error = 74531835

        ''' <summary>
        ''' Exception : Une erreur est survenue durant la phase test de la classe
        ''' </summary>
        AU2x8403_test_error = 74531836

        ''' <summary>
        ''' Exception : Une erreur est survenue durant la phase testcomplete de la classe
        ''' </summary>
        AU2x8403_testcomplete_error = 74531837

        ''' <summary>
        ''' Exception : Une erreur est survenue durant la phase d'analyse du fichier XML
        ''' </summary>
        AU2x8403_getgraphinformation_error = 74531838

    End Enum

#End Region

#Region "Fields"

    ''' <summary>
    ''' Filled by PreInit and read by Init and by every restore call in TestComplete, so PreInit
    ''' must run before those phases.
    ''' </summary>
    Dim userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set when Init opens the working file and used by InitComplete, PreTest and
    ''' GetGraphInformation. TestComplete clears it in its Finally, so after TestComplete a new Init
    ''' is needed before the presentation can be used again.
    ''' </summary>
    Dim presentation As Pres.Presentation = Nothing

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid()
        End Get
    End Property


    ''' <summary>
    ''' Shadows the base member to expose the base pioPaths field typed as Component.Paths. Indexed
    ''' with Resources, it gives the working folder used as the copy destination and for the XML
    ''' export.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' A direct CType, so a pioPaths of any other type throws InvalidCastException here
            ' rather than yielding Nothing.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods - Implements AssignedUnitModel"

    ''' <summary>
    ''' Runs its checks in sequence and stops at the first non-Ok state: application installed, no
    ''' leftover dialog box, common cleanup, saving the user's settings and the template check.
    ''' Reaching the end returns the base class's PreInit state.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' ####### (1) Checks installed application and presence of AU  #######
            Dim returnReady As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If returnReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnReady
            End If

            ' ####### (2) Checks if a there are one or more dialog boxes with the name = ApplicationProcessName  #######
            returnReady = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If returnReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnReady
            End If

            ' ####### (3) Checks if a dialog box with the name = ApplicationProcessName ; test if . doc, .dot, .ppt, pot is open ; closes dialog box ####### 

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            ' ####### (4) Saves the user's parameters ####### 
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)


            ' ####### (5) Checks if template's files exists  #######
            returnReady = My.Component.PreInit.FinalTasks(Resources)
            ' The user's settings are already saved when this check runs, so a non-Ok result here
            ' still leaves userParameters filled for TestComplete to restore.
            If returnReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnReady
            End If


        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Wraps anything other than WindowsApplicationException so the caller gets one
            ' exception type carrying the class name and AU2x8403_preinit_error, with the original
            ' kept as the inner exception.
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            waex.ErrorNumber = CInt(enuExceptionNumber.AU2x8403_preinit_error)
            Trace.TraceError("Error : " & waex.ToString())

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw waex
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function


    ''' <summary>
    ''' Copies the exercise source file to the working folder under its destination name, opens that
    ''' copy in PowerPoint, then records presentation settings. Only the common-tasks check can end
    ''' it early; the results of the later helpers are not inspected.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so the Finally can clear it on every exit.
        Dim fileInfos As FileInfos = Nothing

        Try

            ' ####### (1) common tasks #######
            Dim returnReady As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If returnReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return returnReady
            End If

            ' ####### (2) placer les fichiers à corriger dans le dossier stagiaire ####### 
            Dim fileInfosSources As New FolderInfos()
            fileInfosSources.SourceFolder = Paths.SourceFilePath
            ' The copy goes from the component's source folder into the folder returned by
            ' Paths(Resources), the same folder GetGraphInformation later writes its XML export
            ' into.
            fileInfosSources.DestinationFolder = Paths(Resources)

            ' Both names come from resources. The destination key File_DestinationName_1 is the
            ' one openFile receives below and PreTest passes to GetPresentation, so all three must
            ' stay in agreement.
            fileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fileInfosSources.FileInfosList.Add(fileInfos)

            FileSystem.FileCopy(fileInfosSources, False)

            ' ####### (4) Activates PowerPoint and displays the presentation requested
            My.Component.ApplicationManager.Application.Activate()

            '*******************************************************************************
            '****** effectue l'ouverture du fichier de travail et l'affiche
            '*******************************************************************************
            presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)


            ' ####### (5)  Resizes window  ####### 
            If Not presentation Is Nothing Then
                ' Maximizes only when openFile returned a presentation; if it returned Nothing,
                ' Init still continues and the field stays Nothing for the later phases.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Pres.PpWindowState.ppWindowMaximized
            End If


            ' ####### (6) Saves Presentation's user'parameters (version, size, position)
            My.Component.Init.SaveParamPresentation(userParameters)

            ' ####### (7) Final tasks  ####### 
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw


        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            waex.ErrorNumber = CInt(enuExceptionNumber.AU2x8403_init_error)
            Trace.TraceError("Error : " & waex.ToString())

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw waex

        Finally
            fileInfos = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Prepares the opened file by showing slide 4 in normal view and tagging its shapes, then
    ''' saves, so the tagged state is on disk before grading begins.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            My.Component.InitComplete.CommonTasks(presentation)

            ' Slide 4 here must match the slide given to TagShapes and to ObjectDeletedOrAdded in
            ' PreTest; changing one without the others breaks the pre-test.
            My.Component.InitComplete.ActiveSlide(Pres.PpViewType.ppViewNormal, 4, True)

            ' Works on the application's ActivePresentation rather than the field, so the exercise
            ' presentation must be the active one at this point.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)


            ' Runs the ribbon FileSave command, which acts on whichever presentation is active,
            ' rather than calling Save on the field.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' ####### (16) Final tasks  ####### 
            Dim returnReady = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If returnReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return returnReady
            End If


        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception

            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            waex.ErrorNumber = CInt(enuExceptionNumber.AU2x8403_initcomplete_error)
            Trace.TraceError("Error : " & waex.ToString())

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw waex

        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()


    End Function


#Region "Methods - PreTest"

    ''' <summary>
    ''' Checks in order, stopping at the first non-Ok state: common tasks, the presentation lookup,
    ''' that it is active, its tag, the slide count and the object check on slide 4. Test should
    ''' only run once this returns the base Ok state.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try


            ' Starts as Nothing; each helper call replaces it before it is read, so no check sees
            ' a stale value.
            Dim returnReady As AssignedUnit.ReadyState = Nothing

            '****** adds specific tasks for PRETEST 

            ' ####### (1) Common Tasks  #######
            returnReady = My.Component.PreTest.CommonTasks(Resources)
            If returnReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReady
            End If


            '****** checks if a file is displayed  
            My.Component.ApplicationManager.Activate(False)

            ' ####### (2) Gets the object presentation  #######
            returnReady = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            ' Every later check uses the presentation field, so this lookup has to succeed before
            ' any of them can run.
            If returnReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReady
            End If


            ' ####### (3) Checks if the PowerPoint presentation is active  ####### 
            returnReady = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If returnReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReady
            End If


            ' ####### (4) If Presentation = ActivePresentation then test jalralor.shape  ####### 
            returnReady = My.Component.PreTest.TagOk(Resources, presentation)
            If returnReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReady
            End If


            ' ####### (5) Checks the number of slides  ####### 
            returnReady = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            ' The literal 5 is the slide count passed to SlidesOk; adding or removing slides in
            ' the exercise file means changing it.
            If returnReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReady
            End If

            ' ####### (6) Checks if the specific paragraphs has been correctly deleted ####### 
            returnReady = My.Component.PreTest.ObjectDeletedOrAdded(Resources, presentation, 4, "JALRALOR2", True, 1, Resources.GetBaseStringValue("Var_ObjectName1"))
            ' The slide number 4 ties this check to the slide shown and tagged during
            ' InitComplete.
            If returnReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReady
            End If

            ' ####### (7) Final tasks  ####### 
            returnReady = My.Component.PreTest.FinalTasks(Resources)
            If returnReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReady
            End If


        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            waex.ErrorNumber = CInt(enuExceptionNumber.AU2x8403_pretest_error)
            Trace.TraceError("Error : " & waex.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw waex

        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Structure containing information about a graph
    ''' </summary>
    ''' <remarks></remarks>
    Private Structure GraphInformation
        ''' <summary>
        ''' Type of graph, i.e. bar3DChart, lineChart, pieChart, ...
        ''' </summary>
        ''' <remarks></remarks>
        Public GraphType As String

        ''' <summary>
        ''' Number of data series
        ''' </summary>
        ''' <remarks></remarks>
        Public DataSeriesCount As Integer

        ''' <summary>
        ''' Sous type of graph, i.e. standard, stacked, 100% stacked, ...
        ''' </summary>
        ''' <remarks></remarks>
        Public SsGraphType As String

    End Structure

#End Region

#Region "Methods - Test"

    ''' <summary>
    ''' Grades in three gates. The chart type must be bar3DChart, the grouping must be standard, and
    ''' there must be exactly 3 series. The first failed gate sets score 0 and a matching message,
    ''' and passing all three gives 100 and the well-done message. Every graded outcome returns Ok;
    ''' only an exception signals a failure of the test itself.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Assigned before the Try, so the caller's result is always a fresh object, even when an
        ' exception escapes.
        result = New Result()
        Dim GraphInformation As GraphInformation
        Try

            ' ####### (1) Gets Graph's information
            GraphInformation = GetGraphInformation()

            ' ####### (2) Checks the type of the graph
            If GraphInformation.GraphType <> "bar3DChart" Then
                ' Also reached when no chart1 part was found. GraphType is then Nothing, which
                ' VB's <> compares as an empty string, so it differs from "bar3DChart" and gives
                ' response B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else

                ' ####### (3) Checks the type of the sub-graph
                If Not GraphInformation.SsGraphType = "standard" Then
                    ' A chart whose grouping reads "stacked" lands here with response B. So does a
                    ' chart whose grouping element was never read, since SsGraphType is then
                    ' Nothing.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")

                    Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    ' ####### (3) Checks the number of series
                    If GraphInformation.DataSeriesCount <> 3 Then
                        ' The template's "#1" is replaced by the counted series, so a chart with 2
                        ' series yields the SRF text with "2" in that place.
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_SRF").Replace("#1", GraphInformation.DataSeriesCount.ToString)

                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                        Return New Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    Else
                        ' Example: bar3DChart, grouping "standard" and three c:ser elements reach
                        ' this branch and score 100.
                        result.Score = 100
                        result.Message = Resources.HtmlWellDone
                    End If
                End If
            End If

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            waex.ErrorNumber = CInt(enuExceptionNumber.AU2x8403_test_error)
            Trace.TraceError("Error : " & waex.ToString())

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw waex
        Finally
            GraphInformation = Nothing
        End Try

        '*************************************************

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Only the full-marks branch gets here; every other graded outcome already returned inside
        ' the Try.
        Return New Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Returns the Graph's information
    ''' </summary>
    ''' <returns>object GraphInformation</returns>
    ''' <remarks></remarks>
    Private Function GetGraphInformation() As GraphInformation

        ' Exports a copy of the presentation as one flat XML package, finds the
        ' /ppt/charts/chart1.xml part and walks its plotArea to read the chart type, grouping and
        ' series count. A missing element leaves the matching fields at their defaults instead of
        ' failing.
        Dim xmlDoc As New XmlDocument
        Dim nsmgr As XmlNamespaceManager = Nothing
        Dim Xp_Select_Package As XPathNodeIterator = Nothing
        Dim Xp_Select_Parts As XPathNodeIterator = Nothing
        ' The export is written to PowerPoint.xml in the working folder on each call.
        Dim filePathDestinationWithoutExtension As String = Paths(Resources) & "\PowerPoint.xml"
        ' A Structure, so it starts with Nothing strings and a zero count, and DataSeriesCount can
        ' be incremented without setup.
        Dim graphInfo As GraphInformation
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "GetGraphInformation")

        Try
            ' SaveCopyAs leaves the open presentation and its file name as they were, so grading
            ' does not redirect later saves to the XML file.
            presentation.SaveCopyAs(filePathDestinationWithoutExtension, Pres.PpSaveAsFileType.ppSaveAsXMLPresentation, Microsoft.Office.Core.MsoTriState.msoTriStateMixed)

            xmlDoc.Load(filePathDestinationWithoutExtension)

            nsmgr = New XmlNamespaceManager(xmlDoc.NameTable)
            ' The pkg prefix is bound to whatever namespace the root element uses, so the XPath
            ' matches the package without hard-coding its URI.
            nsmgr.AddNamespace("pkg", xmlDoc.DocumentElement.NamespaceURI)
            ' Selects only the xmlData wrapper of the chart1 part, so any other chart in the
            ' presentation is never graded.
            Xp_Select_Package = xmlDoc.CreateNavigator().Select("/pkg:package/pkg:part[@pkg:name='/ppt/charts/chart1.xml']/pkg:xmlData", nsmgr)

            If Xp_Select_Package.MoveNext Then

                ' Moves from xmlData to its first child element, the chart part's root, so the
                ' next Select is relative to that root.
                Xp_Select_Package.Current.MoveToChild(XPathNodeType.Element)
                ' The c prefix is resolved from the namespaces in scope on that root, so the c:
                ' names used in the Select and in the reader checks follow the document's own
                ' declaration.
                nsmgr.AddNamespace("c", Xp_Select_Package.Current.GetNamespace("c"))
                Xp_Select_Parts = Xp_Select_Package.Current.Select("c:chart/c:plotArea", nsmgr)

                If Xp_Select_Parts.MoveNext Then

                    ' ReadSubtree limits the reader to the plotArea element and its descendants,
                    ' so the loop below cannot count series outside it.
                    Dim reader As XmlReader = Xp_Select_Parts.Current.ReadSubtree()

                    ' The first Read lands on plotArea itself, and the next two step past it and
                    ' its first child; the local name of that third node is taken as the chart
                    ' type. This depends on plotArea's first child being a single empty element.
                    ' XmlDocument drops insignificant whitespace by default, so no whitespace
                    ' nodes shift the position.
                    If reader.Read Then
                        reader.Read()
                        reader.Read()
                        graphInfo.GraphType = reader.LocalName
                    End If

                    While reader.Read()

                        ' GetAttribute(0) returns the first attribute's value, such as "standard";
                        ' if several grouping elements occur, the last one read wins.
                        If (reader.Name = "c:grouping" And reader.NodeType = XmlNodeType.Element AndAlso reader.HasAttributes) Then
                            graphInfo.SsGraphType = reader.GetAttribute(0)
                        End If
                        ' Counts every c:ser start tag in the subtree, across all chart groups,
                        ' while the NodeType test skips end tags. Example: three series give 3,
                        ' which Test accepts.
                        If (reader.Name = "c:ser" And reader.NodeType = XmlNodeType.Element) Then
                            graphInfo.DataSeriesCount += 1
                        End If

                    End While

                End If

            End If

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "GetGraphInformation")
            Return graphInfo

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "GetGraphInformation")
            Throw
        Catch ex As Exception
            ' Wraps the failure with AU2x8403_getgraphinformation_error. Test's handler then
            ' rethrows it unchanged, because it is already a WindowsApplicationException.
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du fichier XML", ex)
            waex.ErrorNumber = CInt(enuExceptionNumber.AU2x8403_getgraphinformation_error)
            Trace.TraceError("Error : " & waex.ToString())

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "GetGraphInformation")
            Throw waex
        Finally
            xmlDoc = Nothing
            nsmgr = Nothing
            Xp_Select_Package = Nothing
            Xp_Select_Parts = Nothing
        End Try

    End Function

#End Region

#Region "Methods - TestComplete"

    ''' <summary>
    ''' Cleans up after the exercise. It restores presentation and application settings, closes the
    ''' working file, other files and the files in the working and template folders, then runs the
    ''' final tasks. userParameters must still hold what PreInit saved.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            '########################################
            '****** adds specific tasks for TESTCOMPLETE 

            Dim returnReady As AssignedUnit.ReadyState

            '****** (1) Common Tasks  
            returnReady = My.Component.TestComplete.CommonTasks(Resources)
            ' When CommonTasks is not Ok, application settings are restored before returning
            ' either way. If the state is None, files in the working and template folders are
            ' closed first, and a failed close returns its own state. Otherwise the original state
            ' comes back, so None followed by a successful close returns None, not Ok.
            If returnReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If returnReady.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim retour As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return retour
                    End If

                End If
                '****** restores application's user parameters (in case of error before RestoreParamApp())
                My.Component.TestComplete.RestoreParamApplication(userParameters)

                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnReady
            End If

            '****** (2) restores Presentation's user parameters (version, size, position)
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            '****** (3) closes files opened (file source, pret file, JALRALOR file, event before PreInit if this objects are active
            'cette partie est utile pour que TestComplete ne passe pas... uniquement dans le cas où les classes précédentes n'ont pas correctement supprimé le(s) fichier(s)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            '****** (4)  closes other ".ppt" file
            returnReady = My.Component.TestComplete.CloseOtherFiles(Resources)
            If returnReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnReady
            End If

            ' Application settings are restored before the folder files are closed, the same order
            ' as on the early-exit path above.
            My.Component.TestComplete.RestoreParamApplication(userParameters)
            returnReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If returnReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnReady
            End If

            ' Reached only after the folder files closed with an Ok state.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            '****** (5) Final tasks  
            returnReady = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If returnReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnReady
            End If


        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            waex.ErrorNumber = CInt(enuExceptionNumber.AU2x8403_testcomplete_error)
            Trace.TraceError("Error : " & waex.ToString())

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw waex

        Finally
            ' Runs on every exit, including errors, so the presentation reference never outlives
            ' this phase.
            presentation = Nothing
        End Try

        '*************************************************

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region


#End Region

End Class
