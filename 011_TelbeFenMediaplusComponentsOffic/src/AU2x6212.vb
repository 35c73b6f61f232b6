' Drives one PowerPoint exercise through the plugin life cycle. PreInit checks the environment and
' saves the user's application settings, and Init copies and opens the working presentation.
' InitComplete records the four paragraphs of shape 2 on slide 2, sets the kerning of one word and
' saves the file. PreTest validates the reopened presentation (tags, slide count, paragraph count,
' grouped words), Test grades it, and TestComplete restores settings and closes files. State
' passes between phases only through instance fields, and each phase returns the first non-Ok
' ReadyState, rethrows WindowsApplicationException as is, and wraps any other exception with its
' own enuExceptionNumber code.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tag

''' <exclude /> 
Friend Class AU2x6212
    Inherits AssignedUnitModel

#Region " Members "

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit and passed into Init's SaveParamPresentation and
    ''' FinalTasks. InitComplete adds the paragraph count, PreTest reads that count, and
    ''' TestComplete hands the object back to the restore calls, so every later phase relies on
    ''' PreInit having set it.
    ''' </summary>
    Dim m_userParameters As UserParameters
    ''' <summary>
    ''' These four fields hold the lowercased original texts of paragraphs 1 to 4, captured in
    ''' InitComplete before the file is saved. CheckParagraphs strips carriage returns from them in
    ''' place and compares the learner's current paragraphs against them.
    ''' </summary>
    Dim textParagraph1 As String
    Dim textParagraph2 As String
    Dim textParagraph3 As String
    Dim textParagraph4 As String
    ''' <summary>
    ''' Word-level formatting is reached through this TextFrame2, because the kerning set in
    ''' InitComplete and checked in Test is read and written through its TextRange2 words.
    ''' </summary>
    Private textFrame As Microsoft.Office.Interop.PowerPoint.TextFrame2 = Nothing
    ''' <summary>
    ''' Word index within textFrame that GetTextPosition returns in InitComplete. It stays 0 until
    ''' then, and Test reads the kerning of the word at this index.
    ''' </summary>
    Private wordPosition As Integer = 0
    Private shapeStateJALRALOR1 As ShapeState
    ''' <summary>
    ''' Set by PreTest's TagShapeOk for the tag "JALRALOR2" on slide 2. Its ShapeIndex is how
    ''' PreTest's paragraph count check, Test and CheckParagraphs find the graded shape, instead of
    ''' the fixed index 2.
    ''' </summary>
    Private shapeStateJALRALOR2 As ShapeState
    ''' <summary>
    ''' Working presentation opened in Init. Every later phase reads slides through this field, and
    ''' it is cleared in TestComplete's Finally block.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#End Region

#Region "Declaration des propriétés"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Casts the shared pioPaths field to the derived Paths type. The setter writes the same field,
    ''' so the base class and this property always see one object. DirectCast throws
    ''' InvalidCastException if pioPaths holds any other type.
    ''' </summary>
    Protected Shadows Property Paths As Paths
        Get
            Return DirectCast(pioPaths, Paths)
        End Get
        Set(value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region


#Region "Preinit"
    ''' <summary>
    ''' Appelé avant la copie du fichier de travail, donc avant que l'application 
    ''' soit réellement lancée.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState


        ' Every exit path below, including early returns and both catch blocks, calls FinTrace
        ' with the same method name before leaving.
        Tracehelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Dim isApp As ReadyState
        Dim isDialog As ReadyState


        Try

            'PREINIT

            ' '' Vérification que l'application requise est installée.
            isApp = My.Component.PreInit.isApplicationInstalled(Resources)
            ' The checks run in order, and the first non-Ok ReadyState is returned unchanged. When
            ' the application is missing or a dialog is open, CommonTasks and the parameter save
            ' never run.
            If isApp.ReadyState <> EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return isApp
            End If

            ' '' Vérification qu'aucune boîte de dialogue ne soit ouverte.
            isDialog = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If isDialog.ReadyState <> EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return isDialog
            End If


            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            ' The user's application settings are saved before FinalTasks runs, so they remain in
            ' the field for TestComplete's RestoreParamApplication even if FinalTasks returns a
            ' non-Ok state.
            m_userParameters = My.Component.PreInit.SaveParamApplication(Resources)
            isDialog = My.Component.PreInit.FinalTasks(Resources)
            If isDialog.ReadyState <> EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return isDialog
            End If


        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' The exception is rethrown with a bare Throw, which keeps its original stack trace
            ' and error number. Only other exception types are wrapped below.
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with the class name and the PreInit code, logged
            ' through Trace.TraceError, and then thrown to the caller.
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x6212_PreInit_Error
            Trace.TraceError("Error : " & exc.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw exc

        End Try
        Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' The base PreInit is reached only after every check returned Ok, and its ReadyState
        ' becomes the result.
        Return MyBase.PreInit()
    End Function

#End Region


#Region "Init"
    ''' <summary>
    ''' Première méthode appelée sur l'application ouverte, au niveau 
    ''' du parcours
    ''' </summary>
    ''' <returns>Retour attendu sous forme de ReadyState</returns>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString, "Init")

        Dim result As ReadyState
        Dim fis As FolderInfos = Nothing
        Dim fi As FileInfos = Nothing

        Try
            'Init
            result = My.Component.Init.CommonTasks(Resources, Paths)
            If result.ReadyState <> EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "Init")
                Return result
            End If

            ' Builds a one-file copy job from SourceFilePath into the folder given by
            ' Paths(Resources), using the source and destination names from resources. The copy
            ' must come before the Open below, which opens the destination name.
            fis = New FolderInfos
            fis.SourceFolder = Paths.SourceFilePath
            fis.DestinationFolder = Paths(Resources)
            fi = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fis.FileInfosList.Add(fi)
            Client.Plugin.Base.Component.FileSystem.FileCopy(fis, False)

            ' Presentations.Open is called with ReadOnly false, Untitled false and WithWindow
            ' true, so the copied file opens editable in a visible window. The window is maximized
            ' only when Open returned a presentation.
            My.Component.ApplicationManager.Application.Activate()
            ' Ouverture du fichier de travail
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            If Not presentation Is Nothing Then
                'Passage de la fenêtre en plein écran
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Presentation-level settings are added to the same m_userParameters object that
            ' TestComplete later passes to RestoreParamPresentation.
            My.Component.Init.SaveParamPresentation(m_userParameters)
            My.Component.Init.FinalTasks(Resources, Paths, m_userParameters)
        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x6212_Init_Error
            Trace.TraceError("Error : " & exc.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw exc

        Finally
            ' Finally runs on every exit path, including the early return and both throws, so the
            ' copy job references are always dropped.
            fis = Nothing
            fi = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region


#Region "InitComplete"
    ''' <summary>
    ''' Deuxième méthode appelée sur l'application ouverte, au niveau 
    ''' du parcours (l'application ne doit être lancée que sur la seconde 
    ''' itération).
    ''' Permet de rentrer dans le code de l'application (par exemple de partir 
    ''' d'un PresentationOpen dans Powerpoint).
    ''' </summary>
    ''' <returns>Retour attendu sous forme de ReadyState</returns>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Its GetTextPosition locates the word whose kerning is set below. The helper is released
        ' in Finally.
        Dim common As New Tools.Common()
        Tracehelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Dim result As ReadyState

        Try
            My.Component.InitComplete.CommonTasks(presentation)
            ' Passage en mode Normal
            My.Component.ApplicationManager.Application.ActiveWindow.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal
            ' Tag container
            My.Component.InitComplete.TagShapes(presentation, 2, False)
            ' Déselection de tous les objets sélectionnés
            My.Component.ApplicationManager.Application.ActiveWindow.Selection.Unselect()

            ' The originals come from the freshly copied file, before the learner has touched it,
            ' and are lowercased so that later comparisons ignore case. Any carriage return they
            ' keep is removed in CheckParagraphs.
            textParagraph1 = presentation.Slides.Item(2).Shapes.Item(2).TextFrame.TextRange.Paragraphs(1).Text.ToLower()
            textParagraph2 = presentation.Slides.Item(2).Shapes.Item(2).TextFrame.TextRange.Paragraphs(2).Text.ToLower()
            textParagraph3 = presentation.Slides.Item(2).Shapes.Item(2).TextFrame.TextRange.Paragraphs(3).Text.ToLower()
            textParagraph4 = presentation.Slides.Item(2).Shapes.Item(2).TextFrame.TextRange.Paragraphs(4).Text.ToLower()

            ' Drops the last character of paragraph 3, so "abc" followed by vbCr becomes "abc". An
            ' empty paragraph 3 makes Length - 1 equal -1, so Substring throws and the error
            ' surfaces as AU2x6212_InitComplete_Error.
            textParagraph3 = textParagraph3.Substring(0, textParagraph3.Length - 1)

            ' Held until TestComplete. It always points at shape 2 of slide 2, while the
            ' checks in Test and PreTest look the shape up by shapeStateJALRALOR2.ShapeIndex.
            textFrame = presentation.Slides(2).Shapes(2).TextFrame2
            ' GetTextPosition searches the frame for the lowercased paragraph 4 text, and its
            ' result is used as the word index. That word gets kerning 11, and Test gives
            ' Html_Response_E if the value is no longer 11.
            wordPosition = common.GetTextPosition(textFrame.TextRange, textParagraph4, 1)

            textFrame.TextRange.Words(wordPosition).Font.Kerning = 11

            ' Stores the current paragraph count of the shape, for example 4, so that PreTest's
            ' IsNumberparagraphOK can compare it with the learner's shape. The FileSave command
            ' that follows writes the kerning change into the working file before FinalTasks runs.
            m_userParameters.NumberParagraph = presentation.Slides.Item(2).Shapes.Item(2).TextFrame.TextRange.Paragraphs().Count

            ' Enregistrement du fichier
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")


            result = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If result.ReadyState <> EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return result
            End If
        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x6212_InitComplete_Error
            Trace.TraceError("Error : " & exc.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw exc

        Finally
            common = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region


#Region "PreTest"


    ''' <summary>
    ''' Préparation du test.
    ''' Appelé juste avant que le fichier ne soit sauvegardé puis fermé. Utilisé 
    ''' par exemple pour désactiver une fonctionnalité dans un produit qui 
    ''' empêcherait le formateur de faire du code ou bien réactiver une 
    ''' fonctionnalité.
    ''' </summary> 
    ''' <returns>Retour attendu sous forme de ReadyState</returns>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString, "PreTest")

        'Initialisation des variables

        Dim result As ReadyState

        Try
            'PreTest 

            result = My.Component.PreTest.CommonTasks(Resources)
            ' As in the other phases, each check returns its own non-Ok state at once. The first
            ' failure also decides which message the learner gets from PreTest.
            If result.ReadyState <> EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

            My.Component.ApplicationManager.Activate(False)

            ' Every check after this one reads the presentation field. GetPresentation and
            ' IsPresentationActive must therefore succeed before the tag, slide and paragraph
            ' checks run.
            result = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If result.ReadyState <> EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If result.ReadyState <> EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

            ' Vérification du Tag (container)
            result = My.Component.PreTest.TagOk(Resources, presentation)
            If result.ReadyState <> EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

            ' Vérification du nombre de diapositives
            result = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If result.ReadyState <> EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

            ' Test and the paragraph count check below read shapeStateJALRALOR2.ShapeIndex
            ' after this call, so this check must stay ahead of them.
            result = My.Component.PreTest.TagShapeOk(Resources, presentation, 2, "JALRALOR2", shapeStateJALRALOR2, False)
            If result.ReadyState <> EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

            ' The tagged shape must still have the paragraph count stored in InitComplete. Test
            ' and CheckParagraphs read paragraphs 1 to 4 by position, and this check runs before
            ' them.
            result = My.Component.PreTest.IsNumberparagraphOK(Resources, presentation, 2, shapeStateJALRALOR2.ShapeIndex, m_userParameters.NumberParagraph)
            If result.ReadyState <> EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

            ' Verification des mot groupés dans paragraphe "avec la touche"
            result = My.Component.PreTest.MoreWordsOK(Resources, presentation, 2, 2, Resources.GetStringValue("Var_GroupWord"), CInt(Resources.GetStringValue("Var_NumberWordInGroup")))
            ' CInt throws on a non-numeric Var_NumberWordInGroup, which surfaces as
            ' AU2x6212_PreTest_Error. This check addresses slide 2 and shape 2 by fixed index, not
            ' by the tagged index.
            If result.ReadyState <> EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

            ' Taches finales
            result = My.Component.PreTest.FinalTasks(Resources)
            If result.ReadyState <> EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If
        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x6212_PreTest_Error
            Trace.TraceError("Error : " & exc.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw exc

        End Try
        Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()

    End Function
#End Region


#Region "Test"

    ''' <summary>
    ''' Result of CheckParagraphs. ModifOrderCount counts positions whose original text now sits at
    ''' another position, and ModifTextCount counts changed positions whose original text appears at
    ''' none of the other positions.
    ''' </summary>
    Private Structure ParagraphModification
        Public ModifOrderCount As Integer
        Public ModifTextCount As Integer
    End Structure

    ''' <summary>
    ''' Fonction effectuant la correction de l'exercice.
    ''' </summary>
    ''' <returns>
    ''' EnuReadyState.Success
    ''' EnuReadyState.Failure
    ''' EnuReadyState.Retry
    ''' </returns>
    '''
    ''' <param name="result">
    ''' result.Score de 0 à 100 sera affiché dans le RBS en noir sous Bravo 
    '''	dans le fichier testresult.xsl ; 
    ''' result.Message sera affiché dans le RBS sous le score
    ''' </param>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim common = New Tools.Common()
        Tracehelp.DebutTrace(Me.GetType().ToString, "Test")

        ' Result is replaced with a fresh object first, so the caller never sees a previous score
        ' or message. Every graded outcome returns ReadyState Ok, and the verdict lives only in
        ' Score (0 or 100) and Message.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        Dim paragraphModif As ParagraphModification

        ' The checks run in a fixed order, and the first failure decides the message. A slideshow
        ' or wrong view gives A, reordered but unedited paragraphs give D, and a wrong indent on
        ' paragraph 4 gives B. Wrong indents on paragraphs 1 to 3 give C, and edited text or lost
        ' kerning gives E.
        Try
            'Test 
            If Not common.getSlideShowWindowPresentation(presentation) Is Nothing Then ' Test si la fenêtre est en mode diaporama
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New ReadyState(EnuReadyState.Ok)
            End If

            ' Passes only when the first window is in normal view and the outline view command
            ' reports pressed. If either condition is missing, the result is Html_Response_A.
            If Not (presentation.Windows(1).ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal And My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("ViewOutlineViewPowerPoint")) Then
                ' vrification du mode d'affichage
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New ReadyState(EnuReadyState.Ok)
            End If
            ' Uses the tagged shape index found by PreTest's TagShapeOk.
            paragraphModif = CheckParagraphs(presentation, shapeStateJALRALOR2.ShapeIndex)
            ' Swapping paragraphs 1 and 2 gives ModifOrderCount 2 and ModifTextCount 0, which
            ' yields D. If any text was also edited, D is skipped and the later checks decide,
            ' ending in E unless an indent check fails first.
            If paragraphModif.ModifOrderCount > 0 And paragraphModif.ModifTextCount = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New ReadyState(EnuReadyState.Ok)
            End If

            ' The expected levels are 1 for paragraph 1 and 2 for paragraphs 2 to 4. Paragraph 4
            ' is checked alone first, so its failure reports B rather than C.
            If presentation.Slides.Item(2).Shapes.Item(shapeStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs(4).IndentLevel <> 2 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New ReadyState(EnuReadyState.Ok)
            End If

            If presentation.Slides.Item(2).Shapes.Item(shapeStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs(1).IndentLevel <> 1 Or
                presentation.Slides.Item(2).Shapes.Item(shapeStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs(2).IndentLevel <> 2 Or
                presentation.Slides.Item(2).Shapes.Item(shapeStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs(3).IndentLevel <> 2 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New ReadyState(EnuReadyState.Ok)
            End If


            ' Reached only when the order and indents are correct. Any text change, even alongside
            ' a reordering, or a kerning other than 11 on the stored word, gives E.
            If paragraphModif.ModifTextCount > 0 Or textFrame.TextRange.Words(wordPosition).Font.Kerning <> 11 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")
                Return New ReadyState(EnuReadyState.Ok)
            Else
                ' Full score is reached only after every previous check has passed.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If
        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x6212_Test_Error
            Trace.TraceError("Error : " & exc.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw exc

        Finally
            paragraphModif = Nothing

        End Try
        Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New ReadyState(EnuReadyState.Ok)


    End Function


    ''' <summary>
    ''' For each of the four positions, a current paragraph that differs from the original at that
    ''' position is counted as an order change when the original text is found at one of the other
    ''' three current positions. Otherwise it is counted as a text change, and matching positions
    ''' add nothing.
    ''' </summary>
    Private Function CheckParagraphs(presentation As Microsoft.Office.Interop.PowerPoint.Presentation, shapeIndexJALRALOR2 As Integer) As ParagraphModification
        Dim modification As New ParagraphModification

        Tracehelp.DebutTrace(Me.GetType().ToString, "CheckParagraphs")

        Try
            ' The current paragraphs are stripped of carriage returns and lowercased, so they
            ' compare on the same terms as the originals lowercased in InitComplete.
            Dim paragraphCurrent1 As String = presentation.Slides.Item(2).Shapes.Item(shapeIndexJALRALOR2).TextFrame.TextRange.Paragraphs(1).Text.Replace(vbCr, String.Empty).ToLower()
            Dim paragraphCurrent2 As String = presentation.Slides.Item(2).Shapes.Item(shapeIndexJALRALOR2).TextFrame.TextRange.Paragraphs(2).Text.Replace(vbCr, String.Empty).ToLower()
            Dim paragraphCurrent3 As String = presentation.Slides.Item(2).Shapes.Item(shapeIndexJALRALOR2).TextFrame.TextRange.Paragraphs(3).Text.Replace(vbCr, String.Empty).ToLower()
            Dim paragraphCurrent4 As String = presentation.Slides.Item(2).Shapes.Item(shapeIndexJALRALOR2).TextFrame.TextRange.Paragraphs(4).Text.Replace(vbCr, String.Empty).ToLower()
            ' Replace changes the stored originals in place, and repeating it has no further
            ' effect, so every Test run compares against the same values.
            textParagraph1 = textParagraph1.Replace(vbCr, String.Empty)
            textParagraph2 = textParagraph2.Replace(vbCr, String.Empty)
            textParagraph3 = textParagraph3.Replace(vbCr, String.Empty)
            textParagraph4 = textParagraph4.Replace(vbCr, String.Empty)

            ' With originals a, b, c, d and current b, a, c, d, position 1 holds b but a is found
            ' at position 2, so the order count rises. Position 2 does the same, giving order 2
            ' and text 0. If paragraph 1 were edited to x instead, a would appear nowhere and the
            ' text count would rise.
            If paragraphCurrent1 <> textParagraph1 Then
                If paragraphCurrent2 = textParagraph1 Or paragraphCurrent3 = textParagraph1 Or paragraphCurrent4 = textParagraph1 Then
                    modification.ModifOrderCount += 1
                Else
                    modification.ModifTextCount += 1
                End If
            End If

            If paragraphCurrent2 <> textParagraph2 Then
                If paragraphCurrent1 = textParagraph2 Or paragraphCurrent3 = textParagraph2 Or paragraphCurrent4 = textParagraph2 Then
                    modification.ModifOrderCount += 1
                Else
                    modification.ModifTextCount += 1
                End If
            End If

            If paragraphCurrent3 <> textParagraph3 Then
                If paragraphCurrent1 = textParagraph3 Or paragraphCurrent2 = textParagraph3 Or paragraphCurrent4 = textParagraph3 Then
                    modification.ModifOrderCount += 1
                Else
                    modification.ModifTextCount += 1
                End If
            End If

            If paragraphCurrent4 <> textParagraph4 Then
                If paragraphCurrent1 = textParagraph4 Or paragraphCurrent2 = textParagraph4 Or paragraphCurrent3 = textParagraph4 Then
                    modification.ModifOrderCount += 1
                Else
                    modification.ModifTextCount += 1
                End If
            End If

            Tracehelp.FinTrace(Me.GetType().ToString, "CheckParagraphs", "modification")
            Return modification

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString, "CheckParagraphs")
            Throw

        Catch ex As Exception
            ' The wrapped exception carries the CheckParagraphs code. Test's catch then rethrows
            ' it unchanged, because it is a WindowsApplicationException.
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckParagraphs", ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x6212_CheckParagraphs_Error
            Trace.TraceError("Error : " & exc.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "CheckParagraphs")
            Throw exc

        End Try
    End Function

#End Region


#Region "TestComplete"
    ''' <summary>
    ''' Fonction appelée si et seulement si le test a réussi.
    ''' Permet de finaliser l'exercice.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Dim result As ReadyState

        Try
            'TestComplete

            result = My.Component.TestComplete.CommonTasks(Resources)
            ' A non-Ok result from CommonTasks ends the phase. When the result is None, the
            ' remaining files in the exercise and template folders are closed first, and
            ' application parameters are restored on both early paths before returning.
            If result.ReadyState <> EnuReadyState.Ok Then
                If result.ReadyState = EnuReadyState.None Then ' Il reste des fichiers
                    Dim closeResult As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeResult.ReadyState <> EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(m_userParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return closeResult
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(m_userParameters)
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return result
            End If

            ' On the normal path, presentation settings are restored before the working file is
            ' closed, and then the other open files are closed.
            My.Component.TestComplete.RestoreParamPresentation(m_userParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            result = My.Component.TestComplete.CloseOtherFiles(Resources)
            If result.ReadyState <> EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return result
            End If

            ' Application settings are restored after the files close, and before the folder
            ' cleanup and the application quit.
            My.Component.TestComplete.RestoreParamApplication(m_userParameters)
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If result.ReadyState <> EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return result
            End If

            ' Runs only when every close step above returned Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            result = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If result.ReadyState <> EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return result
            End If
        Catch ex As WindowsApplicationException
            ' Si l'exception a deja ete prise en charge 
            ' par un bloc catch interne on la relance telle quelle
            Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x6212_TestComplete_Error
            Trace.TraceError("Error : " & exc.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw exc

        Finally
            ' Liberation des composants
            presentation = Nothing
            ' The Finally block also runs on the early returns above, so these references are
            ' dropped whenever TestComplete exits, whatever the outcome.
            textFrame = Nothing
            shapeStateJALRALOR1 = Nothing
            shapeStateJALRALOR2 = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' The base TestComplete is reached only after FinalTasks returned Ok.
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Exception Errors Number"
    ''' <summary>
    ''' Only the first member has an explicit value. Each following member is one greater than the
    ''' one before it, so AU2x6212_CheckParagraphs_Error is six above AU2x6212_PreInit_Error, and
    ''' the order of the members fixes every code.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6212_PreInit_Error = 22492619
        AU2x6212_Init_Error
        AU2x6212_InitComplete_Error
        AU2x6212_PreTest_Error
        AU2x6212_Test_Error
        AU2x6212_TestComplete_Error
        AU2x6212_CheckParagraphs_Error
    End Enum

#End Region

End Class
