' Grades a PowerPoint exercise through a fixed lifecycle. PreInit checks the application, Init
' copies and opens the working presentation, and InitComplete tags slide 2 and saves. PreTest runs
' guard checks, Test scores the table on slide 2, and TestComplete restores settings and closes
' files. Init fills the shared presentation field, later phases read it, and TestComplete clears
' it, so Init must run before the other phases that use it. The userParameters field captured in
' PreInit is restored in TestComplete. Every phase returns early on the first non-Ok ReadyState. A
' WindowsApplicationException is rethrown as is, and any other exception is wrapped with this
' class's phase-specific error number.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports System.Xml.XPath
Imports System.Xml
Friend Class AU2x6410
    Inherits AssignedUnitModel


#Region "Enumerations"

    ''' <summary>
    ''' Error numbers stamped on wrapped exceptions, one per phase plus one for the XML analysis, so
    ''' a logged failure shows which step failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6410_PreInit_Error = 22492852
        AU2x6410_Init_Error = 22492853
        AU2x6410_InitComplete_Error = 22492854
        AU2x6410_PreTest_Error = 22492855
        AU2x6410_Test_Error = 22492856
        AU2x6410_TestComplete_Error = 22492857
        AU2x6410_AnalyseTableEffects_Error = 22492858
    End Enum
    ''' <summary>
    ''' Outcome of AnalyseTableEffects. Test maps NotCorrect and NoBiseauEffect to response B and
    ''' NotCorrectBiseauEffect to response C. Only Valid lets Test go on to the vertical anchoring
    ''' check.
    ''' </summary>
    Private Enum AnalyseGraphState
        NotCorrect = 0
        NoBiseauEffect = 1
        NotCorrectBiseauEffect = 2
        Valid = 3
    End Enum
#End Region

#Region "Declarations"
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, handed to the Init tasks, and given back to the
    ''' restore calls in TestComplete; a later phase sees whatever PreInit captured.
    ''' </summary>
    Private userParameters As UserParameters
    ''' <summary>
    ''' Opened in Init and used by every later phase and by AnalyseTableEffects. It is Nothing
    ''' before Init and again after TestComplete's Finally.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
#End Region

#Region "Properties"


    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property


    ''' <summary>
    ''' Views the base pioPaths as the component-specific Paths type; DirectCast fails if the base
    ''' holds a different type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(MyBase.pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#Region "Public AssignedUnitModel Methods"

#Region "Pre Initialisation"

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Call Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The checks run in a set order: first that the application is installed, then that no
        ' dialog box is open. A failed check returns before the common tasks or parameter saving
        ' run.
        Try
            'Vérifier Presence Office
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit") : Return oReadyState
            End If

            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit") : Return oReadyState
            End If

            ' The user's application parameters are saved only after the common tasks, and
            ' TestComplete later restores from this snapshot.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            oReadyState = My.Component.PreInit.FinalTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit") : Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x6410_PreInit_Error}
            Trace.TraceError("Error : " & exc.ToString())
            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exc
        End Try

        Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' After every check reports Ok, the base implementation supplies the final ready state.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Initialisation"


    Public Overrides Function Init() As AssignedUnit.ReadyState
        Call Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim cFiles As FileInfos
        Dim cFolders As FolderInfos

        Try
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init") : Return oReadyState
            End If

            ' Builds a one-file copy job: the source file named by the File_SourceName_1 resource
            ' in SourceFilePath goes to the working folder under the File_DestinationName_1 name.
            cFolders = New FolderInfos
            cFolders.SourceFolder = Paths.SourceFilePath
            cFolders.DestinationFolder = Paths(Resources)

            cFiles = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            cFolders.FileInfosList.Add(cFiles)
            FileSystem.FileCopy(cFolders, False)

            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copy editable (ReadOnly false), keeping its own file name (Untitled
            ' false), and with a window (WithWindow true). This is why the later FileSave writes
            ' back to the working file that PreTest reopens.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' The window is maximized only when Open returned a presentation.
            If (presentation IsNot Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Presentation settings are saved after the file is open, so there is something to
            ' read from.
            My.Component.Init.SaveParamPresentation(userParameters)
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch exc1 As WindowsApplicationException
            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x6410_Init_Error}
            Trace.TraceError("Error : " & oExc.ToString())
            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oExc
        Finally
            cFolders = Nothing
            cFiles = Nothing

        End Try
        Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

#End Region

#Region "Initialisation complete"

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Call Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Shows slide 2 in normal view before tagging, the same slide Test later inspects.
            My.Component.InitComplete.CommonTasks(presentation)
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)
            ' Tags the shapes on slide 2. Both ObjectDeletedOrAdded and CheckPresentationShape
            ' later look up the table by the "JALRALOR2" tag.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)

            ' Saving right after tagging stores the tags in the working file, where PreTest and
            ' Test look for "JALRALOR2".
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' The final tasks run after the save, so a non-Ok result here still leaves the tagged
            ' file on disk.
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete") : Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x6410_InitComplete_Error}
            Trace.TraceError("Error : " & exc.ToString())
            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exc
        End Try

        Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "Pré Correction"
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Call Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Guard chain in a fixed order. The presentation is fetched before it is checked for
            ' being active, for its tag and for its slides, and the first non-Ok state is returned
            ' to the caller.
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState
            End If

            My.Component.ApplicationManager.Activate(False)

            oReadyState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState
            End If
            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState
            End If

            oReadyState = My.Component.PreTest.TagOk(Resources, presentation)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState
            End If

            oReadyState = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState
            End If

            ' Compares slide 2's shapes against the "JALRALOR2" tags written in InitComplete,
            ' passing the expected object name from the Var_ObjectName2 resource. A deleted or
            ' added object yields a non-Ok state here.
            oReadyState = My.Component.PreTest.ObjectDeletedOrAdded(Resources, presentation, 2, "JALRALOR2", True, 1, Resources.GetBaseStringValue("Var_ObjectName2"))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState
            End If

            oReadyState = My.Component.PreTest.FinalTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState
            End If


        Catch ex As WindowsApplicationException
            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x6410_PreTest_Error}
            Trace.TraceError("Error : " & oExc.ToString())
            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oExc
        End Try

        Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region


#Region "Test"

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim shapeState As New Tag.ShapeState
        Dim oTable As Microsoft.Office.Interop.PowerPoint.Table = Nothing
        Dim oAnalyseGraphState As AnalyseGraphState
        Dim oTag As New Tag

        Call Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A fresh Result is assigned first, so every return path carries a Score and Message set
        ' during this call.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' The tag lookup gives the index of the tagged shape on slide 2. If that shape holds
            ' no table, reading .Table fails and the generic catch wraps it with the Test error
            ' number.
            shapeState = oTag.CheckPresentationShape(presentation, 2, "JALRALOR2", True)
            oTable = presentation.Slides(2).Shapes(shapeState.ShapeIndex).Table
            oAnalyseGraphState = AnalyseTableEffects(oTable)

            ' Effects are judged before anchoring, so a table with wrong effects gets response B
            ' or C even if its anchoring is also wrong. For example, a 3×4 table with 12 dkEdge
            ' cells but 11 softRound bevels returns response C.
            If oAnalyseGraphState = AnalyseGraphState.NotCorrect Or oAnalyseGraphState = AnalyseGraphState.NoBiseauEffect Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If oAnalyseGraphState = AnalyseGraphState.NotCorrectBiseauEffect Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Every cell of every row must be anchored to the middle vertically. The first cell
            ' that is not ends the test with response A.
            For Each oRow As Microsoft.Office.Interop.PowerPoint.Row In oTable.Rows
                For Each oCell As Microsoft.Office.Interop.PowerPoint.Cell In oRow.Cells
                    If oCell.Shape.TextFrame.VerticalAnchor <> MsoVerticalAnchor.msoAnchorMiddle Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_A")
                        Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Next oCell
            Next oRow

            ' Reached only when the effects are Valid and every cell passed the anchoring check.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x6410_Test_Error}
            Trace.TraceError("Error : " & exc.ToString())
            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exc
        Finally
            oTag = Nothing
            shapeState = New Tag.ShapeState
            oTable = Nothing
        End Try

        Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Call Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' The CommonTasks state decides the cleanup path. Only the None state closes the files
            ' in the working and template folders. Other non-Ok states skip that and only restore
            ' the application parameters.
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReadyState2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oReadyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        ' The application parameters are restored even when closing the folder
                        ' files fails, before that failure is returned.
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return oReadyState2
                    End If
                End If

                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' On the Ok path the steps run in this order: restore the presentation settings, close
            ' the working file, close the other files, restore the application settings, close the
            ' folder files, quit for a hidden presentation, then run the final tasks.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return oReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(userParameters)
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return oReadyState
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            oReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x6410_TestComplete_Error}
            Trace.TraceError("Error : " & exc.ToString())
            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exc
        Finally
            ' The presentation reference is released on every outcome, so a later Test call would
            ' have no presentation to inspect.
            presentation = Nothing
        End Try

        Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

#Region "Private Methods"


    ''' <summary>
    ''' Reads the cell effects of the slide 2 table from a flat-XML copy of the presentation. It
    ''' counts 3D cells with the dkEdge material and bevels with the softRound preset, and compares
    ''' both counts with the Interop table's cell count.
    ''' </summary>
    Private Function AnalyseTableEffects(ByVal table As Microsoft.Office.Interop.PowerPoint.Table) As AnalyseGraphState
        Dim oXMLDoc As New XmlDocument
        Dim oXmlNs As XmlNamespaceManager = Nothing
        Dim oNav As XPathNavigator = Nothing
        Dim oNodes As XPathNodeIterator = Nothing
        Dim oNode As XPathNavigator = Nothing
        Dim oRdr As XmlReader = Nothing
        ' The XML copy is written into the working folder as PowerPoint.xml.
        Dim sFileName As String = String.Concat(Paths(Resources), "\PowerPoint.xml")
        Dim numEff3D As Integer = 0
        Dim numBevel As Integer = 0
        Dim cellsCount As Integer
        Call Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "AnalyseTableEffects")

        Try

            ' SaveCopyAs in the single-file XML format puts every package part in one document as
            ' pkg:part elements. The open presentation keeps its own file name.
            presentation.SaveCopyAs(sFileName, Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsXMLPresentation, MsoTriState.msoTriStateMixed)

            ' With no resolver, loading the document fetches no external DTDs or entities.
            oXMLDoc.XmlResolver = Nothing
            oXMLDoc.Load(sFileName)
            oXmlNs = New XmlNamespaceManager(oXMLDoc.NameTable)
            ' The pkg prefix is bound to whatever namespace the root element uses, so the XPath
            ' matches without hard-coding that URI.
            oXmlNs.AddNamespace("pkg", oXMLDoc.DocumentElement.NamespaceURI)
            oNav = oXMLDoc.CreateNavigator()

            ' Selects the XML content of the slide 2 part, the same slide the tag lookup uses.
            oNodes = oNav.Select("/pkg:package/pkg:part[@pkg:name='/ppt/slides/slide2.xml']/pkg:xmlData", oXmlNs)
            If oNodes.MoveNext Then
                ' Moves to the slide's root element and binds the p and a prefixes from the
                ' namespaces declared in scope there.
                oNodes.Current.MoveToChild(XPathNodeType.Element)
                oXmlNs.AddNamespace("p", oNodes.Current.GetNamespace("p"))
                oXmlNs.AddNamespace("a", oNodes.Current.GetNamespace("a"))

                ' Each SelectSingleNode takes the first match, so only the first graphicFrame in
                ' the slide's shape tree is examined. A frame without a:tbl gives NotCorrect.
                oNode = oNodes.Current.SelectSingleNode("p:cSld", oXmlNs).SelectSingleNode("p:spTree", oXmlNs).SelectSingleNode("p:graphicFrame", oXmlNs).SelectSingleNode("a:graphic", oXmlNs).SelectSingleNode("a:graphicData", oXmlNs).SelectSingleNode("a:tbl", oXmlNs)

                If oNode Is Nothing Then
                    Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "AnalyseTableEffects", "NotCorrect -> oTable=Nothing")
                    Return AnalyseGraphState.NotCorrect
                End If

                ' The reader covers only the table's subtree. Reader.Name is the qualified name as
                ' written, so the matches depend on the file using the "a" prefix.
                oRdr = oNode.ReadSubtree

                ' Counts every matching element anywhere in the table. A cell3D or bevel with
                ' another preset is read but not counted.
                Do While oRdr.Read
                    If oRdr.Name = "a:cell3D" And oRdr.NodeType = XmlNodeType.Element Then
                        If oRdr.GetAttribute("prstMaterial") = "dkEdge" Then
                            numEff3D += 1
                        End If
                    End If
                    If oRdr.Name = "a:bevel" And oRdr.NodeType = XmlNodeType.Element Then
                        If oRdr.GetAttribute("prst") = "softRound" Then
                            numBevel += 1
                        End If
                    End If
                Loop
                ' The expected count is rows × columns from the Interop table. For 4 rows and 3
                ' columns that is 12: fewer than 12 dkEdge cells gives NoBiseauEffect, and 12 of
                ' them with only 11 softRound bevels gives NotCorrectBiseauEffect.
                cellsCount = table.Rows.Count * table.Columns.Count
                If numEff3D <> cellsCount Then
                    Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "AnalyseTableEffects", "NoBiseauEffect")
                    Return AnalyseGraphState.NoBiseauEffect
                End If
                If numBevel <> cellsCount Then
                    Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "AnalyseTableEffects", "NotCorrectBiseauEffect")
                    Return AnalyseGraphState.NotCorrectBiseauEffect
                End If
            End If

            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "AnalyseTableEffects", "Valid")
            Return AnalyseGraphState.Valid

        Catch ex As WindowsApplicationException
            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "AnalyseTableEffects")
            Throw
        Catch ex As Exception
            ' Parsing and COM failures are wrapped with the analysis error number. Test then
            ' rewraps this as a WindowsApplicationException and passes it on unchanged.
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du fichier XML", ex) With {.ErrorNumber = enuExceptionNumber.AU2x6410_AnalyseTableEffects_Error}
            Trace.TraceError("Error : " & exc.ToString())
            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString, "AnalyseTableEffects")
            Throw exc
        Finally
            oXMLDoc = Nothing
            oXmlNs = Nothing
            oNav = Nothing
            oNodes = Nothing
            oNode = Nothing
            oRdr = Nothing

        End Try

    End Function

#End Region

End Class
