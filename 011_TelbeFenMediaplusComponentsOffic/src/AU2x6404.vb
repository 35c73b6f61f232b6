' Drives one PowerPoint exercise through the host's assigned-unit lifecycle and grades a chart
' that the learner has to format. PreInit checks the application and saves its settings into
' userParameters. Init copies the exercise file into the working folder, opens it and keeps it in
' the presentation field. InitComplete and PreTest work on that presentation, and Test scores it
' through GetGraphInformation. TestComplete restores the saved settings, closes the files and
' clears the presentation. Every phase ends early by returning the first ReadyState that is not
' Ok, and wraps any unexpected exception in a WindowsApplicationException that carries the phase's
' own error number.
Imports System.Xml
Imports System.Xml.XPath
Imports Microsoft.Office.Core
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports ax_AU = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits
Imports pre = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreInit
Imports comp = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component
Imports AssignedUnit = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit

''' <summary>
''' Holds state between lifecycle calls, so the phases depend on each other: userParameters is
''' filled in PreInit and later read by Init and TestComplete, and presentation is opened in Init
''' and read by every later phase until TestComplete sets it back to Nothing.
''' </summary>
Friend Class AU2x6404
    Inherits AssignedUnitModel

#Region " Declaration des variables "
    ''' <summary>
    ''' Application and presentation settings saved by PreInit; TestComplete hands them back to the
    ''' Restore calls, so if PreInit never ran, nothing captured is restored.
    ''' </summary>
    Private userParameters As ax_AU.Tools.UserParameters
    ''' <summary>
    ''' Working-copy presentation opened in Init; it stays Nothing when Open returns nothing, and
    ''' the Finally block in TestComplete sets it to Nothing on every exit.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
    ''' <summary>
    ''' Only the first member has an explicit value; each later member is one more than the member
    ''' before it, so inserting a member shifts every error number after it.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6404_PreInit_Error = 22492813
        AU2x6404_Init_Error
        AU2x6404_InitComplete_Error
        AU2x6404_PreTest_Error
        AU2x6404_Test_Error
        AU2x6404_TestComplete_Error
        AU2x6404_GetGraphInformation_Error
    End Enum
#End Region

#Region " Propriétés "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Overloads hides the base Paths by name and signature so that this class can use the
    ''' exercise's own Component.Paths type.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            ' CType throws InvalidCastException if the base field holds a paths object of another
            ' type, so every phase that reads Paths depends on that field having been set with a
            ' Component.Paths.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Méthodes "
    ''' <summary>
    ''' Cette fonction permet de faire des actions avant le chargement des présentations
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' The installation check runs first, so no later check or saving step runs against an
            ' application that is missing.
            Dim ready = pre.isApplicationInstalled(Me.Resources)

            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ready
            End If

            ' Each guard returns its own ReadyState unchanged, so the caller learns which
            ' precondition failed.
            ready = pre.IsDialogBoxClosed(Resources)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ready
            End If

            ' Shared preparation keyed on the application's process name; it runs only after both
            ' guards above have returned Ok.
            pre.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Paths, Nothing)

            ' The settings are captured here, before anything is opened, so that TestComplete can
            ' put the application back to this state.
            userParameters = pre.SaveParamApplication(Me.Resources)

            ready = pre.FinalTasks(Me.Resources)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ready
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' WindowsApplicationException passes through unwrapped so that an inner error number
            ' is kept and not replaced by this phase's number.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped once with the PreInit error number and logged through
            ' Trace before it is rethrown.
            Dim globalEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            globalEx.ErrorNumber = enuExceptionNumber.AU2x6404_PreInit_Error
            Trace.TraceError("Error : " & globalEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw globalEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base implementation decides the final state only when every step above succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Cette fonction permet de faire des actions lors de l'initialisation
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfos As FileInfos
        Dim folderInfos As FolderInfos
        Try
            ' If the shared init tasks are not Ok, nothing is copied or opened.
            Dim ready = comp.Init.CommonTasks(Resources, Paths)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return ready
            End If

            ' The source file File_SourceName_1 is copied from the source path into the working
            ' folder under File_DestinationName_1, so the learner edits a copy and never the
            ' original.
            folderInfos = New FolderInfos
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.WorkingFolder(Resources)
            fileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            FileSystem.FileCopy(folderInfos, False)

            ' Activating PowerPoint first brings it to the front before the presentation window is
            ' created.
            comp.ApplicationManager.Application.Activate()
            ' In PowerPoint interop the tri-state arguments are ReadOnly false, Untitled false and
            ' WithWindow true, so the copy opens as an editable, visible file that keeps its own
            ' name.
            presentation = comp.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' The window is maximized only when Open returned a presentation; otherwise the flow
            ' goes on to save the presentation parameters.
            If presentation IsNot Nothing Then
                comp.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' These calls reuse the same userParameters object that PreInit filled.
            comp.Init.SaveParamPresentation(userParameters)
            comp.Init.FinalTasks(Resources, Paths, userParameters)
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim globalEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            globalEx.ErrorNumber = enuExceptionNumber.AU2x6404_Init_Error
            Trace.TraceError("Error : " & globalEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw globalEx
        Finally
            ' The local descriptors are cleared on every exit, including the early return and both
            ' rethrows.
            fileInfos = Nothing
            folderInfos = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Cette fonction permet de faire des actions à la fin de l'initialisation
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' The presentation opened in Init is handed to the common tasks; this phase assumes
            ' that Init has already run.
            comp.InitComplete.CommonTasks(presentation)
            ' Shows slide 4 in normal view; slide 4 is also the slide that TagShapes and the
            ' PreTest object check use.
            comp.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 4, True)
            ' Tags the shapes on slide 4 of the active presentation so that PreTest can later
            ' compare them against these tags.
            comp.InitComplete.TagShapes(comp.ApplicationManager.Application.ActivePresentation, 4, False)

            ' The ribbon FileSave command saves the active presentation after tagging and before
            ' the final init tasks run.
            comp.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' This result is the only one in this phase that can stop early; the calls above
            ' report problems only by throwing.
            Dim ready = comp.InitComplete.FinalTasks(Resources, Paths)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ready
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim globalEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            globalEx.ErrorNumber = enuExceptionNumber.AU2x6404_InitComplete_Error
            Trace.TraceError("Error : " & globalEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw globalEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Cette fonction permet de faire des actions avant le test
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' The checks in this phase run in a fixed order, and the first one that is not Ok is
            ' returned while the later ones are skipped.
            Dim ready = comp.PreTest.CommonTasks(Me.Resources)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If
            ' The application is activated only after the common pre-test tasks have passed.
            comp.ApplicationManager.Activate(False)

            ' Locates the working presentation by its destination file name before any check
            ' inspects it.
            ready = comp.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ready = comp.PreTest.IsPresentationActive(Resources, presentation)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ready = comp.PreTest.TagOk(Resources, presentation)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' The value 5 is passed to the slide check as it stands.
            ready = comp.PreTest.SlidesOk(Resources, presentation, 5)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' Checks slide 4 against the tag JALRALOR2 and the object name read from the base
            ' resources Var_ObjectName1, using the flags True and 1 as passed.
            ready = comp.PreTest.ObjectDeletedOrAdded(Resources, presentation, 4, "JALRALOR2", True, 1, Me.Resources.GetBaseStringValue("Var_ObjectName1"))
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' The chart check runs only after the slide and object checks have passed, and before
            ' the final tasks.
            ready = comp.PreTest.SeriesGraph(Resources, presentation, Paths)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ready = comp.PreTest.FinalTasks(Resources)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim globalEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            globalEx.ErrorNumber = enuExceptionNumber.AU2x6404_PreTest_Error
            Trace.TraceError("Error : " & globalEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw globalEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Cette fonction permet d'effectuer des tests lorsque l'utilisateur clique sur "Vérifier"
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A fresh Result replaces whatever the caller passed ByRef, so a score is always set
        ' before any normal return.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Try
            ' Grading is all or nothing: a chart that breaks any formatting rule scores 0 with
            ' message Html_Response_A and still returns Ok, because a wrong answer is not an error
            ' state.
            If Not Me.GetGraphInformation Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Every rule in GetGraphInformation passed, so the full score and the well-done
            ' message are given.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim globalEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            globalEx.ErrorNumber = enuExceptionNumber.AU2x6404_Test_Error
            Trace.TraceError("Error : " & globalEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw globalEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cette fonction permet de faire des actions lorsque l'utilisateur quitte l'unité
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' When the common tasks are not Ok, the application settings are restored before
            ' returning, and the presentation settings are left as they are.
            Dim ready = comp.TestComplete.CommonTasks(Me.Resources)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state also tries to close the files in the working and template
                ' folders; if that closing fails, its result is returned in place of None.
                If ready.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim isJalralorFilesClosed = comp.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Resources), Resources)
                    If isJalralorFilesClosed.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        comp.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return isJalralorFilesClosed
                    End If
                End If
                ' Reached for every non-Ok state, and for None after the folders closed
                ' successfully; the original ready value is returned.
                comp.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

            ' The presentation settings are restored before the working file is closed, while the
            ' presentation is still open.
            comp.TestComplete.RestoreParamPresentation(userParameters)
            comp.TestComplete.CloseWorkingFile(Me.Resources, 1)
            ' If closing the other files fails, this returns before RestoreParamApplication runs.
            ready = comp.TestComplete.CloseOtherFiles(Me.Resources)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

            ' The application settings are restored only after every file has been closed.
            comp.TestComplete.RestoreParamApplication(userParameters)

            ' Runs the same folder cleanup as the None branch, this time on the normal path.
            Dim isJalralorFilesClosed2 = comp.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Resources), Resources)
            If isJalralorFilesClosed2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return isJalralorFilesClosed2
            End If

            ' Runs after every file is closed and before the final tasks.
            comp.TestComplete.QuitAppForHiddenPresentation()

            ' The Finally block below still clears presentation whether this returns early,
            ' succeeds or throws.
            ready = comp.TestComplete.FinalTasks(Resources, Paths)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim globalEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            globalEx.ErrorNumber = enuExceptionNumber.AU2x6404_TestComplete_Error
            Trace.TraceError("Error : " & globalEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw globalEx
        Finally
            ' Dropping the reference makes later phases unable to reach the closed presentation; a
            ' new Init has to reopen it.
            presentation = Nothing

        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    Private Function GetGraphInformation() As Boolean
        ' The flat XML copy is written as PowerPoint.xml in the working folder, so each call
        ' reuses the same path.
        Dim workingFilePptXml As String = String.Format("{0}\PowerPoint.xml", Me.Paths.WorkingFolder(Resources))
        Tracehelp.DebutTrace(Me.GetType.ToString, "GetGraphInformation")
        Try
            Dim xmlDoc As New XmlDocument
            Dim xmlNameSpace As XmlNamespaceManager = Nothing
            Dim xp As XPathNavigator = Nothing
            Dim xNavPart As XPathNodeIterator = Nothing
            Dim xNav As XPathNodeIterator = Nothing

            ' SaveCopyAs writes a single-file XML package of the current state and leaves the open
            ' presentation bound to its own file.
            presentation.SaveCopyAs(workingFilePptXml, Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsXMLPresentation, MsoTriState.msoTriStateMixed)
            ' With no resolver, external DTDs and entities are not fetched while the file loads.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(workingFilePptXml)
            xmlNameSpace = New System.Xml.XmlNamespaceManager(xmlDoc.NameTable)
            ' The pkg prefix is bound to whatever namespace the root element uses, so the XPath
            ' below matches that root without a hard-coded URI.
            xmlNameSpace.AddNamespace("pkg", xmlDoc.DocumentElement.NamespaceURI)
            'Il faut tester les graph. du diapo 4 car "Modify" n'indique pas la diapo....!!!
            xp = xmlDoc.CreateNavigator
            ' Only the part named /ppt/charts/chart1.xml is read. If it or its c:chart element is
            ' missing, no rule is tested and the method returns True.
            xNavPart = xp.Select("/pkg:package/pkg:part[@pkg:name='/ppt/charts/chart1.xml']/pkg:xmlData", CType(xmlNameSpace, IXmlNamespaceResolver))
            If xNavPart.MoveNext Then
                ' Moves to the first child element of xmlData, which is the chart part's root, so
                ' that the c prefix can be read from the namespaces in scope there.
                xNavPart.Current.MoveToChild(XPathNodeType.Element)
                ' The c prefix takes the URI declared in the chart part itself, not a fixed one.
                xmlNameSpace.AddNamespace("c", xNavPart.Current.GetNamespace("c"))
                xNav = xNavPart.Current.Select("c:chart", CType(xmlNameSpace, IXmlNamespaceResolver))
                ' Each rule below returns False at the first failure, with its own trace label, so
                ' the trace shows which rule failed first.
                If xNav.MoveNext Then
                    'titre
                    Dim xmlTitle As XPathNavigator = xNav.Current.SelectSingleNode("c:title", CType(xmlNameSpace, IXmlNamespaceResolver))
                    ' The chart must have a title.
                    If xmlTitle Is Nothing Then
                        Tracehelp.FinTrace(Me.GetType.ToString, "GetGraphInformation", "False -> c:title")
                        Return False
                    End If
                    Dim isOverlayTitleTrue As Integer
                    ' A missing overlay element counts the same as val 0; any other value, for
                    ' example val="1", sets the flag and fails.
                    If xmlTitle.SelectSingleNode("c:overlay", CType(xmlNameSpace, IXmlNamespaceResolver)) Is Nothing OrElse xmlTitle.SelectSingleNode("c:overlay", CType(xmlNameSpace, IXmlNamespaceResolver)).GetAttribute("val", "") = "0" Then
                        isOverlayTitleTrue = 0
                    Else
                        isOverlayTitleTrue = 1
                    End If
                    ' With Option Strict off the Integer flag converts to Boolean, so any nonzero
                    ' value counts as True.
                    If isOverlayTitleTrue Then
                        Tracehelp.FinTrace(Me.GetType.ToString, "GetGraphInformation", "False -> c:overlay+val")
                        Return False
                    End If

                    'c:axe
                    Dim xmlAxePrin As XPathNavigator = xNav.Current.SelectSingleNode("c:plotArea/c:catAx", CType(xmlNameSpace, IXmlNamespaceResolver))
                    Dim xmlAxeSec As XPathNavigator = xNav.Current.SelectSingleNode("c:plotArea/c:valAx", CType(xmlNameSpace, IXmlNamespaceResolver))
                    Dim xmlAxeSer As XPathNavigator = xNav.Current.SelectSingleNode("c:plotArea/c:serAx", CType(xmlNameSpace, IXmlNamespaceResolver))

                    ' The axis flags are 0 or 1 Integers, so Or works here as a logical or.
                    Dim isLabelDeleteAxePrin, isLabelDeleteAxeSec, isLabelDeleteAxeSer As Integer
                    ' An axis counts as deleted when c:delete is present with any val other than
                    ' 0; a missing c:delete counts as shown.
                    If xmlAxePrin.SelectSingleNode("c:delete", CType(xmlNameSpace, IXmlNamespaceResolver)) Is Nothing OrElse xmlAxePrin.SelectSingleNode("c:delete", CType(xmlNameSpace, IXmlNamespaceResolver)).GetAttribute("val", "") = "0" Then
                        isLabelDeleteAxePrin = 0
                    Else
                        isLabelDeleteAxePrin = 1
                    End If
                    If xmlAxeSec.SelectSingleNode("c:delete", CType(xmlNameSpace, IXmlNamespaceResolver)) Is Nothing OrElse xmlAxeSec.SelectSingleNode("c:delete", CType(xmlNameSpace, IXmlNamespaceResolver)).GetAttribute("val", "") = "0" Then
                        isLabelDeleteAxeSec = 0
                    Else
                        isLabelDeleteAxeSec = 1
                    End If
                    ' Example: catAx delete val="0" gives 0 and valAx delete val="1" gives 1, so 0
                    ' Or 1 is 1 and the chart fails.
                    Dim isLabelDeleteAxePrinAndSecOk = isLabelDeleteAxePrin Or isLabelDeleteAxeSec
                    ' The series axis uses the opposite rule: it gives 0 when it is absent, has no
                    ' c:delete, or has val="1", and gives 1 for any other val, for example "0".
                    If xmlAxeSer Is Nothing OrElse xmlAxeSer.SelectSingleNode("c:delete", CType(xmlNameSpace, IXmlNamespaceResolver)) Is Nothing OrElse xmlAxeSer.SelectSingleNode("c:delete", CType(xmlNameSpace, IXmlNamespaceResolver)).GetAttribute("val", "") = "1" Then
                        isLabelDeleteAxeSer = 0
                    Else
                        isLabelDeleteAxeSer = 1
                    End If
                    ' Fails when either main axis is deleted or the series-axis flag is 1.
                    If (isLabelDeleteAxePrinAndSecOk Or isLabelDeleteAxeSer) Then
                        Tracehelp.FinTrace(Me.GetType.ToString, "GetGraphInformation", "False -> c:delete+val")
                        Return False
                    End If
                    ' Both the category axis and the value axis must have their own title.
                    If xmlAxePrin.SelectSingleNode("c:title", CType(xmlNameSpace, IXmlNamespaceResolver)) Is Nothing Then
                        Tracehelp.FinTrace(Me.GetType.ToString, "GetGraphInformation", "False -> c:titleX")
                        Return False
                    End If
                    If xmlAxeSec.SelectSingleNode("c:title", CType(xmlNameSpace, IXmlNamespaceResolver)) Is Nothing Then
                        Tracehelp.FinTrace(Me.GetType.ToString, "GetGraphInformation", "False -> c:titleY")
                        Return False
                    End If

                    'Légende
                    Dim xmlLegend As XPathNavigator = xNav.Current.SelectSingleNode("c:legend", CType(xmlNameSpace, IXmlNamespaceResolver))
                    ' The legend must exist before its position and overlay can be read.
                    If xmlLegend Is Nothing Then
                        Tracehelp.FinTrace(Me.GetType.ToString, "GetGraphInformation", "False -> c:legendPos")
                        Return False
                    End If

                    Dim xmlLegendPos As XPathNavigator = xmlLegend.SelectSingleNode("c:legendPos", CType(xmlNameSpace, IXmlNamespaceResolver))
                    Dim islegendPosPasDroite As Integer
                    ' A missing legendPos counts as right; any other position, for example
                    ' val="b", sets the flag and fails.
                    If xmlLegendPos Is Nothing OrElse xmlLegendPos.GetAttribute("val", "") = "r" Then
                        islegendPosPasDroite = 0
                    Else
                        islegendPosPasDroite = 1
                    End If
                    Dim isLegendOverlayDeTrue As Integer
                    ' Same rule as the title overlay: a missing element or val 0 passes.
                    If xmlLegend.SelectSingleNode("c:overlay", CType(xmlNameSpace, IXmlNamespaceResolver)) Is Nothing OrElse xmlLegend.SelectSingleNode("c:overlay", CType(xmlNameSpace, IXmlNamespaceResolver)).GetAttribute("val", "") = "0" Then
                        isLegendOverlayDeTrue = 0
                    Else
                        isLegendOverlayDeTrue = 1
                    End If
                    ' This label is the same as the title-overlay label, so the trace alone does
                    ' not tell which overlay failed.
                    If (islegendPosPasDroite Or isLegendOverlayDeTrue) Then
                        Tracehelp.FinTrace(Me.GetType.ToString, "GetGraphInformation", "False -> c:overlay+val")
                        Return False
                    End If

                    'Système de marquage sur graduations et étiquettes de l'axe primaire
                    If xmlAxePrin.SelectSingleNode("c:majorTickMark", CType(xmlNameSpace, IXmlNamespaceResolver)) Is Nothing Then
                        Tracehelp.FinTrace(Me.GetType.ToString, "GetGraphInformation", "False -> c:majorTickMark1")
                        Return False
                    End If
                    ' The existence check comes first, so this read never dereferences a missing
                    ' node; only val="none", meaning no major tick marks, passes.
                    If xmlAxePrin.SelectSingleNode("c:majorTickMark", CType(xmlNameSpace, IXmlNamespaceResolver)).GetAttribute("val", "") <> "none" Then
                        Tracehelp.FinTrace(Me.GetType.ToString, "GetGraphInformation", "False -> c:majorTickMark2+val")
                        Return False
                    End If

                End If
            End If
            ' Reached when every rule passed, or when the chart part or its c:chart element was
            ' not found.
            Tracehelp.FinTrace(Me.GetType.ToString, "GetGraphInformation", "True")
            Return True
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "GetGraphInformation")
            Throw
        Catch ex As Exception
            ' This message names the XML analysis step and not the class, unlike the lifecycle
            ' phases.
            Dim globalEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du fichier XML", ex)
            globalEx.ErrorNumber = enuExceptionNumber.AU2x6404_GetGraphInformation_Error
            Trace.TraceError("Error : " & globalEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "GetGraphInformation")
            Throw globalEx
        End Try
    End Function
#End Region

End Class
