' Runs one scored PowerPoint exercise through the plugin's phase sequence of PreInit, Init,
' InitComplete, PreTest, Test and TestComplete, each overriding the AssignedUnitModel phase of the
' same name. PreInit checks the environment and captures the user's parameters. Init copies the
' exercise file into the working folder and opens it. InitComplete tags the slide 1 shapes, tints
' the rectangle and saves. PreTest validates the open presentation and both tagged shapes, Test
' scores the square's fill tint, and TestComplete restores settings and closes files. The phases
' share userParameters, presentation, shapeTag and the two shape results, so they must run in that
' order on one instance.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1

Imports PPT = Microsoft.Office.Interop.PowerPoint
Imports OfficeCore = Microsoft.Office.Core

''' <summary>
''' Every phase follows one pattern: open a trace, call the component helpers in a fixed order, and
''' return the first ReadyState that is not Ok. Only when every check passes does the phase hand
''' over to the base implementation. Every exit path, including the two catch blocks, closes the
''' trace with FinTrace so that each DebutTrace has a matching end.
''' </summary>
Friend Class AU2x6314
    Inherits AssignedUnitModel

#Region "Domain"

    ''' <summary>
    ''' Filled once in PreInit by SaveParamApplication. Init passes it to SaveParamPresentation and
    ''' FinalTasks, and TestComplete hands it back to RestoreParamPresentation and
    ''' RestoreParamApplication. If PreInit returns early before the save, it stays Nothing for the
    ''' later phases.
    ''' </summary>
    Dim userParameters As Tools.UserParameters
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim emptyGuid As New System.Guid
            Return emptyGuid
        End Get
    End Property
    '##ModelId=4D5A01060153
    Protected Overloads Property Paths() As Paths
        Get
            ' Reads and writes the pioPaths field directly. Overloads hides the base member of the
            ' same name, so code typed as AU2x6314 sees this accessor.
            Return pioPaths
        End Get
        Set(ByVal Value As Paths)
            pioPaths = Value
        End Set
    End Property
    ''' <summary>
    ''' One Tag instance serves every CheckPresentationShape lookup. returnSquare and
    ''' returnRectangle below hold the ShapeState results, whose ShapeIndex locates each shape on
    ''' slide 1. InitComplete, PreTest and Test all refill them, and TestComplete's Finally clears
    ''' all three. After TestComplete, shapeTag is Nothing, so the shape lookups need a fresh
    ''' instance.
    ''' </summary>
    Private shapeTag As New Tag
    '##ModelId=4D5B6602002E
    Dim returnSquare As Tag.ShapeState
    '##ModelId=4D5B6602002E
    Dim returnRectangle As Tag.ShapeState

#End Region

    ''' <summary>
    ''' Set by Init when the working copy is opened, then read by InitComplete, PreTest and Test.
    ''' TestComplete clears it in its Finally block.
    ''' </summary>
    Dim presentation As PPT.Presentation = Nothing

#Region "Phase de Pre - initialisation"

    '##ModelId=4D5A010601AE
    Public Overloads Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' The checks run in order: application installed, then no dialog box open, then the common
        ' tasks. The user parameters are captured only after both environment checks have returned
        ' Ok.
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim IoRdyState As AssignedUnit.ReadyState = Nothing

            'Présence de l'application, pas de boite de message ouverte
            IoRdyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' A non-Ok state is returned as-is, so the caller receives the helper's own reason.
            ' MyBase.PreInit is then never reached.
            If Not IoRdyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return IoRdyState
            End If
            IoRdyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not IoRdyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return IoRdyState
            End If

            'Traitments communs
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            'Enregistrement des paramètres utilisateur
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            'Taches de fin
            IoRdyState = My.Component.PreInit.FinalTasks(Resources)
            If Not IoRdyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return IoRdyState
            End If

        Catch ex1 As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException from a helper is rethrown with Throw, which keeps its
            ' original stack and error number. Only other exceptions are wrapped below.
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with the phase's own error number and logged through
            ' Trace.TraceError before being thrown. The original exception stays available as the
            ' inner exception.
            Dim ex2 As New WindowsApplicationException( _
            "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x6314_PreInit_Error
            Trace.TraceError("Error : " & ex2.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex2

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every helper state was Ok.
        Return MyBase.PreInit()

    End Function


    ''' <summary>
    ''' One error number per phase, in consecutive order. Each catch-all handler stamps the number
    ''' of its own phase on the wrapped exception, so a logged error identifies the phase that
    ''' failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        '##ModelId=4D6963130179
        AU2x6314_PreInit_Error = &H1573643
        '##ModelId=4D696313017A
        AU2x6314_Init_Error = &H1573644
        '##ModelId=4D696313017B
        AU2x6314_InitComplete_Error = &H1573645
        '##ModelId=4D696313017C
        AU2x6314_PreTest_Error = &H1573646
        '##ModelId=4D696313017D
        AU2x6314_Test_Error = &H1573647
        '##ModelId=4D6963130180
        AU2x6314_TestComplete_Error = &H1573648
    End Enum
#End Region

#Region "Phase d'initialisation"

    '##ModelId=4D5A01060154
    Public Overloads Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim IoFiles As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos = Nothing
        Dim IoFolders As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing
        Try

            'Traitements communs
            Dim IoRdyState As AssignedUnit.ReadyState

            ' The common tasks must report Ok before anything is copied, so a failed check leaves
            ' the working folder untouched.
            IoRdyState = My.Component.Init.CommonTasks(Resources, Paths)
            If Not IoRdyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return IoRdyState
            End If

            'Copie des fichiers
            IoFolders = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The copy list has one entry: the resource names File_SourceName_1 and
            ' File_DestinationName_1 map a single file from Paths.SourceFilePath into the working
            ' folder. File_DestinationName_1 is reused below to open the copy and again in PreTest
            ' to find it.
            IoFolders.SourceFolder = Paths.SourceFilePath
            IoFolders.DestinationFolder = Paths.WorkingFolder(Resources)

            IoFiles = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos( _
            Resources.GetStringValue("File_SourceName_1"), _
            Resources.GetStringValue("File_DestinationName_1"))

            IoFolders.FileInfosList.Add(IoFiles)

            'appelle du début de session de copie.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(IoFolders, False)

            ' PowerPoint is activated before Open so the presentation window belongs to the
            ' foreground application.
            My.Component.ApplicationManager.Application.Activate()

            'Ouverture du fichier dans PP
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), OfficeCore.MsoTriState.msoFalse, OfficeCore.MsoTriState.msoFalse, OfficeCore.MsoTriState.msoTrue)

            ' In the PowerPoint interop Open call the three flags mean ReadOnly false, Untitled
            ' false and WithWindow true, so the copy opens editable under its own name in a
            ' visible window. Only when a presentation came back is the active window maximized.
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PPT.PpWindowState.ppWindowMaximized
            End If

            ' Paramètrage des options de Powerpoint
            My.Component.Init.SaveParamPresentation(userParameters)

            'Taches de fin
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch ex1 As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x6314_Init_Error
            Trace.TraceError("Error : " & ex2.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex2

        Finally
            ' The Finally block runs on every exit path, including exceptions, so the copy
            ' descriptors are released whatever the outcome.
            IoFolders = Nothing
            IoFiles = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function


#End Region

#Region "Phase d'initialisation complete"

    '##ModelId=4D5A01060155
    Public Overloads Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Works on the presentation opened by Init. Slide 1 is shown in normal view, then its
        ' shapes are tagged with the last argument False, where the later phases pass True.
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Traitements communs existants
            My.Component.InitComplete.CommonTasks(presentation)

            'Affichage du slide titre
            My.Component.InitComplete.ActiveSlide(PPT.PpViewType.ppViewNormal, 1, True)

            'Récupérer l'emplacement de shape1
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

            ' Tag du rectangle
            returnRectangle = shapeTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, _
            Resources.GetStringValue("Var_TagRectangle"), False)

            ' ShapeIndex from the rectangle lookup picks the shape on slide 1, and its fill tint
            ' is set to 0.01. The FileSave command that follows writes this state into the working
            ' copy before FinalTasks runs.
            My.Component.ApplicationManager.Application.ActivePresentation.Slides.Item(1).Shapes.Item(returnRectangle.ShapeIndex).Fill.ForeColor.TintAndShade = 0.01

            ''Enregistrement de l'état de la présentation
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")


            'Taches de fin
            Dim IoRdyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' Only the final tasks' state is checked here. The earlier calls in this phase report
            ' failure only by throwing.
            If Not IoRdyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return IoRdyState
            End If

        Catch ex1 As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x6314_InitComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex2

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function


#End Region

#Region "Phase de Pre - test"

    '##ModelId=4D5A01060157
    Public Overloads Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' is4 holds the autoshape type passed to both deletion checks.
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim is4 As OfficeCore.MsoAutoShapeType
        Try
            Dim ioRdyState As AssignedUnit.ReadyState

            ' Appel des tâches communes de début de PreTest
            ioRdyState = My.Component.PreTest.CommonTasks(Resources)
            If Not ioRdyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioRdyState
            End If

            'Activer l'application au premier plan
            My.Component.ApplicationManager.Activate(False)

            ' The presentation field and the File_DestinationName_1 name are handed to
            ' GetPresentation. The checks then run in order: active presentation, tags, then
            ' slides, with 4 passed as SlidesOk's third argument.
            ioRdyState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, _
            Resources.GetStringValue("File_DestinationName_1"))
            If Not ioRdyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioRdyState
            End If

            ioRdyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If Not ioRdyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioRdyState
            End If

            ioRdyState = My.Component.PreTest.TagOk(Resources, presentation)
            If Not ioRdyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioRdyState
            End If

            ioRdyState = My.Component.PreTest.SlidesOk(Resources, presentation, 4)
            If Not ioRdyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioRdyState
            End If

            ' Tag du carré
            returnSquare = shapeTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, _
            Resources.GetStringValue("Var_TagSquare"), True)
            ' Tags du rectangle
            returnRectangle = shapeTag.CheckPresentationShape(presentation, 1, _
            Resources.GetStringValue("Var_TagRectangle"), True)

            ' In PowerPoint a square is also an msoShapeRectangle autoshape, so the same type
            ' value serves the deletion check for both shapes.
            is4 = OfficeCore.MsoAutoShapeType.msoShapeRectangle

            ' The order is deleted square, deleted rectangle, grouped square, then grouped
            ' rectangle. The first check that is not Ok ends the phase with that state.
            ioRdyState = My.Component.PreTest.IsFormDeleted(Resources, presentation, 1, returnSquare, is4)
            If Not ioRdyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioRdyState
            End If

            ioRdyState = My.Component.PreTest.IsFormDeleted(Resources, presentation, 1, returnRectangle, is4)
            If Not ioRdyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioRdyState
            End If

            ioRdyState = My.Component.PreTest.IsFormGrouped(Resources, presentation, 1, returnSquare)
            If Not ioRdyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioRdyState
            End If

            ioRdyState = My.Component.PreTest.IsFormGrouped(Resources, presentation, 1, returnRectangle)
            If Not ioRdyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioRdyState
            End If

            ' Appel des tâches communes de fin de pretest
            ioRdyState = My.Component.PreTest.FinalTasks(Resources)
            If Not ioRdyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioRdyState
            End If

        Catch ex1 As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException( _
            "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x6314_PreTest_Error
            Trace.TraceError("Error : " & ex2.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex2

        Finally
            ' Clears the local type value on every exit path, including exceptions.
            is4 = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function


#End Region

#Region "Test"

    '##ModelId=4D5A01060158
    Public Overloads Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is ByRef, so the caller's reference is replaced by a fresh Result before any
        ' score is set. An exception therefore never leaves an earlier score in place.
        result = New AssignedUnit.Result
        result = New AssignedUnit.Result

        Try
            ' The square is located again by its tag in the active presentation. Its ShapeIndex is
            ' then used to index the slide 1 shapes of the presentation field.
            returnSquare = shapeTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, _
            Resources.GetStringValue("Var_TagSquare"), True)

            'Testeur :  PRESENTATION.Slides(1).Shapes.Item(SHAPE1).Fill.ForeColor.TintAndShade = 0.01
            If Math.Round(presentation.Slides.Item(1).Shapes.Item(returnSquare.ShapeIndex).Fill.ForeColor.TintAndShade, 2) <> 0.01 Then
                ' The square's TintAndShade is rounded to two decimals and compared with 0.01. For
                ' example, 0.012 rounds to 0.01 and reaches score 100, while 0.016 rounds to 0.02
                ' and gets score 0 with message Html_Response_A. A wrong tint is still returned as
                ' an Ok ReadyState, because it is a graded answer and not a phase failure.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the rounded tint equals 0.01. The phase then ends with the Ok
            ' state below and never calls MyBase.Test.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex1 As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x6314_Test_Error
            Trace.TraceError("Error : " & ex2.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex2

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "Phase de test complete "

    '##ModelId=4D5A01060159
    Public Overloads Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Tâches communes de début de testcomplete
            Dim IoRdyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' A non-Ok result from CommonTasks takes the early-exit branch below. Whichever way
            ' that branch leaves, the application parameters captured in PreInit are restored
            ' first.
            IoRdyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not IoRdyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Files in the destination and template folders are closed only when
                ' CommonTasks reports TestFailed. If that close fails, application settings are
                ' restored and its state is returned.
                If IoRdyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' The working and template folders are checked for open files only when the
                    ' state is None. If that close does not report Ok, its state is returned
                    ' instead of the CommonTasks state.
                    Dim IoCloseState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)

                    If Not IoCloseState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return IoCloseState
                    End If
                End If

                'Restaurer les paramètres utilisateur
                My.Component.TestComplete.RestoreParamApplication(userParameters)

                ' Returns the original CommonTasks state, once the optional folder check has
                ' passed and the application parameters have been restored.
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return IoRdyState

            End If

            'Restaurer les paramètres utilisateur
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            ' On the normal path the presentation parameters are restored before the working file
            ' is closed. The application parameters are restored only after the other files are
            ' closed too.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermer les autres fichiers
            IoRdyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' If closing the other files fails, this return comes before RestoreParamApplication
            ' on the next steps, so the application parameters are not restored on this path.
            If Not IoRdyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return IoRdyState
            End If

            'Restaurer les paramètres utilisateur
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            'Vérifier qu'il ne reste rien dans les dossiers JALRALOR 1 et JALRALOR 2
            'S'il reste un fichier ouvert, là je bloque
            IoRdyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            ' This second pass over the working and template folders runs after the settings are
            ' restored. Any file still open there blocks the phase with the close state.
            If Not IoRdyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return IoRdyState
            End If

            'Ne pas enlever cette ligne sinon Powerpoint vous pendra par les pieds
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Tâches de fin
            IoRdyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            ' Reached only after QuitAppForHiddenPresentation, and its state is the last check
            ' before MyBase.TestComplete.
            If Not IoRdyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return IoRdyState
            End If

        Catch ex1 As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException( _
            "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x6314_TestComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex2

        Finally
            ' Runs on every exit, including early returns and exceptions. It drops the
            ' presentation reference and the shape-tag state shared across the phases.
            presentation = Nothing
            shapeTag = Nothing
            returnSquare = Nothing
            returnRectangle = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every close and final step has reported Ok.
        Return MyBase.TestComplete()

    End Function


#End Region

End Class
