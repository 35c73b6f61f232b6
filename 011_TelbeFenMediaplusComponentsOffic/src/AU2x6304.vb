Imports System.Resources
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component


''' <remarks>L'utilisation de cette classe est utilis‚e avec la transf‚rence de donn‚e, AU2x*</remarks>
''' <history>21/03/2013</history>

Friend Class AU2x6304

    Inherits AssignedUnitModel

    ''' <summary>
    ''' Result of scanning slide 1. GroupShape is set when any counted shape is a group.
    ''' OrganigrammShape is set when any counted autoshape is one of the four flowchart types.
    ''' CountNewShape is the number of shapes CheckTag accepted. RectangleShape reflects only
    ''' the last counted rectangle, which is enough because Test rejects more than one shape
    ''' before reading it.
    ''' </summary>
    Private Structure NewShape

        Public GroupShape As Boolean
        Public OrganigrammShape As Boolean
        Public CountNewShape As Integer
        Public RectangleShape As Boolean

    End Structure

    ''' <summary>
    ''' One number per phase plus one for NewShapeOK. Each is set as ErrorNumber only when a
    ''' non-WindowsApplicationException is wrapped, so exceptions already of that type keep
    ''' their own number.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer

        AU2x6304_PreInit_Error = 22492671

        AU2x6304_Init_Error = 22492672

        AU2x6304_InitComplete_Error = 22492673

        AU2x6304_PreTest_Error = 22492674

        AU2x6304_Test_Error = 22492675

        AU2x6304_TestComplete_Error = 22492676

        AU2x6304_NewShapeOK_Error = 22492677

    End Enum


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get

    End Property

    ''' <summary>
    ''' Objet local contenant les diff‚rentes liaisons avec les donn‚es(PIO, images, chemin, ...)
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Storage stays in the base pioPaths field, so this property and the base class
            ' share one value. DirectCast throws if another type is stored there.
            Return DirectCast(MyBase.pioPaths, Component.Paths)

        End Get

        Set(value As Component.Paths)
            MyBase.pioPaths = value

        End Set

    End Property


    ''' <summary>PreInit : Les taches de pr‚-initialisation, paces exercices</summary>
    ''' <returns>Valeur de retour pour dir si alors OK ou KO</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        'debut trace
        Tracehelp.DebutTrace(Me.GetType().ToString, "PreInit")

        ' WindowsApplicationException is rethrown unchanged to keep its number. Any other
        ' exception is wrapped with this phase's number and logged. Every path ends its trace
        ' exactly once.
        Try

            'Test pr‚sence soft
            Dim readyState As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)

            ' Both availability checks run before CommonTasks and SaveParamApplication. A
            ' non-Ok state here therefore returns before userParameters is assigned by this
            ' phase.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return readyState
            End If

            'Test Dialog Box 
            readyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return readyState
            End If

            'On supprime tous les fichiers du r‚pertoires Jalralor et certain fichier du r‚pertoire sys
            'on ferme l'application
            'on met les param‚ters mediaplus_au.dll.config.user

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            'On sauvegarde les param‚tres de l'application de l'utilisateur
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            'Les tachs finales
            readyState = My.Component.PreInit.FinalTasks(Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return readyState
            End If

        Catch ex As WindowsApplicationException

            'fin trace
            Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            'envois Exception
            Throw

        Catch ex As Exception

            Dim wa As WindowsApplicationException

            wa = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            wa.ErrorNumber = enuExceptionNumber.AU2x6304_PreInit_Error

            'log
            Trace.TraceError("Error : " & wa.ToString)
            'fin trace
            Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            'envois Exception
            Throw wa

        End Try

        'fin trace
        Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' MyBase.PreInit is reached only when every check above returned Ok.
        Return MyBase.PreInit()

    End Function


    ''' <summary>Init : Les taches d'initialisation, paces exercices</summary>
    ''' <returns>Valeur de retour pour dir si alors OK ou KO</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        'debut trace
        Tracehelp.DebutTrace(Me.GetType().ToString, "Init")

        'ins‚rer un fichier dans le dossier de travail
        Dim folderinfos As FolderInfos
        Dim fileinfos As FileInfos

        Try

            'Les taches d'initialisation
            Dim readyState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Resources, Paths)

            ' A non-Ok state returns before any file is copied or opened. The Finally block
            ' still clears the locals.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fin trace
                Tracehelp.FinTrace(Me.GetType().ToString, "Init")
                Return readyState
            End If

            'cr‚ation d'un dossier IfcFolders 
            folderinfos = New FolderInfos

            ''pointer sur le dossier (enregistr‚ à la pre init (dossier cablons))
            folderinfos.SourceFolder = Paths.SourceFilePath

            'creation du dossier de destination
            folderinfos.DestinationFolder = Paths(Me.Resources)

            'creation d'un obejt IfcFiles 
            fileinfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            ' copier le nom du fichier   
            folderinfos.FileInfosList.Add(fileinfos)

            ''ensemble de copie de fichiers sources dans des fichiers de destination
            FileSystem.FileCopy(folderinfos, False)

            ' Mise en place de la présentation
            My.Component.ApplicationManager.Application.Activate()
            ' The arguments mean not read-only and not untitled, with a window. The file keeps
            ' its name, so the later FileSave writes back to the copied working file.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' Maximizing is skipped when no presentation object came back.
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Les param‚tres de la pr‚sentation
            My.Component.Init.SaveParamPresentation(userParameters)

            'Les taches finales
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch ex As WindowsApplicationException

            'fin trace
            Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            'envois Exception
            Throw

        Catch ex As Exception

            Dim wa As WindowsApplicationException

            wa = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            wa.ErrorNumber = enuExceptionNumber.AU2x6304_Init_Error

            'log
            Trace.TraceError("Error : " & wa.ToString)
            'fin trace
            Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            'envois Exception
            Throw wa

        Finally

            folderinfos = Nothing
            fileinfos = Nothing

        End Try

        'fin trace
        Tracehelp.FinTrace(Me.GetType().ToString, "Init")

        Return MyBase.Init()

    End Function


    ''' <summary>Init Complete : Les taches d'initialisation compl‚mentaires, paces exercices</summary>
    ''' <returns>Valeur de retour pour dir si alors OK ou KO</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim tg As New Tag
        Dim _common As New Tools.Common

        'debut trace
        Tracehelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        ' Tags are written before the FileSave command, so they are stored in the working file
        ' that PreTest later finds again and checks with TagOk.
        Try

            'D‚fini les variables pour les r‚gles de calcul
            My.Component.InitComplete.CommonTasks(presentation)

            'Activer la diapositive
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            'mise de tag dans le shape
            My.Component.InitComplete.TagShapes(presentation, 1, False)

            'compter le nombre d'ojet
            shapeCount = tg.TagDesignSM(presentation, 0)

            'Taguer le Slide layout dans Note et Tool
            tg.TagSlideMasterLayout(_common.GetMasterCustomLayout(presentation.Slides(1).CustomLayout.Name, presentation, 1))

            'Sauvegarde du fichier
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Les taches finales
            Dim _readyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If _readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fin trace
                Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return _readyState
            End If

        Catch ex As WindowsApplicationException

            'fin trace
            Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            'envois Exception
            Throw

        Catch ex As Exception

            Dim wa As WindowsApplicationException

            wa = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            wa.ErrorNumber = enuExceptionNumber.AU2x6304_InitComplete_Error

            'log
            Trace.TraceError("Error : " & wa.ToString)
            'fin trace
            Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            'envois Exception
            Throw wa

        Finally

            tg = Nothing

            _common = Nothing

            'On ne d‚truit pas l'objet  

        End Try

        'fin trace
        Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function


    ''' <summary>Test : Les tests de pr‚-requis avant le test global, paces exercices</summary>
    ''' <returns>Valeur de retour pour dir si alors OK ou KO</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        'debut trace
        Tracehelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try

            ' Checks run in a fixed order and the first non-Ok state is returned. Each later
            ' check may assume the earlier ones passed.
            Dim readyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fin trace
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            'On active l'application
            My.Component.ApplicationManager.Activate(False)

            'La pr‚sentation 
            readyState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fin trace
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fin trace
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            'V‚rifier qu'il y a un tag sur chaque slide
            readyState = My.Component.PreTest.TagOk(Resources, presentation)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fin trace
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            'V‚rifier qu'il y 4 Slide dans la pr‚sentation
            readyState = My.Component.PreTest.SlidesOk(Resources, presentation, 4)
            ' The presentation must hold exactly the expected slide count. This is checked
            ' before the mask check, which works on slide 1.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fin trace
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If


            'V‚rifier qu'un shape est ajout‚e sur le masque des titres
            readyState = My.Component.PreTest.NewShapeInMask(Resources, 1, presentation, 1, 0, 0)
            ' This is checked after the slide-count and tag checks, so it only sees a
            ' presentation already judged to be the right one.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fin trace
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If


            'Les taches finales
            readyState = My.Component.PreTest.FinalTasks(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fin trace
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

        Catch ex As WindowsApplicationException

            'fin trace
            Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            'envois Exception
            Throw

        Catch ex As Exception

            Dim wa As WindowsApplicationException

            wa = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            wa.ErrorNumber = enuExceptionNumber.AU2x6304_PreTest_Error

            'log
            Trace.TraceError("Error : " & wa.ToString)
            'fin trace
            Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            'envois Exception
            Throw wa

        End Try

        'fin trace
        Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")


        Return MyBase.PreTest()

    End Function


    ''' <summary>Test : Les tests, paces exercices</summary>
    ''' <param name="result">true ou false et commentaires test</param>
    ''' <returns>Valeur de retour pour dir si alors OK ou KO</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        'Variables locales                       
        Dim _result As AU2x6304.NewShape = Nothing

        'debut trace
        Tracehelp.DebutTrace(Me.GetType().ToString, "Test")
        'Cr‚ation du resultat
        result = New Interfaces.AssignedUnit.Result

        ' result was replaced before the Try, so the caller gets a fresh object even when
        ' NewShapeOK throws.
        Try
            ' v‚rifie si il y a un nouvel item ins‚r‚
            _result = NewShapeOK(presentation)

            ' This runs first, so any extra shape gets response A whatever its type. The later
            ' checks may then assume at most one counted shape.
            If _result.CountNewShape > 1 Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")

                ' A wrong answer is still a graded outcome: Score is 0 but the state is Ok.
                ' Only exceptions report a failure of the step itself.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' A group always raises CountNewShape too, so this must come before the zero-count
            ' test only for readability. The order between D and B changes nothing.
            If _result.GroupShape = True Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            If _result.CountNewShape = 0 Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' The four flowchart types are never msoShapeRectangle, so RectangleShape is False
            ' for them. This check must stay above the rectangle check, or they would get
            ' response C instead of E.
            If _result.OrganigrammShape = True Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' This fails either because the shape is not a plain rectangle or because it is a
            ' rectangle with no preset style.
            If _result.RectangleShape = False Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Reached only with exactly one counted shape, not grouped, not a flowchart type,
            ' and a rectangle with a preset style.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException

            'fin trace
            Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            'envois Exception
            Throw

        Catch ex As Exception

            Dim wa As WindowsApplicationException

            wa = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            wa.ErrorNumber = enuExceptionNumber.AU2x6304_Test_Error

            'log
            Trace.TraceError("Error : " & wa.ToString)
            'fin trace
            Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            'envois Exception
            Throw wa

        Finally

            ' NewShape is a structure, so this resets a local copy only.
            _result = Nothing

        End Try

        'fin trace
        Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


    ''' <summary>TestComplete : Les taches de finalisation complementaires, paces exercices</summary>
    ''' <returns>Valeur de retour pour dir si alors OK ou KO</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        'debut trace
        Tracehelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try

            'Les tˆches communes de finalisation
            Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            'Le fichier de configuration des param‚ters d'Office
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Si la pr‚sentation n'est pas active
                If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    'Fermeture de tous les fichiers dans les dossiers Jalralor (Dossiers Jalralor ,Dossier template et Macro Folder )
                    Dim _readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If _readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        'fin trace
                        Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return _readyState
                    End If

                End If

                'On restaure les paramtres windows
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                'fin trace
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyState

            End If

            'On restaure les paramtres Office
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            'Fermer le fichier ouvert
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture de tous les autres fichiers slides fermés sauf la présentation active
            readyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The application settings are restored only after the working file and the other
            ' files have been closed.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fin trace
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyState
            End If

            'On restaure les paramètres Windows
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            'Fermeture de tous les fichiers dans les dossiers Jalralor (Dossiers Jalralor ,Dossier template et Macro Folder )
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fin trace
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyState
            End If

            'on quitte l'application pour fermer les fichiers qui sont ouvert lors de l'ex‚cution d'un test
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Les tˆches finales
            readyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fin trace
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyState
            End If

        Catch ex As WindowsApplicationException

            'fin trace
            Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            'envois Exception
            Throw

        Catch ex As Exception

            Dim wa As WindowsApplicationException

            wa = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            wa.ErrorNumber = enuExceptionNumber.AU2x6304_TestComplete_Error

            'log
            Trace.TraceError("Error : " & wa.ToString)
            'fin trace
            Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            'envois Exception
            Throw wa

        Finally

            ' Cleared whether the phase completes, returns early or throws.
            presentation = Nothing

        End Try

        'fin trace
        Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

    Private shapeCount As Integer = 0
    ''' <summary>
    ''' Opened in Init, then used by InitComplete, PreTest and Test, and cleared at the end of
    ''' TestComplete.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit. Init and TestComplete pass this same object
    ''' to save and restore the settings, so PreInit must run first.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Cette fonction v‚rifie que l'utilisateur a ins‚r‚ une shape
    ''' </summary>
    ''' <param name="presentation"> le num‚ro du slide ‡ v‚rifier</param>
    ''' <returns>La function retourne un bool‚en</returns>
    ''' <remarks>Uniquement les shape de type canevas ont ‚t‚ ajout‚e au code</remarks>
    ''' <history>15/02/2012 cr‚‚e</history>
    Private Function NewShapeOK(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation) As NewShape

        Dim _new As New NewShape
        Dim _tag As New Tag
        Dim _shape As Microsoft.Office.Interop.PowerPoint.Shape

        'debut trace
        Tracehelp.DebutTrace(Me.GetType().ToString, "NewShapeOK")

        Try

            _new.CountNewShape = 0
            _new.GroupShape = False
            _new.OrganigrammShape = False
            _new.RectangleShape = False

            ' Shapes is a 1-based collection, and only slide 1 is inspected. This matches
            ' slide 1 being activated and tagged in InitComplete.
            For i As Integer = 1 To presentation.Slides(1).Shapes.Count

                ' Shapes that CheckTag does not accept are neither counted nor inspected,
                ' whatever their type.
                If _tag.CheckTag(presentation.Slides(1).Shapes(i), String.Empty) Then

                    ' A group is flagged but still counted. Its Type is msoGroup, so the
                    ' autoshape branch below never examines it.
                    If presentation.Slides(1).Shapes(i).Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then _new.GroupShape = True

                    _new.CountNewShape += 1

                    'si Shapetype = msoShape
                    If presentation.Slides(1).Shapes(i).Type = Microsoft.Office.Core.MsoShapeType.msoAutoShape Then

                        _shape = presentation.Slides(1).Shapes(i)

                        ' Any one of these four types sets the flag, and nothing in the loop
                        ' clears it again.
                        If _shape.AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeFlowchartProcess Or _shape.AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeFlowchartAlternateProcess Or _shape.AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeFlowchartPredefinedProcess Or _shape.AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeFlowchartInternalStorage Then _new.OrganigrammShape = True

                        'si msoAutoShapeType = MsoAutoShapeType.msoShapeRectangle
                        If _shape.AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle Then

                            ' A rectangle left without a preset shape style does not satisfy
                            ' the exercise.
                            If _shape.ShapeStyle = Microsoft.Office.Core.MsoShapeStyleIndex.msoShapeStyleNotAPreset Then

                                ' This is set explicitly because each rectangle overwrites the
                                ' flag, so with several rectangles the last one in collection
                                ' order decides.
                                _new.RectangleShape = False

                            Else

                                _new.RectangleShape = True

                            End If

                        End If

                    End If

                End If

            Next

            'fin trace
            Tracehelp.FinTrace(Me.GetType().ToString, "NewShapeOK")

            Return _new

        Catch ex As WindowsApplicationException

            'fin trace
            Tracehelp.FinTrace(Me.GetType().ToString, "NewShapeOK")
            'envois Exception
            Throw

        Catch ex As Exception

            Dim wa As WindowsApplicationException

            wa = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction NewShapeOK du point : " & Me.GetType().ToString, ex)
            wa.ErrorNumber = enuExceptionNumber.AU2x6304_NewShapeOK_Error

            'log
            Trace.TraceError("Error : " & wa.ToString)
            'fin trace
            Tracehelp.FinTrace(Me.GetType().ToString, "NewShapeOK")
            'envois Exception
            Throw wa

        Finally
            _tag = Nothing
            _shape = Nothing
            ' Return has already copied the structure, so clearing the local here does not
            ' change the value the caller receives.
            _new = Nothing
        End Try


    End Function


End Class
