' Shuts the unit down after testing and holds the XML check that Test uses to recognise an
' organisation chart. TestComplete restores the user's presentation and application settings from
' userParameters and closes the working file, the other PowerPoint files and the files in the
' media and template folders. It then quits PowerPoint for a hidden presentation and runs the
' final tasks, stopping at the first non-Ok ReadyState, and whatever the outcome it clears
' myPresentation. IsOrganigram saves a flat XML copy of the presentation, follows slide 3's
' relationship to its diagram layout part and reads that layout's uniqueId and first category.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My
Imports System
Imports System.Xml

Partial Friend Class AU2x6414
    Inherits AssignedUnitModel

#Region "Methods"

#Region "Public"

    ''' <summary>
    ''' Presentation settings are restored while the working file is still open, and application
    ''' settings only after the other files are closed; a non-Ok state from CloseOtherFiles returns
    ''' before the application settings are restored.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            ' Taches d'initialisations communes
            Dim myReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' When CommonTasks is not Ok, files are closed only on FatalError. Any other state
            ' restores the application settings and returns without closing anything. If closing
            ' fails after a FatalError, the application settings are restored and that state is
            ' returned.
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Files are closed on this path only when CommonTasks returned None; for any other
                ' non-Ok state the code goes straight to restoring the application settings.
                If myReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    'Fermer le fichier créé dans le répertoire du media
                    Dim myCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    ' A failed close still restores the application settings, and then its own
                    ' state is returned instead of the one from CommonTasks.
                    If myCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return myCloseReadyState
                    End If
                End If

                'Restaurer les paramètres de l'utilisateur de l'application
                My.Component.TestComplete.RestoreParamApplication(userParameters)

                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                ' Here the state from CommonTasks is passed back, after the settings were
                ' restored.
                Return myReadyState
            End If


            'Restaurer les paramètres de l'utilisateur 
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            'Fermer et enregistrer les fichiers PowerPoint
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermer et enregistrer les autres fichiers PowerPoint
            myReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return myReadyState
            End If

            'Restaurer les paramètres de l'utilisateur de l'application
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            'Fermer le fichier créé dans le répertoire du media
            myReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' Paths(Me.Resources) is the folder Init copied the working file into and where
            ' IsOrganigram writes PowerPoint.xml.
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return myReadyState
            End If

            ' Quitter l'application para un ficher caché.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' Taches de fin d'initialisation communes
            myReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Paths)
            ' A non-Ok state from FinalTasks is returned after all files are closed and the
            ' settings restored.
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace de la fin de la méthode
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return myReadyState
            End If


        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw

        Catch ex As Exception

            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                                                               Me.GetType().ToString, ex)
            ' Valorisation du numéro de l'erreur
            myException.ErrorNumber = enuExceptionNumber.AU2x6414_TestComplete_Error
            'Trace de l'execption
            Trace.TraceError("Error : " & myException.ToString)

            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            'Génère une nouvelle exception
            Throw myException

        Finally

            ' Runs on every exit, early returns and exceptions included, so the field no longer
            ' refers to the presentation after TestComplete.
            myPresentation = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

#Region "TOOLS"

    ''' <summary>
    ''' Test calls this after locating the tagged shape on slide 3; the answer comes only from slide
    ''' 3 of a saved XML copy, not from the open presentation's object model.
    ''' </summary>
    Private Function IsOrganigram() As Boolean

        Dim myDocument As New XmlDocument
        Dim myNamespaceManager As XmlNamespaceManager = Nothing
        Dim myPackageNavigator As XPath.XPathNavigator = Nothing
        Dim myIterator As XPath.XPathNodeIterator = Nothing
        Dim myDiagramNavigator As XPath.XPathNavigator = Nothing
        Dim myXmlReader As XmlReader = Nothing
        ' The copy goes to the same media folder the working file was copied into.
        Dim myChemin As String = Paths(Resources) & "\PowerPoint.xml"
        Dim myDiagramPath As String = ""
        Dim myUniqueId As String = ""
        Dim myType As String = ""
        Dim myIsHierarchy As Boolean = False
        Dim myIsNormOrgCharte As Boolean = False

        Tracehelp.DebutTrace(Me.GetType().ToString, "IsOrganigram")

        Try

            ' Saving as ppSaveAsXMLPresentation writes the whole package as one XML document whose
            ' root is pkg:package and whose parts are pkg:part elements, which is what the queries
            ' below rely on.
            myPresentation.SaveCopyAs(myChemin, Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsXMLPresentation, MsoTriState.msoTriStateMixed)
            myDocument.Load((myChemin))
            myNamespaceManager = New XmlNamespaceManager(myDocument.NameTable)
            ' The pkg prefix is bound to whatever namespace the root element uses, so the XPath
            ' prefixes match it.
            myNamespaceManager.AddNamespace("pkg", myDocument.DocumentElement.NamespaceURI)
            myPackageNavigator = myDocument.CreateNavigator()

            'Recherche du chemin du XML qui contiendra le pathDiagramme
            myIterator = myPackageNavigator.Select("/pkg:package/pkg:part[@pkg:name='/ppt/slides/_rels/slide3.xml.rels']/pkg:xmlData",
                                                     myNamespaceManager)
            ' If slide 3 has no relationships part or no diagramLayout relationship, myDiagramPath
            ' stays empty, the second query finds nothing and the result is False.
            If myIterator.MoveNext Then
                myXmlReader = myIterator.Current.ReadSubtree

                While myXmlReader.Read
                    If myXmlReader.NodeType = XmlNodeType.Element AndAlso myXmlReader.Name = "Relationship" Then
                        ' The first relationship of the diagramLayout type wins; a target such as
                        ' ../diagrams/layout1.xml becomes /ppt/diagrams/layout1.xml, the part name
                        ' in the package.
                        If myXmlReader.GetAttribute("Type") = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/diagramLayout" Then
                            myDiagramPath = myXmlReader.GetAttribute("Target")
                            'Transformation du chemin pour avoir le nom du xml à analyser
                            myDiagramPath = myDiagramPath.Replace("../", "/ppt/")
                            Exit While
                        End If
                    End If
                End While
            End If

            'Recherche de l'id Unique afin de déterminer si l'utilisateur a utiliser le template organigramme
            myIterator = myPackageNavigator.Select("/pkg:package/pkg:part[@pkg:name='" & myDiagramPath & "']/pkg:xmlData",
                                                     myNamespaceManager)
            ' The cursor moves to the layout definition element, whose dgm namespace is then
            ' registered so catLst can be selected.
            If myIterator.MoveNext Then
                myIterator.Current.MoveToChild(XPath.XPathNodeType.Element)
                myNamespaceManager.AddNamespace("dgm", myIterator.Current.GetNamespace("dgm"))
                myUniqueId = myIterator.Current.GetAttribute("uniqueId", "")
                ' For example, urn:microsoft.com/office/officeart/2005/8/layout/orgChart1 leaves
                ' orgChart1 once the prefix is removed.
                myUniqueId = myUniqueId.Replace("urn:microsoft.com/office/officeart/2005/8/layout/", "")
                myDiagramNavigator = myIterator.Current.SelectSingleNode("dgm:catLst", myNamespaceManager)
                ' Only the first category in catLst is read; a missing catLst, or a first category
                ' other than hierarchy, leaves myType so that the result is False.
                If (myDiagramNavigator IsNot Nothing) AndAlso (myDiagramNavigator.MoveToChild(Xml.XPath.XPathNodeType.Element)) Then
                    myType = myDiagramNavigator.GetAttribute("type", "")
                End If
            End If

            myIsHierarchy = myType = "hierarchy"
            myIsNormOrgCharte = myUniqueId = "orgChart1"

            Tracehelp.FinTrace(Me.GetType().ToString, "IsOrganigram")

            ' Both must hold: a hierarchy layout with a uniqueId other than orgChart1, or
            ' orgChart1 with another first category, yields False.
            Return myIsHierarchy And myIsNormOrgCharte

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString, "IsOrganigram")
            Throw

        Catch ex As Exception

            ' Saving or parsing failures are wrapped with AU2x6414_IsOrganigram_Error, so Test
            ' receives a WindowsApplicationException and rethrows it as is.
            Dim myexception As New WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du fichier XML", ex)
            myexception.ErrorNumber = enuExceptionNumber.AU2x6414_IsOrganigram_Error
            Trace.TraceError("Error : " & myexception.ToString)

            Tracehelp.FinTrace(Me.GetType().ToString, "IsOrganigram")
            Throw myexception

        Finally

            myDocument = Nothing
            myNamespaceManager = Nothing
            myPackageNavigator = Nothing
            myIterator = Nothing
            myDiagramNavigator = Nothing
            myXmlReader = Nothing

        End Try

    End Function

#End Region

End Class
