' Grades a PowerPoint exercise on the shape of slide 1 that carries the Var_TagTriangle tag,
' through the AssignedUnitModel lifecycle PreInit, Init, InitComplete, PreTest, Test and
' TestComplete, which share state and must run in that order. PreInit captures the user's
' application settings, Init copies the template into the working folder and opens the copy, and
' InitComplete tags the shapes, records the graded shape in tagShape and saves. PreTest checks the
' file again and refreshes tagShape, Test compares the shape's size and position with fixed point
' values, and TestComplete restores settings and closes files. Each phase returns the first helper
' result that is not Ok. Each phase also wraps any unexpected exception in a
' WindowsApplicationException carrying that phase's error number.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools

Friend Class AU2x6302
    Inherits AssignedUnitModel

#Region "Declaration"


#Region "Declaration des variables de classe"
    ''' <summary>
    ''' Application settings captured in PreInit; Init hands them to the presentation-level save and
    ''' final tasks, and TestComplete restores from them.
    ''' </summary>
    Private savedUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Tag state of the graded shape; its ShapeIndex selects the shape on slide 1 in InitComplete
    ''' and in Test, and PreTest refreshes it from the file as the user left it.
    ''' </summary>
    Private tagShape As Tag.ShapeState
    ''' <summary>
    ''' Helper whose CheckPresentationShape fills tagShape in InitComplete and again in PreTest.
    ''' </summary>
    Private shapeTag As New Tag
    ''' <summary>
    ''' Presentation opened by Init from the copied template; the PreTest helpers receive it and
    ''' Test reads the shape's geometry from it directly.
    ''' </summary>
    Private workingPresentation As Presentation = Nothing
#End Region

#End Region


#Region "Enumérations"
    ''' <summary>
    ''' Consecutive error numbers, one per lifecycle phase, each set on the
    ''' WindowsApplicationException built in the matching method's catch block.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6302_PreInit_Error = 22492659
        AU2x6302_Init_Error = 22492660
        AU2x6302_InitComplete_Error = 22492661
        AU2x6302_PreTest_Error = 22492662
        AU2x6302_Test_Error = 22492663
        AU2x6302_TestComplete_Error = 22492664
    End Enum
#End Region

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Guid = New Guid
        End Get
    End Property
#End Region

#Region "Component management"
    ''' <summary>
    ''' Shadows the base Paths so this class reads and writes the inherited pioPaths field as
    ''' Component.Paths, which supplies the indexer by Resources, SourceFilePath, WorkingFile and
    ''' TemplateFolder used below.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#Region "Pre Init"
    ''' <summary>
    ''' Checks that PowerPoint is installed and has no open dialog before anything else, returning
    ''' the first non-Ok state unchanged; shared setup and the capture of user settings only run
    ''' once both pass, so an early return leaves savedUserParameters unset.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        'Init trace object
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            ' Lancement des prérequis pour la preinit
            Dim ReadyState = My.Component.PreInit.isApplicationInstalled(Resources) ' test présence Powerpoint installée ?
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return ReadyState
            End If

            ' Vérifie si une fenêtre de dialogue Powerpoint est active
            ReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return ReadyState
            End If

            ' Lancement du préinit commun à Word et Powerpoint
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' Sauvegarde des paramètres de l'application client
            savedUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

            ' Lancement des tâches finales
            ReadyState = My.Component.PreInit.FinalTasks(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return ReadyState
            End If

        Catch woEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' Rethrown unchanged so an existing WindowsApplicationException is not wrapped a
            ' second time; only other exceptions receive this phase's error number.
            Throw

        Catch ex As Exception
            Dim Wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            Wex.ErrorNumber = enuExceptionNumber.AU2x6302_PreInit_Error
            ' Exception.ToString includes the inner exception, so the log keeps the original
            ' failure as well as the wrapper.
            Trace.TraceError("Error : " & Wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw Wex

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when every helper returned Ok; the base class then supplies the final
        ' state.
        Return MyBase.PreInit
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Copies the template named by File_SourceName_1 from the source folder into the working
    ''' folder as File_DestinationName_1. It then opens that copy, so all later phases work on the
    ''' copy rather than on the source template.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim file As Client.Plugin.Base.Component.FileInfos
        Dim folders As Client.Plugin.Base.Component.FolderInfos

        Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try

            Dim ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                Return ReadyState
            End If

            ' Copie du template de présentation dans le dossier de travail (C:\JALRALOR_TRAV\AuX_XX)
            folders = New Client.Plugin.Base.Component.FolderInfos
            folders.SourceFolder = Paths.SourceFilePath
            folders.DestinationFolder = Paths(Resources)
            file = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folders.FileInfosList.Add(file)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folders, False)

            ' Ouvre le template de présentation dans le dossier de travail
            My.Component.ApplicationManager.Application.Activate()
            ' Presentations.Open arguments are ReadOnly false, Untitled false and WithWindow true,
            ' so the copy opens editable under its own file name in a visible window, which lets
            ' InitComplete save it in place.
            workingPresentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' redimentionner l'application afin d'afficher tous les éléments importants
            If Not workingPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            ' Sauvegarde des parametres de l'application cliente
            My.Component.Init.SaveParamPresentation(savedUserParameters)

            ' Lancement des taches finales
            My.Component.Init.FinalTasks(Resources, Paths, savedUserParameters)

        Catch woEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim Wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            Wex.ErrorNumber = enuExceptionNumber.AU2x6302_Init_Error
            Trace.TraceError("Error : " & Wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw Wex

        Finally
            ' Only the local descriptors are cleared; the copied file and the opened presentation
            ' are untouched.
            folders = Nothing
            file = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init
    End Function
#End Region


#Region "InitComplete"
    ''' <summary>
    ''' Prepares slide 1: shows it in normal view, tags its shapes, finds the shape tagged with
    ''' Var_TagTriangle and selects it. It then runs FileSave, so the tags are written to the
    ''' working copy before any edits by the user.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState


        Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try

            ' Lancement des tâches communes
            My.Component.InitComplete.CommonTasks(workingPresentation)


            ' Affichage d'une slide de la présentation chargée
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)

            ' Tag de tous les éléments de formes 
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

            ' Tag les éléments de la solution et les ajoute à la liste pour la remise en état initiale lors du testcomplete
            tagShape = shapeTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagTriangle"), False)

            ' Sélection des éléments requis pour la solutions
            ' Powerpoint
            My.Component.ApplicationManager.Application.ActivePresentation.Slides(1).Shapes(tagShape.ShapeIndex).Select(MsoTriState.msoTrue)

            ' save de la presentation
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' A non-Ok state from the final tasks is returned as is; by then the working copy has
            ' already been saved with its tags.
            Dim ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return ReadyState
            End If

        Catch woEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim Wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            Wex.ErrorNumber = enuExceptionNumber.AU2x6302_InitComplete_Error
            Trace.TraceError("Error : " & Wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw Wex

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete

    End Function
#End Region

#End Region

#Region "Solution Check"
#Region "PreTest"
    ''' <summary>
    ''' Validates the file before grading, in this order: presentation found, presentation active,
    ''' tags intact, exactly four slides, graded shape not deleted, shape not grouped. The first
    ''' failing check's state is returned and no later check runs.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim returnValues As AssignedUnit.ReadyState
        ' Holds the shape type handed to IsFormDeleted; it is set to the isosceles triangle just
        ' before that call and reset to 0 in Finally.
        Dim totalDeleted As MsoAutoShapeType = CType(0, MsoAutoShapeType)
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            Dim ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            My.Component.ApplicationManager.Activate(False)

            returnValues = My.Component.PreTest.GetPresentation(Resources, Paths, workingPresentation, Resources.GetStringValue("File_DestinationName_1"))
            If returnValues.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValues
            End If

            returnValues = My.Component.PreTest.IsPresentationActive(Resources, workingPresentation)
            If returnValues.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValues
            End If

            returnValues = My.Component.PreTest.TagOk(Resources, workingPresentation)
            If returnValues.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValues
            End If

            ' verifie si le nombre de pages de la présentation est toujours correct
            returnValues = My.Component.PreTest.SlidesOk(Resources, workingPresentation, 4)
            If returnValues.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValues
            End If

            ' Re-reads the tag state from the presentation as it now stands, passing True where
            ' InitComplete passed False; IsFormDeleted, IsFormGrouped and Test all use this
            ' refreshed tagShape.
            tagShape = shapeTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagTriangle"), True)

            totalDeleted = MsoAutoShapeType.msoShapeIsoscelesTriangle
            returnValues = My.Component.PreTest.IsFormDeleted(Resources, workingPresentation, 1, tagShape, totalDeleted)
            If returnValues.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValues
            End If

            returnValues = My.Component.PreTest.IsFormGrouped(Resources, workingPresentation, 1, tagShape)
            If returnValues.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValues
            End If

            ReadyState = My.Component.PreTest.FinalTasks(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If


        Catch woEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim Wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            Wex.ErrorNumber = enuExceptionNumber.AU2x6302_PreTest_Error
            Trace.TraceError("Error : " & Wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw Wex

        Finally
            totalDeleted = CType(0, MsoAutoShapeType)

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest

    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Scores 100 only if the tagged shape matches the expected width, height, Left and Top; the
    ''' first mismatch sets score 0 with response A, B or C. The returned ReadyState is Ok either
    ''' way, because it reports that grading ran, not whether the answer was right.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim shapeIndex As Integer = 0

        Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")


        ' initialisation de l'objet result
        result = New AssignedUnit.Result

        Try
            ' ajout des valeurs de choix à faire
            Dim refPosWidthPoint As Double
            Dim refPosHeightPoint As Double

            ' Expected Left and Top in points depend on whether the current region is metric:
            ' 737.008 and 56.693 when it is, 734.4 and 57.6 otherwise; the width and height check
            ' uses 170.079 in both cases.
            If System.Globalization.RegionInfo.CurrentRegion.IsMetric Then
                refPosWidthPoint = 737.008 'qst 4
                refPosHeightPoint = 56.693 'qst 5
            Else
                refPosWidthPoint = 734.4
                refPosHeightPoint = 57.6
            End If


            ' The index comes from the tagShape refreshed in PreTest. Width and height are rounded
            ' to 3 decimals with Math.Round's default to-even mode before comparing, so 170.0794
            ' becomes 170.079 and passes while 170.0796 becomes 170.08 and fails. Or does not
            ' short-circuit, so both properties are read even when the width already differs.
            shapeIndex = tagShape.ShapeIndex
            ' verifie la largeur et la hauteur
            If System.Math.Round(workingPresentation.Slides(1).Shapes(shapeIndex).Width, 3) <> 170.079 _
                Or System.Math.Round(workingPresentation.Slides(1).Shapes(shapeIndex).Height, 3) <> 170.079 Then
                ' ajout des résultats des réponses
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' verifie Left
            If System.Math.Round(workingPresentation.Slides(1).Shapes(shapeIndex).Left, 3) <> refPosWidthPoint Then
                ' Reached only when the size is right and Left rounds to something other than
                ' refPosWidthPoint; a shape that is both wrongly sized and wrongly placed
                ' therefore gets response A, not B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' verifie Top
            If System.Math.Round(workingPresentation.Slides(1).Shapes(shapeIndex).Top, 3) <> refPosHeightPoint Then
                ' Top is checked last: in a metric region, a shape with the right size and a Left
                ' of 737.008 but a Top of 57.6 ends here with response C.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Reached only when size, Left and Top all matched; the success message, like the
            ' failure ones, comes from Resources.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch woEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim Wex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            Wex.ErrorNumber = enuExceptionNumber.AU2x6302_Test_Error
            Trace.TraceError("Error : " & Wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw Wex

        Finally


        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Cleans up after grading. When the shared checks report None, it first tries to close every
    ''' file in the working and template folders. On any non-Ok shared result, application settings
    ''' are restored before returning, and a failed close takes precedence over the original state.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim returnValues As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            returnValues = My.Component.TestComplete.CommonTasks(Resources)

            If returnValues.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If returnValues.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(savedUserParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeState
                    End If
                End If

                My.Component.TestComplete.RestoreParamApplication(savedUserParameters)
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return returnValues

            End If

            ' On the normal path, presentation settings are restored before the working file
            ' closes, and application settings are restored only after the other open files close.
            ' The folder sweep, quitting the application for a hidden presentation and the final
            ' tasks then run in that order, each non-Ok result ending the method early.
            My.Component.TestComplete.RestoreParamPresentation(savedUserParameters)

            ' Fermeture de la présentation de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermeture des fichiers qui auraient pu être laissés ouverts par l'enregistreur
            returnValues = My.Component.TestComplete.CloseOtherFiles(Resources)
            If returnValues.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return returnValues
            End If

            ' Restoration des paramètres utilisateur
            My.Component.TestComplete.RestoreParamApplication(savedUserParameters)

            returnValues = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If returnValues.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return returnValues
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' Fermeture des autres fichiers auxquels le stagiaire a accédé
            returnValues = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If returnValues.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return returnValues
            End If


        Catch woEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim Wex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            Wex.ErrorNumber = enuExceptionNumber.AU2x6302_TestComplete_Error
            Trace.TraceError("Error : " & Wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw Wex

        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        ' désallocation  des variables et objets enregistrés
        workingPresentation = Nothing
        shapeTag = Nothing
        tagShape = Nothing

        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete

    End Function
#End Region

#End Region

End Class
