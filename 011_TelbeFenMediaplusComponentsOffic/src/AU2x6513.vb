' Grades one PowerPoint exercise through lifecycle overrides that depend on each other in order:
' PreInit checks the environment and saves the user's application settings, Init copies two
' resource files and opens the first as the working presentation, and InitComplete tags its shapes
' and saves it. PreTest then checks that the file can still be graded, Test scores the learner's
' work, and TestComplete restores settings and closes files. Three fields carry state between
' phases: the user parameters saved in PreInit, the presentation opened in Init, and the count
' returned by the slide-master tagging. Most phases return the first helper state that is not Ok
' and otherwise end with the base implementation, while Test reports its grade through its Result
' argument. Exceptions that are not already WindowsApplicationException are wrapped in one that
' carries the phase's number from enuExceptionNumber.
Imports cmp = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base


''' <summary>
''' Each phase reads fields that an earlier phase sets, so the phases only work in order; for
''' example, Test and PreTest use the presentation that Init opens, and TestComplete restores the
''' userParameters that PreInit saves.
''' </summary>
Friend Class AU2x6513
    Inherits AssignedUnitModel

#Region "Variables privees"

    ' Contient les informations spécifiques au fichier présentation pour le testcomplete
    Private userParameters As cmp.AssignedUnits.Tools.UserParameters
    ' Contient le nombre de shapes présents dans la présentation
    Private shapeCount As Integer = 0
    ' présentation utilisateur
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#End Region

#Region "Enumerations"

    ' Les différents codes d'erreur interceptés par l'unité assignée
    Enum enuExceptionNumber
        ''' <summary>
        ''' Each generic catch block puts one of these values on the wrapped exception, so the
        ''' number shows which phase failed; an exception that is already a
        ''' WindowsApplicationException is rethrown with whatever number it already had.
        ''' </summary>
        AU2x6513_PreInit_Error = 22492974
        AU2x6513_Init_Error = 22492975
        AU2x6513_InitComplete_Error = 22492976
        AU2x6513_PreTest_Error = 22492977
        AU2x6513_Test_Error = 22492978
        AU2x6513_TestComplete_Error = 22492979
        AU2x6513_ObjectVideo_Error = 22492980
    End Enum

#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid
        End Get
    End Property

    ' Retourne les chemins des fichiers et des dossiers
    Protected Shadows Property Paths() As cmp.Component.Paths
        Get
            ' Shadows the base Paths and reads the inherited pioPaths field cast to the PowerPoint
            ' Paths type; a field holding Nothing comes back as Nothing, and CType throws if the
            ' field holds an object of an incompatible type.
            Return CType(pioPaths, cmp.Component.Paths)
        End Get
        Set(ByVal Value As cmp.Component.Paths)
            ' The setter writes the same inherited field, so base-class code that reads pioPaths
            ' sees the value set through this property.
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Méthodes"

#Region "PreInit"

    ''' <summary>
    ''' The checks run in a fixed order and the first state that is not Ok is returned unchanged, so
    ''' later steps never run after a failed check; only when all pass does the method return
    ''' MyBase.PreInit().
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try

            Dim rs As AssignedUnit.ReadyState

            rs = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return rs
            End If

            rs = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return rs
            End If

            ' Executé pour vérifier si des taches sont communes à des unités assignées
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            ' Sauvegarde des données propres à l'application
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            ' Only isApplicationInstalled, IsDialogBoxClosed and this FinalTasks state can stop
            ' the phase; the CommonTasks and SaveParamApplication calls above feed no decision,
            ' but SaveParamApplication fills userParameters, which Init and TestComplete later
            ' use.
            rs = My.Component.PreInit.FinalTasks(Me.Resources)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return rs
            End If

        Catch ex As WindowsApplicationException
            Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception

            ' Any other exception is wrapped with the class name in its message, numbered
            ' PreInit_Error, logged with Trace.TraceError and thrown; every exit path calls
            ' FinTrace first, so each DebutTrace is matched by a FinTrace.
            Dim ex1 As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString()), ex)
            ex1.ErrorNumber = AU2x6513.enuExceptionNumber.AU2x6513_PreInit_Error

            Trace.TraceError(String.Concat("Error : ", ex1.ToString()))

            'fin de trace
            Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw ex1
        End Try

        Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' The files are copied before the presentation is opened, because the file that Open receives
    ''' is located through WorkingFile by the same File_DestinationName_1 name used for the first
    ''' copy.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos

        Try

            Dim rs As AssignedUnit.ReadyState
            ' If the common init fails, nothing is copied or opened and the presentation field
            ' keeps whatever value it had before.
            rs = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return rs
            End If

            ' Définition les dossiers ou seront copiés et l'origine des fichiers
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The destination is the folder that the Paths default indexer gives for these
            ' resources; TestComplete passes the same expression as the first folder to close
            ' files in.
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' Dossier image
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ' Each FileInfos pairs a source name with a destination name from the resources; the
            ' first pair is the presentation that is opened below.
            oFolderInfos.FileInfosList.Add(oFileInfos)

            'Dossier son
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_2"), Me.Resources.GetStringValue("File_DestinationName_2"))
            ' The destination name of this second file also sets the name that Test expects on the
            ' learner's shape, taken as the text before its first dot.
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' Copie les fichiers dans les dossiers
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)

            ' application au premier plan
            My.Component.ApplicationManager.Application.Activate()

            ' ouverture de la presentation
            presentation = My.Component.ApplicationManager.Application.Presentations _
            .Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            ' If Open gives Nothing, the window state is left alone, but SaveParamPresentation and
            ' FinalTasks below still run.
            If Not presentation Is Nothing Then
                ' Afficher la présentation (On met la WinProperty en mode maximized)
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Sauvegarde des données propres à la presentation aprés le template Common
            My.Component.Init.SaveParamPresentation(userParameters)

            ' The FinalTasks state is not checked, so Init reaches MyBase.Init() whenever no
            ' exception is thrown.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)

        Catch ex As WindowsApplicationException
            Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            ' Same wrapping as PreInit, numbered Init_Error.
            Dim ex1 As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), ex)
            ex1.ErrorNumber = AU2x6513.enuExceptionNumber.AU2x6513_Init_Error

            Trace.TraceError(String.Concat("Error : ", ex1.ToString()))

            'fin de trace
            Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw ex1
        Finally
            ' The Finally clears the local references on every exit, including the early return
            ' and both rethrows.
            oFolderInfos = Nothing
            oFileInfos = Nothing
        End Try

        Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Works on the presentation opened in Init; presentation.Slides(8) needs at least eight
    ''' slides, otherwise the COM call throws and the failure surfaces as InitComplete_Error.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        ' varbiables tools
        Dim tagTemplate As New Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tag
        ' tools is used only for GetMasterCustomLayout, which receives the name of slide 8's
        ' custom layout so that the matching master layout can be tagged.
        Dim tools As New Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Common

        Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            Dim rs As AssignedUnit.ReadyState

            ' Nothing here checks the result of CommonTasks, so only FinalTasks or an exception
            ' can stop this phase.
            My.Component.InitComplete.CommonTasks(presentation)

            ' Afficher la diapositive sélectionnée
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            ' Tager les catégories d'objets contenus dans les diapositives
            My.Component.InitComplete.TagShapes(presentation, 8, False)

            ' Tager les objets contenus dans le SLIDE MASTER
            shapeCount = tagTemplate.TagDesignSM(presentation, 0)

            ' Tager le Layout SLIDE MASTER
            tagTemplate.TagSlideMasterLayout(tools.GetMasterCustomLayout(presentation.Slides(8).CustomLayout.Name, presentation, 1))

            ' Runs PowerPoint's built-in FileSave command after all tagging, so the tags written
            ' above are stored in the working file before FinalTasks runs.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            rs = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return rs
            End If

        Catch ex As WindowsApplicationException
            Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            ' The message text is the same as in Init, so only the ErrorNumber InitComplete_Error
            ' tells the two phases apart in the log.
            Dim ex1 As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), ex)
            ex1.ErrorNumber = AU2x6513.enuExceptionNumber.AU2x6513_InitComplete_Error

            Trace.TraceError(String.Concat("Error : ", ex1.ToString()))

            'fin de trace
            Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw ex1
        Finally
            tagTemplate = Nothing
            tools = Nothing
        End Try

        Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' The checks run in a fixed order and return the first state that is not Ok unchanged;
    ''' GetPresentation runs before every check that takes the presentation, and the window is
    ''' activated before any of them.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            Dim rs As AssignedUnit.ReadyState

            rs = My.Component.PreTest.CommonTasks(Me.Resources)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            ' Activer l'application pour être sûr que les autres applications ne sont pas AU 1er plan.
            My.Component.ApplicationManager.Activate(False)

            ' permet de récuperer l'objet de type presentation sur lequel on va travailler
            rs = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            ' Vérifier que la présentation n'est pas active.
            rs = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            ' TagOk, SlidesOk, NumberDesignsOk and NewShapeInMask each receive the presentation;
            ' the integers passed to them are forwarded unchanged, and the 8 is the same value
            ' InitComplete and Test use.
            rs = My.Component.PreTest.TagOk(Me.Resources, presentation)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            rs = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 8)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            rs = My.Component.PreTest.NumberDesignsOk(Me.Resources, presentation, 1)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            rs = My.Component.PreTest.NewShapeInMask(Me.Resources, 1, presentation, 8, 0, 0)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            ' FinalTasks is the last gate; MyBase.PreTest() runs only when all seven states are
            ' Ok.
            rs = My.Component.PreTest.FinalTasks(Me.Resources)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

        Catch ex As WindowsApplicationException
            Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            ' Same wrapping as the other phases, numbered PreTest_Error.
            Dim ex1 As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType().ToString()), ex)
            ex1.ErrorNumber = AU2x6513.enuExceptionNumber.AU2x6513_PreTest_Error

            Trace.TraceError(String.Concat("Error : ", ex1.ToString()))

            'fin de trace
            Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw ex1
        End Try

        Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Stops at the first failed check, which sets Score to 0 and a Html_Response message, so the
    ''' order decides which message the learner sees; for example, an embedded OLE object gets E and
    ''' not the A that ObjectVideo would give, and a movie action button gets D. Every graded
    ''' outcome returns an Ok state, so a wrong answer is never reported as a failed phase.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' variables tools
        Dim tagTools As New Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tag
        ' shapeAutoShape starts as Nothing and is passed as the last argument of CountTagShape;
        ' the checks after the two count tests read its members, so they rely on that call having
        ' set it when exactly one shape is counted.
        Dim countAutoShape As Integer = 0
        Dim shapeAutoShape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing

        Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' result is replaced before the Try, so even when an exception escapes, the caller's ByRef
        ' variable already holds this new Result and not the object it passed in.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            countAutoShape = tagTools.CountTagShape(presentation, 8, String.Empty, shapeAutoShape)

            ' No counted shape gives message A with score 0.
            If countAutoShape = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' More than one counted shape gives message B, so every later check looks at exactly
            ' one shape.
            If countAutoShape > 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' objet OLE au lieu d'un média
            If shapeAutoShape.Type = Microsoft.Office.Core.MsoShapeType.msoEmbeddedOLEObject _
            Or shapeAutoShape.Type = Microsoft.Office.Core.MsoShapeType.msoOLEControlObject _
            Or shapeAutoShape.Type = Microsoft.Office.Core.MsoShapeType.msoLinkedOLEObject _
            Then
                ' Any of the three OLE shape types (embedded, control or linked) gives message E.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' mauvais type de forme
            If shapeAutoShape.Type = Microsoft.Office.Core.MsoShapeType.msoAutoShape Then
                ' Only an autoshape whose AutoShapeType is the movie action button gets D; any
                ' other autoshape falls through to ObjectVideo, which rejects it with A.
                If shapeAutoShape.AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeActionButtonMovie Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_D")
                    Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' A shape that is not a movie media shape ends here with A, the same message as
            ' finding no shape; an audio media shape, for instance, fails here.
            If ObjectVideo(shapeAutoShape) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Compares the shape name with the part of File_DestinationName_2 before its first
            ' dot; for example, "clip.mp4" expects a shape named "clip", and "a.b.mp4" expects
            ' "a".
            If shapeAutoShape.Name <> Me.Resources.GetStringValue("File_DestinationName_2").Split(Convert.ToChar("."))(0) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Lecture automatique
            If shapeAutoShape.AnimationSettings.PlaySettings.PlayOnEntry <> Microsoft.Office.Core.MsoTriState.msoTrue _
            OrElse shapeAutoShape.AnimationSettings.PlaySettings.StopAfterSlides <> 0 Then
                ' Fails with F unless PlayOnEntry is msoTrue and StopAfterSlides is 0; OrElse
                ' skips the second read when the first condition already fails.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every check above passes; this is the only path that gives score
            ' 100.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            ' Same wrapping, numbered Test_Error; the Finally clears tagTools and shapeAutoShape
            ' on every exit, including the graded early returns.
            Dim ex1 As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType().ToString()), ex)
            ex1.ErrorNumber = AU2x6513.enuExceptionNumber.AU2x6513_Test_Error

            Trace.TraceError(String.Concat("Error : ", ex1.ToString()))

            'fin de trace
            Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw ex1
        Finally
            tagTools = Nothing
            shapeAutoShape = Nothing
        End Try

        ' The passing path traces "Ok", while each failing path traces the response key it chose.
        Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' On the normal path the steps run in this order: restore the presentation settings while the
    ''' working file is still open, close it, close other files, restore the application settings,
    ''' close files in the folders, quit the application for hidden presentations, then FinalTasks.
    ''' The Finally sets presentation to Nothing on every exit, so after this phase the field is
    ''' empty whatever the outcome.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            Dim rs As AssignedUnit.ReadyState

            ' Tache effectuee si l'utilisateur valide ou non l'exercice
            rs = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' When CommonTasks is not Ok, only Cancel closes the files in the JALRALOR
            ' folders. Any other state goes straight to restoring the application settings.
            ' The returned state is the close result after a Cancel, otherwise the original
            ' one.
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Ferme tous les fichiers se trouvant dans le dossier JALRALOR sur le disque
                If rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Runs only when CommonTasks returned None; if this close then succeeds,
                    ' control falls through and the method returns the None state from
                    ' CommonTasks, not closeState, while any other state that is not Ok never
                    ' reaches this call.
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

                    ' After a failed close the application settings are still restored before
                    ' closeState is returned, so RestoreParamApplication runs exactly once on each
                    ' path out of this block.
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeState
                    End If

                End If

                ' pour regler le pb d'exploitation du module
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rs
            End If

            ' Fermer le fichier de travail et libérer tous les objets COM
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            ' This call follows RestoreParamPresentation, so the presentation settings are
            ' restored before the working file is closed.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Fermer les autres fichiers ouverts par l'utilisateur qui ne seront pas visés par le testcomplete
            rs = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A failure here returns before the RestoreParamApplication call below, which differs
            ' from the CommonTasks failure path above, where the application settings are always
            ' restored.
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rs
            End If

            ' Restaurer les données du User dans l'application
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' Ferme tous les fichiers se trouvant dans le dossier JALRALOR sur le disque
            rs = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' Uses the same two folders as the None path above: the destination folder that Init
            ' copied into, and the template folder.
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rs
            End If

            ' Ferme l'application s'il n'y a plus de présentation ouverte en mode Masqué
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' MyBase.TestComplete() is reached only when FinalTasks also gives Ok.
            rs = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rs
            End If

        Catch ex As WindowsApplicationException
            Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            ' Same wrapping, numbered TestComplete_Error.
            Dim ex1 As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType().ToString()), ex)
            ex1.ErrorNumber = AU2x6513.enuExceptionNumber.AU2x6513_TestComplete_Error

            Trace.TraceError(String.Concat("Error : ", ex1.ToString()))

            'fin de trace
            Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw ex1
        Finally
            presentation = Nothing
        End Try

        Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Fonctions privees"

    ''' <summary>
    ''' Returns True only for a shape whose Type is msoMedia and whose MediaType is
    ''' ppMediaTypeMovie; OrElse means MediaType is read only on media shapes.
    ''' </summary>
    Private Function ObjectVideo(ByVal shape As Microsoft.Office.Interop.PowerPoint.Shape) As Boolean

        ' Baliser le debut de la fonction pour les traces
        Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "ObjectSound")
        Try
            If shape.Type <> Microsoft.Office.Core.MsoShapeType.msoMedia _
            OrElse shape.MediaType <> Microsoft.Office.Interop.PowerPoint.PpMediaType.ppMediaTypeMovie Then

                ' Baliser la fin de la fonction pour les traces
                Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "ObjectSound", "False")
                Return False
            End If
            Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "ObjectSound", "True")
            Return True
        Catch ex As WindowsApplicationException
            Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "ObjectSound")
            Throw
        Catch ex As Exception
            ' The exception is numbered ObjectVideo_Error and thrown as a
            ' WindowsApplicationException, so Test's first catch rethrows it unchanged, and a
            ' failure while reading the shape surfaces with this number and not Test_Error.
            Dim ex1 As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la vérification de la fonction ObjectSound du point : ", Me.GetType().ToString()), ex)
            ex1.ErrorNumber = AU2x6513.enuExceptionNumber.AU2x6513_ObjectVideo_Error

            Trace.TraceError(String.Concat("Error : ", ex1.ToString()))

            'fin de trace
            Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "ObjectSound")
            Throw ex1
        End Try

    End Function

#End Region

#End Region

End Class
