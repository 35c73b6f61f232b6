' Drives one PowerPoint exercise through the plugin's phase sequence. PreInit checks that the
' application is installed and that no dialog box is open, then saves the user's application
' settings. Init copies the exercise file into a working folder and opens it, and InitComplete
' tags its shapes and saves it. PreTest validates the open presentation and finds the tagged
' triangle and title on slide 1, Test scores their geometry and stacking, and TestComplete
' restores settings and closes files. The phases share state through fields (saved user
' parameters, the opened presentation and the two shape lookups), so Test relies on PreTest having
' run on the same instance. All six phases wrap unexpected exceptions in a
' WindowsApplicationException that carries a phase-specific number; every phase except Test calls
' the base implementation only after all its helper checks return Ok.
#Region " Imports "
Option Explicit On
Option Strict On

Imports System
Imports System.Diagnostics.Trace

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports EnuReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState

#End Region

Friend Class AU2x6317
    Inherits AssignedUnitModel

#Region " Enumerations "

    ''' <summary>
    ''' Error numbers, one per phase. Each member after the first is one greater than the previous,
    ''' so AU2x6317_Test_Error is the first value plus four. A caller can therefore tell which phase
    ''' failed from ErrorNumber alone.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6317_PreInit_Error = &H1573657
        AU2x6317_Init_Error
        AU2x6317_InitComplete_Error
        AU2x6317_PreTest_Error
        AU2x6317_Test_Error
        AU2x6317_TestComplete_Error
    End Enum

#End Region

#Region " Variables "

    ''' <summary>
    ''' Captured in PreInit, passed to the presentation and final tasks in Init, and handed back in
    ''' TestComplete to restore both presentation and application settings.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set in PreTest from the tag lookup on slide 1. Test reads its ShapeIndex, so Test must not
    ''' run before a successful PreTest.
    ''' </summary>
    Private returnTriangle As Tools.Tag.ShapeState
    ''' <summary>
    ''' Same role as returnTriangle, but for the tagged title shape; its ShapeIndex is also compared
    ''' with the triangle's in Test.
    ''' </summary>
    Private returnAreaTitle As Tools.Tag.ShapeState
    ''' <summary>
    ''' Created with the instance and used by PreTest for both shape lookups. It is released only at
    ''' the end of a TestComplete that got through all its steps.
    ''' </summary>
    Private tag As New Tools.Tag
    ''' <summary>
    ''' Opened in Init, given to the InitComplete and PreTest helpers, and read directly by Test for
    ''' shape geometry.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid
        End Get
    End Property

    ''' <summary>
    ''' Reinterprets the base class's pioPaths field as Component.Paths. The CType cast throws if
    ''' the field holds an incompatible object, and passes Nothing through.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region " Methods "

#Region " Overrides "

#Region " PreInit "

    ''' <summary>
    ''' Runs the pre-initialisation checks in a fixed order and stops at the first helper that does
    ''' not report Ok, returning that helper's state unchanged. The user's application parameters
    ''' are saved only after the installation and dialog-box checks pass. If a later step fails,
    ''' userParameters may already be set.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Verification de la présence de Powerpoint
            Dim lioReturn As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If lioReturn.ReadyState <> EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lioReturn
            End If

            'Verification de la présence d'une boite de dialogue 
            lioReturn = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If lioReturn.ReadyState <> EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lioReturn
            End If

            'Tache commune pour toutes les U.A
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            'Sauvegarde des parametres utilisateurs de l'application
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            'Tache finale pour toutes les U.A
            lioReturn = My.Component.PreInit.FinalTasks(Me.Resources)
            If lioReturn.ReadyState <> EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lioReturn
            End If

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown as is, so an error number set further down
            ' keeps priority over this phase's number.
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw
        Catch ex As Exception
            ' Any other exception is wrapped once, traced, and rethrown with the PreInit error
            ' number, keeping the original as the inner exception.
            Dim lex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            lex.ErrorNumber = CInt(enuExceptionNumber.AU2x6317_PreInit_Error)
            TraceError("Error : " & lex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw lex
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

        'Appel de la méthode héritée
        Return MyBase.PreInit()

    End Function

#End Region

    ''' <summary>
    ''' Copies the exercise file from the source path into the working folder and then opens the
    ''' copy, so the exercise never edits the source file. The opened presentation is kept in the
    ''' field for later phases. The early return inside Try still runs the Finally block.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim lioFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim lioFolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try
            'Tache commune pour toutes les U.A
            Dim lioReturn As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If lioReturn.ReadyState <> EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return lioReturn
            End If

            'Copie des fichiers du projet
            lioFolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            lioFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            lioFolderInfos.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

            ' The source file name and the destination name both come from resources. The same
            ' destination key is used again below to build the path that PowerPoint opens, so the
            ' two must stay in step.
            lioFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            lioFolderInfos.FileInfosList.Add(lioFileInfos)

            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(lioFolderInfos, False)
            ' Brings PowerPoint forward before opening the file.
            My.Component.ApplicationManager.Application.Activate()
            'Ouverture du fichier dans powerpoint
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' Open is called with ReadOnly false, Untitled false and WithWindow true, so the copy
            ' is editable and has a window to maximise. The guard skips maximising when no
            ' presentation came back.
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde des parametres utilisateurs de présentation
            My.Component.Init.SaveParamPresentation(Me.userParameters)

            'Tache finale pour toutes les U.A
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim lex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lex.ErrorNumber = CInt(enuExceptionNumber.AU2x6317_Init_Error)
            TraceError("Error : " & lex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw lex
        Finally
            ' Local references are dropped on every exit path, including the early return and
            ' exceptions.
            lioFolderInfos = Nothing
            lioFileInfos = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")

        'Appel de la méthode héritée
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Prepares the opened presentation for grading. It shows slide 1 in normal view, tags the
    ''' shapes of the active presentation, and then saves through the FileSave command. Tagging
    ''' comes before the save so that the saved working file includes the tags.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'Tache commune pour toutes les U.A
            My.Component.InitComplete.CommonTasks(presentation)

            'Affichage de la diapositve 1 en mode normal
            My.Component.InitComplete.activeSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            'Tag toutes les formes de la présentation
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

            'Enregistrement de la présentation
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Tache finale pour toutes les U.A
            Dim lioReturn As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If lioReturn.ReadyState <> EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return lioReturn
            End If

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' The message text matches Init's; the ErrorNumber is what tells the two phases apart.
            Dim lex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lex.ErrorNumber = CInt(enuExceptionNumber.AU2x6317_InitComplete_Error)
            TraceError("Error : " & lex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw lex
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

        'Appel de la méthode héritée
        Return MyBase.InitComplete()

    End Function

#End Region

#Region " PreTest "
    ''' <summary>
    ''' Validates the learner's presentation before scoring, in this order: common tasks,
    ''' presentation open, presentation active, shape tags intact, slide count of 4, triangle not
    ''' grouped and not deleted, title not deleted. The first check that fails decides the returned
    ''' state. The two shape lookups are stored in fields because Test uses their ShapeIndex values.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim lShapeTypeTriangle As Microsoft.Office.Core.MsoAutoShapeType

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'Tache commune pour toutes les U.A
            Dim lioReturn As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If lioReturn.ReadyState <> EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReturn
            End If

            ' Activates the application through the manager before the presentation checks read
            ' PowerPoint's state.
            My.Component.ApplicationManager.Activate(False)

            'Vérification de l'ouverture du fichier necessaire a la réalisation de l'exercice
            lioReturn = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If lioReturn.ReadyState <> EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReturn
            End If

            'Vérification que la présentation ouverte au préalable est active.
            lioReturn = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If lioReturn.ReadyState <> EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReturn
            End If

            'Vérification des tags des formes de la présentation
            lioReturn = My.Component.PreTest.TagOK(Resources, presentation)
            If lioReturn.ReadyState <> EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReturn
            End If

            'Vérification du nombre de diapositives
            lioReturn = My.Component.PreTest.SlidesOk(Resources, presentation, 4)
            If lioReturn.ReadyState <> EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReturn
            End If

            'Controle de la présence des tags des shapes
            returnTriangle = tag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagTriangle"), True)
            lioReturn = My.Component.PreTest.IsFormGrouped(Resources, presentation, 1, returnTriangle)
            If lioReturn.ReadyState <> EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReturn
            End If

            ' The deletion check for the triangle also receives the isosceles-triangle autoshape
            ' type. The title check below passes a zero shape type instead of a specific
            ' autoshape.
            lShapeTypeTriangle = Microsoft.Office.Core.MsoAutoShapeType.msoShapeIsoscelesTriangle
            lioReturn = My.Component.PreTest.IsFormDeleted(Resources, presentation, 1, returnTriangle, lShapeTypeTriangle)
            If lioReturn.ReadyState <> EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReturn
            End If

            returnAreaTitle = tag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagTitle"), True)
            lioReturn = My.Component.PreTest.IsFormDeleted(Resources, presentation, 1, returnAreaTitle, CType(0, Microsoft.Office.Core.MsoAutoShapeType))
            If lioReturn.ReadyState <> EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReturn
            End If


            'Tache finale pour toutes les U.A
            lioReturn = My.Component.PreTest.FinalTasks(Resources)
            If lioReturn.ReadyState <> EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReturn
            End If

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim lex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            lex.ErrorNumber = CInt(enuExceptionNumber.AU2x6317_PreTest_Error)
            TraceError("Error : " & lex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw lex
        Finally
            ' Resetting the local enum has no effect outside this method.
            lShapeTypeTriangle = CType(Nothing, Microsoft.Office.Core.MsoAutoShapeType)
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

        'Appel de la méthode héritée
        Return MyBase.PreTest()

    End Function

#End Region

#Region " Test "
    ''' <summary>
    ''' Scores the exercise from three checks taken in order, and the first failure decides the
    ''' message. (1) Triangle geometry. (2) Title position. (3) Title index not below the
    ''' triangle's. Every scoring outcome, pass or fail, returns an Ok ready state; pass or fail is
    ''' reported only through result.Score (0 or 100) and result.Message. The method reads field
    ''' state from PreTest, and it does not call the base Test.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        ' CType(Nothing, Integer) is 0, so both indexes start at 0 until read from the PreTest
        ' lookups.
        Dim intNumTagTriangle As Integer = CType(Nothing, Integer)
        Dim intNumTagAreaTitle As Integer = CType(Nothing, Integer)

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        ' The caller's ByRef result is replaced before any check, so it holds a new Result even
        ' when an exception escapes.
        result = New AssignedUnit.Result

        Try 'Position et la taille du triangle
            intNumTagTriangle = returnTriangle.ShapeIndex
            intNumTagAreaTitle = returnAreaTitle.ShapeIndex

            ' Each value is rounded to two decimals and compared exactly. For example, a Left of
            ' 737.006 rounds to 737.01 and passes, while 737.004 rounds to 737.0 and fails.
            ' Because Or is not short-circuiting, all four properties are read from PowerPoint
            ' even when the first comparison already fails.
            If Math.Round(presentation.Slides.Item(1).Shapes(intNumTagTriangle).Left, 2) <> 737.01 Or
                Math.Round(presentation.Slides.Item(1).Shapes(intNumTagTriangle).Top, 2) <> 56.69 Or
                Math.Round(presentation.Slides.Item(1).Shapes(intNumTagTriangle).Width, 2) <> 170.08 Or
                Math.Round(presentation.Slides.Item(1).Shapes(intNumTagTriangle).Height, 2) <> 170.08 Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Position du titre
            Dim nfi As System.Globalization.NumberFormatInfo = System.Globalization.NumberFormatInfo.InvariantInfo
            ' The expected title position comes from resource strings parsed with the invariant
            ' culture, so a value like "12.5" reads the same on a machine with a French decimal
            ' separator. The values are compared exactly after rounding, so a resource value with
            ' more than two decimals can never match.
            If Math.Round(presentation.Slides.Item(1).Shapes(intNumTagAreaTitle).Left, 2) <> Double.Parse(Resources.GetStringValue("Var_TitleLeft"), nfi) Or
               Math.Round(presentation.Slides.Item(1).Shapes(intNumTagAreaTitle).Top, 2) <> Double.Parse(Resources.GetStringValue("Var_TitleTop"), nfi) Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérification de la position du triangle par rapport à la zone de texte

            If intNumTagAreaTitle < intNumTagTriangle Then
                ' Reached when the title's index in the slide's Shapes collection is lower than
                ' the triangle's. For example, triangle 3 and title 2 gives response C, while
                ' equal indexes or title 4 pass on to full marks.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Le triangle et la zone de texte sont mis à jour

            result.Score = 100
            ' Full marks are given only when the geometry, title position and ordering checks
            ' above all pass.
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim lex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            lex.ErrorNumber = CInt(enuExceptionNumber.AU2x6317_Test_Error)
            TraceError("Error : " & lex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw lex
        Finally
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region " TestComplete "

    ''' <summary>
    ''' Cleans up after the exercise. When the common tasks succeed it restores presentation
    ''' settings, closes the working file, closes other files, restores application settings, closes
    ''' files in the working and template folders, quits PowerPoint for any hidden presentation, and
    ''' runs the final tasks. Each later helper can still return early with its own state.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Tache commune pour toutes les U.A
            Dim lioReturn As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' When the common tasks are not Ok, the presentation parameters are not restored
            ' and the working file is not closed. Only on Failed are the working and template
            ' folders closed first. If that close also fails, the application parameters are
            ' restored and its state is returned.
            If lioReturn.ReadyState <> EnuReadyState.Ok Then
                ' The extra close of the working and template folders runs only when the state is
                ' None. Any other non-Ok state goes straight to restoring application parameters.
                If lioReturn.ReadyState = EnuReadyState.None Then
                    'Fermeture des programmes n'étant pas gérés par une exception
                    Dim lioReturnTemplate As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If lioReturnTemplate.ReadyState <> EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return lioReturnTemplate
                    End If
                End If
                ' On this path, application parameters are restored and the common-task state is
                ' returned, even when the extra close above reported Ok.
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lioReturn
            End If
            'Restaure les paramètres utilisateur de powerpoint
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            'Ferme la présentation des diapositives
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Ferme tous les fichiers autres que ceux ouverts par la formation
            lioReturn = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Returning here skips RestoreParamApplication and the rest of the cleanup; the fields
            ' also stay set.
            If lioReturn.ReadyState <> EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lioReturn
            End If
            'Restaure les paramètres utilisateur de powerpoint
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            'Fermeture des programmes n'étant pas gérés par une exception
            lioReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' The folders are closed only after application parameters have been restored.
            If lioReturn.ReadyState <> EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lioReturn
            End If


            'Fermeture de l'application (eventuel fichier ouvert en arriere plan)
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Tache finale pour toutes les U.A
            lioReturn = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If lioReturn.ReadyState <> EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lioReturn
            End If

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim lex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            lex.ErrorNumber = CInt(enuExceptionNumber.AU2x6317_TestComplete_Error)
            TraceError("Error : " & lex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw lex
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        presentation = Nothing
        tag = Nothing
        returnTriangle = CType(Nothing, Tools.Tag.ShapeState)
        returnAreaTitle = CType(Nothing, Tools.Tag.ShapeState)
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

        'Appel de la méthode héritée
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

End Class
