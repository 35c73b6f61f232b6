' Grades a PowerPoint exercise on slide 2 of a copied presentation by running the
' AssignedUnitModel lifecycle: PreInit, Init, InitComplete, PreTest, Test and TestComplete.
' PreInit checks the application and saves the user's settings. Init copies the source file and
' opens it. InitComplete snapshots the first four paragraphs of shape 2, sets kerning 11 on one
' word and saves. PreTest rejects a damaged presentation, and Test scores 0 or 100 from view,
' paragraph order, indent levels and kerning. TestComplete restores settings and closes files. The
' phases share the fields below, so each phase depends on the ones before it having filled them.
Imports System.ComponentModel
Imports TelbeFen.Common.DirectoryFile
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit


''' <summary>
''' Overrides the base lifecycle hooks. In every phase a WindowsApplicationException is rethrown
''' unchanged, and any other exception is wrapped with that phase's error number.
''' </summary>
Friend Class AU2x8212
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Result of CheckParagraphs. ModifOrderCount counts paragraphs whose original text now sits at
    ''' another of the four positions. ModifTextCount counts paragraphs whose original text appears
    ''' at none of them.
    ''' </summary>
    Private Structure ParagraphModification
        Public ModifOrderCount As Integer
        Public ModifTextCount As Integer
    End Structure
    ''' <summary>
    ''' Error numbers given to wrapped exceptions. Only the first value is explicit, so each later
    ''' member is one more than the one before it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x8212_preinit_error = 74531644
        AU2x8212_init_error
        AU2x8212_initcomplete_error
        AU2x8212_pretest_error
        AU2x8212_test_error
        AU2x8212_testcomplete_error
        AU2x8212_checkparagraphs_error
    End Enum

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit and passed to the Init tasks. NumberParagraph is
    ''' overwritten in InitComplete, then read by PreTest and used for the restores in TestComplete.
    ''' </summary>
    Dim userParameters As Tools.UserParameters
    ''' <summary>
    ''' The four textParagraph fields hold the lowercased paragraph texts captured in InitComplete.
    ''' CheckParagraphs strips carriage returns from them in place.
    ''' </summary>
    Dim textParagraph1 As String
    Dim textParagraph2 As String
    Dim textParagraph3 As String
    Dim textParagraph4 As String
    ''' <summary>
    ''' Kept from InitComplete so that Test reads the kerning of the same word through the same
    ''' TextFrame2.
    ''' </summary>
    Dim textFrame As Microsoft.Office.Interop.PowerPoint.TextFrame2 = Nothing
    ''' <summary>
    ''' Word index from GetTextPosition, used with TextRange.Words both when kerning is set and when
    ''' it is checked.
    ''' </summary>
    Dim wordPosition As Integer = 0
    Dim shapeStateJALRALOR1 As Tools.Tag.ShapeState
    ''' <summary>
    ''' Passed to TagShapeOk in PreTest. Its ShapeIndex then picks the shape that the later PreTest
    ''' checks, Test and CheckParagraphs inspect.
    ''' </summary>
    Dim shapeStateJALRALOR2 As Tools.Tag.ShapeState
    ''' <summary>
    ''' Set from openFile in Init, passed to GetPresentation in PreTest, and cleared in
    ''' TestComplete's Finally.
    ''' </summary>
    Dim presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base field pioPaths. CType throws InvalidCastException if pioPaths holds
    ''' an incompatible type.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Each check returns its non-Ok ReadyState immediately after closing the trace. The base
    ''' PreInit result is returned only when every step reports Ok.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' S'assurer que l'application est installée
            Dim result As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Stop before touching dialogs or settings if the application check fails.
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            'S'assurer que les dialogbox associées à l'application à tester sont bien fermées

            result = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            ' A dialog still open aborts here, before the common tasks run and before the user
            ' parameters are saved.
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            ' Executer les taches communes
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            'Sauvgarder les paramètres utilisateurs
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            ' executer les taches de fin
            result = My.Component.PreInit.FinalTasks(Me.Resources)
            ' userParameters has already been saved at this point, even if FinalTasks then fails.
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If
        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' Rethrown as is, so the error number set deeper in the code is kept.
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            ' Any other failure becomes preinit_error, with the original exception kept as the
            ' inner exception.
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU2x8212_preinit_error)
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when all checks returned Ok.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder, opens it and maximizes its window. The
    ''' open presentation stays in the presentation field for the later phases.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        ' Cleared in Finally, so the reference is dropped on success and on failure alike.
        Dim fic As FileInfos

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Executer les taches communes
            Dim result As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            ' If the common tasks fail, no file is copied or opened.
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return result
            End If


            '# Utiliser l'outil de copie de fichier
            Dim folderInfos As New FolderInfos()
            ' The copy goes from Paths.SourceFilePath to the folder that Paths gives for these
            ' resources.
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            folderInfos.DestinationFolder = Me.Paths(Me.Resources)
            ' Source and destination names come from the File_SourceName_1 and
            ' File_DestinationName_1 resource keys.
            fic = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fic)
            ' Copies the files listed in folderInfos, which here is the single source and
            ' destination pair.
            FileSystem.FileCopy(folderInfos, False)

            ' Brings PowerPoint to the foreground before the file is opened.
            My.Component.ApplicationManager.Application.Activate()

            'Ouverture de la presentation powerpoint
            presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Me.Paths)
            ' The window is maximized only when openFile returned a presentation. When it returns
            ' Nothing, Init still goes on to the save and final tasks.
            If (presentation Is Nothing) = False Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = _
                Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Sauvgarder les paramètres utilisateurs de powerpoint
            My.Component.Init.SaveParamPresentation(userParameters)

            ' executer les taches de fin
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)

        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU2x8212_init_error)
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            fic = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Prepares the graded state. It records the original paragraph texts, sets kerning 11 on one
    ''' word of paragraph 4, recounts the paragraphs and saves the file.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        ' Supplies GetTextPosition below and is released in Finally.
        Dim cmn As New Tools.Common()

        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Executer les taches communes
            My.Component.InitComplete.CommonTasks(presentation)


            ' Switches the active window to Normal view before tagging shapes and reading text.
            My.Component.ApplicationManager.Application.ActiveWindow.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal

            ' Tags the shapes on slide 2. PreTest's TagOk and TagShapeOk checks run against the
            ' presentation after this tagging.
            My.Component.InitComplete.TagShapes(presentation, 2, False)

            ' Clears any selection left in the window before the slide is changed.
            My.Component.ApplicationManager.Application.ActiveWindow.Selection.Unselect()

            '- Modifier la diapositive
            textParagraph1 = presentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs(1, -1).Text.ToLower 'mettre tout en minuscule pour éviter la casse
            textParagraph2 = presentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs(2, -1).Text.ToLower 'mettre tout en minuscule pour éviter la casse
            textParagraph3 = presentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs(3, -1).Text.ToLower 'mettre tout en minuscule pour éviter la casse
            textParagraph4 = presentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs(4, -1).Text.ToLower 'mettre tout en minuscule pour éviter la casse
            ' Drops the last character; a 20-character text keeps its first 19. An empty paragraph
            ' 3 would make Substring throw ArgumentOutOfRangeException, which is wrapped as
            ' initcomplete_error.
            textParagraph3 = textParagraph3.Substring(0, textParagraph3.Length - 1) 'caractère envisible à la fin (une espace sûrement) qui a une influence sur l'index du 1er mot du paragraphe

            '- Déclaration des variable textFrame et wordPosition
            textFrame = presentation.Slides(2).Shapes(2).TextFrame2

            '- Cherche position du 4e paragraphe
            wordPosition = cmn.GetTextPosition(textFrame.TextRange, textParagraph4, 1)

            '-changer le crénage à 11
            textFrame.TextRange.Words(wordPosition).Font.Kerning = 11

            'Recalculer la variable NumberParagraph
            userParameters.NumberParagraph = presentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs.Count

            'enregistrer
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' executer les taches de fin
            Dim result As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            ' userParameters.NumberParagraph is already updated when FinalTasks fails.
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If
        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU2x8212_initcomplete_error)
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        Finally
            cmn = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Chain of guards that decide whether the presentation can still be graded, run in order. The
    ''' first non-Ok result is returned and the remaining guards are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Executer les taches communes
            Dim result As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            '- Activité du logiciel
            My.Component.ApplicationManager.Activate(False)

            '- test d'activité du fichier
            result = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            ' GetPresentation receives the presentation field and the destination file name. The
            ' checks after it work on that presentation.
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            '- active ?
            result = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            '- test concernant les balises des shapes
            result = My.Component.PreTest.TagOk(Me.Resources, presentation)
            ' The tag check follows the tagging done in InitComplete.
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' On vérifie si le nombre de diapositives a été changé. Si c'est le cas, on arrête le test
            result = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 5)
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Must come before the paragraph checks, because they read
            ' shapeStateJALRALOR2.ShapeIndex after this call.
            result = My.Component.PreTest.TagShapeOk(Me.Resources, presentation, 2, "JALRALOR2", shapeStateJALRALOR2, False)
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Test if the number paragraph still equal to the original number
            result = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, presentation, 2, shapeStateJALRALOR2.ShapeIndex, _
            userParameters.NumberParagraph)
            ' The expected count is the value InitComplete stored after setting the kerning.
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Si le paragraphe a été vidé totalement
            'ex: on fait clic droit , supprimer la ligne
            'Résultat: tous les puces sont supprimées de la diapositive
            result = My.Component.PreTest.IsParagraphEmpty(Me.Resources, presentation, 2, shapeStateJALRALOR2.ShapeIndex, _
            userParameters.NumberParagraph)
            ' Covers the case described above, where the whole list in the shape has been deleted.
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Test if the number of words less than the original number
            result = My.Component.PreTest.MoreWordsOK(Me.Resources, presentation, 2, shapeStateJALRALOR2.ShapeIndex, _
            Me.Resources.GetStringValue("Var_GroupWord"), CInt(Me.Resources.GetStringValue("Var_NumberWordInGroup")))
            ' CInt in the call above converts Var_NumberWordInGroup. A non-numeric resource value
            ' raises InvalidCastException, which becomes pretest_error.
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If


            ' executer les taches de fin
            result = My.Component.PreTest.FinalTasks(Me.Resources)
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU2x8212_pretest_error)
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Replaces result with a new Result and returns ReadyState Ok whenever no exception occurs.
    ''' The score is 0 with the message key of the first failing check, or 100 when all checks pass.
    ''' The checks run in a fixed order, so a moved paragraph reports Html_Response_D even if its
    ''' indent level is also wrong.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim modification As ParagraphModification
        ' Supplies getSlideShowWindowPresentation below.
        Dim cmn As New Tools.Common

        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Assigned before Try, so the caller's reference already holds a fresh Result if an
        ' exception is thrown later.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            ' On teste si le document est pas ouvert en shows
            If Not cmn.getSlideShowWindowPresentation(presentation) Is Nothing Then
                ' A presentation running as a slide show fails at once.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Passes only when window 1 is in Normal view and the outline view command reports
            ' pressed. Boolean And evaluates both sides.
            If Not (presentation.Windows(1).ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal And _
                   My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("ViewOutlineViewPowerPoint")) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Recherche si le texte a été déplacé dans la zone de texte
            modification = CheckParagraphs(presentation, shapeStateJALRALOR2.ShapeIndex)
            ' Order-only change. For example, swapping paragraphs 2 and 3 without editing them
            ' gives ModifOrderCount 2 and ModifTextCount 0, so the result is D.
            If modification.ModifOrderCount > 0 And modification.ModifTextCount = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '-vérifier si le 4e paragraphe est Lvl 2
            If presentation.Slides(2).Shapes(shapeStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs(4, -1).IndentLevel <> 2 Then
                ' Reached when paragraph 4's indent level is not 2.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '-vérifier les niveaux des autres paragraphes
            If presentation.Slides(2).Shapes(shapeStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs(1, -1).IndentLevel <> 1 Or _
            presentation.Slides(2).Shapes(shapeStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs(2, -1).IndentLevel <> 2 Or _
            presentation.Slides(2).Shapes(shapeStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs(3, -1).IndentLevel <> 2 Then
                ' The expected levels are 1, 2 and 2 for paragraphs 1 to 3. Or evaluates all three
                ' comparisons.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'vérifier si le changement du crénage reste
            If modification.ModifTextCount > 0 Or textFrame.TextRange.Words(wordPosition).Font.Kerning <> 11 Then
                ' Fails when any paragraph text was edited, or when the word at wordPosition in
                ' the frame kept from InitComplete no longer has kerning 11.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Full score only when every earlier check passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU2x8212_test_error)
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        Finally
            ' libération des ressources
            modification = Nothing
        End Try
        ' Normal end with a scored result.
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after the test along one of two paths. If the common tasks are not Ok, it may
    ''' close files, restores the application settings and returns that state. Otherwise it restores
    ''' the settings, closes the working and other files, quits a hidden instance and runs the final
    ''' tasks. Finally clears the shared references on every exit, so a later Test needs
    ''' InitComplete and PreTest to fill them again.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' executer les taches communes
            Dim result As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Début de la procédure d'intervention
                ' Instruction Spécifique JALRALOR

                Select Case result.ReadyState
                    ' Only the None state triggers the extra closing of files in the working and
                    ' template folders.
                    Case AssignedUnit.ReadyState.EnuReadyState.None

                        'Certaines fenetres bloquantes on été fermées
                        'Fermer les fichiers exécutés (instruction spécifique)
                        Dim closeResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                        If Not closeResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                            ' Application settings are restored even when closing the files fails.
                            My.Component.TestComplete.RestoreParamApplication(userParameters)
                            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                            Return closeResult
                        End If

                End Select

                'Restaurer les paramètres de powerpoint
                My.Component.TestComplete.RestoreParamApplication(userParameters)

                'Fin de la procédure d'intervention
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Returns the original non-Ok state from CommonTasks, not Ok.
                Return result

            End If

            ' Restorer les paramètres utilisateurs de powerpoint
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            'Fermer le fichier exécuté
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Fermer le fichiers ouverts (instruction spécifique)
            result = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A failure here skips restoring the application settings and the remaining closing
            ' steps.
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            'Restorer les parametres utilisateurs Applicatifs
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' Fermer les Fichiers de l'autres utilisateur
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' Application settings are already restored when this closing step fails.
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            ' Quitter l'application si la presentation a été ouverte dans le background (XL)
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' executer les taches de fin
            result = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            ' Result of the last cleanup step.
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If
        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU2x8212_testcomplete_error)
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        Finally
            ' libération des ressources
            presentation = Nothing
            ' Clears the references so that no reference to the closed presentation's text
            ' remains.
            textFrame = Nothing
            shapeStateJALRALOR1 = Nothing
            shapeStateJALRALOR2 = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function


    ''' <summary>
    ''' Sorts each of the four paragraphs as unchanged, moved or edited. A paragraph whose original
    ''' text now differs from its slot counts as moved if that original text sits in another slot,
    ''' and as edited otherwise. For example, with originals a, b, c, d and live text x, b, c, d,
    ''' paragraph 1 differs and "a" appears nowhere else, so ModifTextCount is 1.
    ''' </summary>
    Private Function CheckParagraphs(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal shapeIndexJALRALOR2 As Integer) As ParagraphModification
        ' Both counters start at 0, so an unchanged slide returns 0 and 0.
        Dim modification As New ParagraphModification()
        Dim paragraph1 As String, paragraph2 As String, paragraph3 As String, paragraph4 As String

        Tracehelp.DebutTrace(Me.GetType.ToString, "CheckParagraphs")
        Try
            ' Carriage returns are removed and the text lowercased, so these values match the form
            ' of the snapshot fields.
            paragraph1 = presentation.Slides(2).Shapes(shapeIndexJALRALOR2).TextFrame.TextRange.Paragraphs(1, -1).Text.Replace(vbCr, String.Empty).ToLower
            paragraph2 = presentation.Slides(2).Shapes(shapeIndexJALRALOR2).TextFrame.TextRange.Paragraphs(2, -1).Text.Replace(vbCr, String.Empty).ToLower
            paragraph3 = presentation.Slides(2).Shapes(shapeIndexJALRALOR2).TextFrame.TextRange.Paragraphs(3, -1).Text.Replace(vbCr, String.Empty).ToLower
            paragraph4 = presentation.Slides(2).Shapes(shapeIndexJALRALOR2).TextFrame.TextRange.Paragraphs(4, -1).Text.Replace(vbCr, String.Empty).ToLower

            ' Overwrites the snapshot fields in place. Removing the carriage returns again on a
            ' later call leaves them unchanged.
            textParagraph1 = textParagraph1.Replace(vbCr, String.Empty)
            textParagraph2 = textParagraph2.Replace(vbCr, String.Empty)
            textParagraph3 = textParagraph3.Replace(vbCr, String.Empty)
            textParagraph4 = textParagraph4.Replace(vbCr, String.Empty)
            ' A slot can add to only one counter, so the two counts together never exceed 4.
            If paragraph1 <> textParagraph1 Then
                If paragraph2 = textParagraph1 Or paragraph3 = textParagraph1 Or paragraph4 = textParagraph1 Then
                    modification.ModifOrderCount += 1
                Else
                    modification.ModifTextCount += 1
                End If
            End If
            If paragraph2 <> textParagraph2 Then
                If paragraph1 = textParagraph2 Or paragraph3 = textParagraph2 Or paragraph4 = textParagraph2 Then
                    modification.ModifOrderCount += 1
                Else
                    modification.ModifTextCount += 1
                End If
            End If
            If paragraph3 <> textParagraph3 Then
                If paragraph1 = textParagraph3 Or paragraph2 = textParagraph3 Or paragraph4 = textParagraph3 Then
                    modification.ModifOrderCount += 1
                Else
                    modification.ModifTextCount += 1
                End If
            End If
            If paragraph4 <> textParagraph4 Then
                If paragraph1 = textParagraph4 Or paragraph2 = textParagraph4 Or paragraph3 = textParagraph4 Then
                    modification.ModifOrderCount += 1
                Else
                    modification.ModifTextCount += 1
                End If
            End If

            Tracehelp.FinTrace(Me.GetType.ToString, "CheckParagraphs", "modification")

            ' Returned by value, so the caller gets its own copy of both counts.
            Return modification

        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "CheckParagraphs")
            Throw
        Catch ex As System.Exception
            ' Any other failure becomes checkparagraphs_error. It then propagates through Test's
            ' handler for WindowsApplicationException unchanged.
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction CheckParagraphs", ex)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU2x8212_checkparagraphs_error)
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "CheckParagraphs")
            Throw newEx
        End Try
    End Function

End Class
