' Grades one formatting exercise in a PowerPoint presentation through the lifecycle inherited from
' AssignedUnitModel. PreInit checks the environment and saves application settings, and Init
' copies the exercise file and opens the copy. InitComplete tags slides 3 to 5 and the slide
' master, records paragraph counts, applies kerning 11 to "1960" on slide 3 and saves. PreTest
' validates structure and locates the target words, Test scores the word formatting 0 or 100, and
' TestComplete restores settings and closes files. The phases share state through the fields and
' must run in that order, with each phase wrapping unexpected exceptions under its own
' enuExceptionNumber value.
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Interop.PowerPoint
Imports TelbeFen.Common.Exceptions
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Friend Class AU2x8211
    Inherits AssignedUnitModel

#Region "Declarations"
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then passed to Init's SaveParamPresentation and
    ''' FinalTasks and to the restore calls in TestComplete, so PreInit must run before any of
    ''' those.
    ''' </summary>
    Private userParameters As UserParameters
    ''' <summary>
    ''' Shape states for the JALRALOR2 shape on slides 3, 4 and 5, handed to TagShapeOk in PreTest.
    ''' Their ShapeIndex is read afterwards by IsNumberparagraphOK and by Test, so PreTest must
    ''' precede Test.
    ''' </summary>
    Private shapeStateJALRALOR2_3, shapeStateJALRALOR2_4, shapeStateJALRALOR2_5 As Tools.Tag.ShapeState
    ''' <summary>
    ''' Word indexes of the target word on slides 3, 4 and 5, set through IsWordOK in PreTest. Test
    ''' uses them as word positions inside paragraph 3; wordPos3 locates "1927", not "1960".
    ''' </summary>
    Private wordPos1, wordPos2, wordPos3 As Integer
    ''' <summary>
    ''' Paragraph counts of shape 2 on each slide, taken in InitComplete before the user edits
    ''' anything and compared again in PreTest by IsNumberparagraphOK.
    ''' </summary>
    Private numberParagraph3, numberParagraph4, numberParagraph5 As Integer
    ''' <summary>
    ''' Count returned by TagDesignSM when tagging the slide master; IsSlideMasterOK receives it as
    ''' the reference value.
    ''' </summary>
    Private shapeCount As Integer = 0
    ''' <summary>
    ''' Value returned by TagSlideMasterLayout for the layout used by slide 3, passed to
    ''' IsSlideMasterOK as a reference.
    ''' </summary>
    Private shapeLayout As Integer = 0
    ''' <summary>
    ''' Helpers used by InitComplete; TestComplete sets both to Nothing in its Finally block, so a
    ''' later InitComplete on the same instance would find them empty.
    ''' </summary>
    Private common As New Tools.Common
    Private tag As New Tools.Tag
    ''' <summary>
    ''' Starts as Nothing; the same field is given to IsSlideMasterOK and then to CheckMask in
    ''' PreTest, and it is cleared in TestComplete.
    ''' </summary>
    Private customLayout As CustomLayout = Nothing
    ''' <summary>
    ''' Set by openFile in Init and handed to GetPresentation in PreTest; InitComplete, PreTest and
    ''' Test all read it, and TestComplete releases it.
    ''' </summary>
    Private presentation As Presentation = Nothing
#End Region

#Region "ENUM"

    ''' <summary>
    ''' One error number per phase and helper, assigned to ErrorNumber of the wrapping exception so
    ''' a caller can tell which stage failed. An already wrapped WindowsApplicationException is
    ''' rethrown unchanged and keeps its first number.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x8211_preinit_error = 74531636
        AU2x8211_init_error = 74531637
        AU2x8211_initcomplete_error = 74531638
        AU2x8211_pretest_error = 74531639
        AU2x8211_test_error = 74531640
        AU2x8211_testcomplete_error = 74531641
        AU2x8211_comparetextformat_error = 74531642
        AU2x8211_checkmask_error = 74531643
    End Enum

#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Wraps the inherited pioPaths. The indexed form Paths(Resources) is both the destination
    ''' folder for the copied file in Init and one of the folders checked in TestComplete.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Methods"

    ''' <summary>
    ''' Runs three checks, each returning its non-Ok state at once: application installed, no
    ''' leftover dialog, and FinalTasks. CommonTasks and SaveParamApplication run between them
    ''' without a result check, and MyBase.PreInit is returned only when every check passed.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            Dim result As Base.AssignedUnit.ReadyState
            'Verification si une application tourne en arriere plan qui pourrait empecher l'application du lancement de satellite de se lancer 
            result = My.Component.PreInit.isApplicationInstalled(Resources)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return result
            End If

            'Verification s'il ne reste pas une boite de dialogue ouverte par Satellite
            result = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return result
            End If

            'Supression des fichiers et dossiers se trouvant deja dans l'Application Place et sauvegarde des paramètres
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            'Sauvegarde des parametres modifiables de PowerPoint
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            ' FinalTasks runs after the settings have been saved, so userParameters is filled even
            ' when this step reports a non-Ok state.
            result = My.Component.PreInit.FinalTasks(Resources)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return result
            End If
        Catch oMyException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch oEx As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, oEx)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8211_preinit_error
            Trace.TraceError("Error : " + newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw newEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Stops before copying anything if CommonTasks is not Ok. It then copies File_SourceName_1
    ''' from the source folder into Paths(Resources) under the name File_DestinationName_1,
    ''' activates the application and opens that copy into the presentation field.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim originFiles As Base.Component.FileInfos
        Try
            Dim result As Base.AssignedUnit.ReadyState
            result = My.Component.Init.CommonTasks(Resources, Paths)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                Return result
            End If

            'Copie des fichiers nécessaires au dossier de l'AP
            Dim originFolder As New Base.Component.FolderInfos

            originFolder.SourceFolder = Paths.SourceFilePath
            ' The copy goes to the same folder that TestComplete later passes to
            ' CloseAllFilesInJalralorFolders.
            originFolder.DestinationFolder = Paths(Resources)

            originFiles = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            originFolder.FileInfosList.Add(originFiles)
            Base.Component.FileSystem.FileCopy(originFolder, False)

            'Lancement de l'application
            My.Component.ApplicationManager.Application.Activate()

            'Ouverture du fichier
            presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)
            ' The window is maximized only when openFile returned a presentation; otherwise Init
            ' carries on with the field still Nothing.
            If Not presentation Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized

            'Sauvegarde parametres presentation modifiables
            My.Component.Init.SaveParamPresentation(userParameters)

            ' The result of FinalTasks is not inspected, so Init returns MyBase.Init whenever no
            ' exception is raised.
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)
        Catch oMyException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch oEx As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, oEx)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8211_init_error
            Trace.TraceError("Error : " + newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw newEx
        Finally
            ' Runs on every exit path, including the wrapped-exception paths.
            originFiles = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Records the reference state from the freshly opened file: shows slide 3 in normal view, tags
    ''' shapes on slides 3 to 5, tags the master and slide 3's layout, applies kerning, counts
    ''' paragraphs, then saves with FileSave. Saving puts the tags and the kerning into the working
    ''' file before the user starts editing.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        Dim textFrame2 As TextFrame2 = Nothing
        Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            My.Component.InitComplete.CommonTasks(presentation)
            ' Slide 3 is the slide brought into view in normal view.
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 3, True)
            'Balisage objets présents sur diapositives 3, 4 et 5
            My.Component.InitComplete.TagShapes(presentation, 3, False)
            My.Component.InitComplete.TagShapes(presentation, 4, False)
            My.Component.InitComplete.TagShapes(presentation, 5, False)

            'Balisage dans le masque de diapos, boites de textes présentent dans l'espace réservé
            shapeCount = tag.TagDesignSM(presentation, 0)

            'Balisage layout utilisé pour la diapositive 3
            shapeLayout = tag.TagSlideMasterLayout(common.GetMasterCustomLayout(presentation.Slides(3).CustomLayout.Name, presentation, 1))

            'Applique un crénage de 11 au mot "1960" présent sur la diapositive 3
            textFrame2 = My.Component.ApplicationManager.Application.ActivePresentation.Slides(3).Shapes(2).TextFrame2
            ' Word index of the first occurrence of "1960" in shape 2 of slide 3; for example, if
            ' "1960" is the fifth word, Position is 5 and that word receives the kerning.
            Dim Position As Integer = common.GetTextPosition(textFrame2.TextRange, "1960", 1)
            ' Kerning 11 is exactly what Test demands of the slide 3 word, so the reference word
            ' already carries that value when the user starts.
            textFrame2.TextRange.Words(Position, -1).Font.Kerning = 11

            ' Récupère le nombre de paragraphe pour chaque diapositives
            numberParagraph3 = presentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs.Count
            ' Slides 4 and 5 are counted the same way from shape 2; PreTest later checks these
            ' counts against the shapes found by ShapeIndex.
            numberParagraph4 = presentation.Slides(4).Shapes(2).TextFrame.TextRange.Paragraphs.Count
            numberParagraph5 = presentation.Slides(5).Shapes(2).TextFrame.TextRange.Paragraphs.Count

            'Sauvegarde
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' A non-Ok state from FinalTasks is returned as is, after the file has already been
            ' saved.
            Dim result As Base.AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return result
            End If

        Catch oMyException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch oEx As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, oEx)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8211_initcomplete_error
            Trace.TraceError("Error : " + newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw newEx
        Finally
            ' The local TextFrame2 reference is dropped on every exit, including after exceptions.
            textFrame2 = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs a chain of checks and returns the first non-Ok state. Order matters: TagShapeOk
    ''' provides the ShapeIndex values used by IsNumberparagraphOK, IsWordOK provides the word
    ''' positions used by Test, and IsSlideMasterOK runs before CheckMask on the same customLayout
    ''' field.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim result As Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            result = My.Component.PreTest.CommonTasks(Resources)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Verifie si l'application est activée
            My.Component.ApplicationManager.Activate(False)

            'Verifie si le document PowerPoint a été enregistré et que la presentation est ouverte
            result = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            ' A missing, unsaved or closed working file stops PreTest here, before any slide
            ' content is read.
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Verifie si la presentation est bien active
            result = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Verifie si la presentation a le format pptx /ppt
            result = My.Component.PreTest.TagOk(Resources, presentation)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Verifie si le nombre de diapositives correspond au nombre attendu
            result = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            ' The presentation must still contain exactly the 5 slides this unit expects; later
            ' checks index slides 3 to 5 directly.
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Verifie que l'objet tagué sur la diapositive 3 porte l'identifiant JALRALOR2
            result = My.Component.PreTest.TagShapeOk(Resources, presentation, 3, "JALRALOR2", shapeStateJALRALOR2_3, False)
            ' Each slide's tagged shape must still be found; the state field filled here is what
            ' later locates the shape.
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Verifie que l'objet tagué sur la diapositive 4 porte l'identifiant JALRALOR2
            result = My.Component.PreTest.TagShapeOk(Resources, presentation, 4, "JALRALOR2", shapeStateJALRALOR2_4, False)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Verifie que l'objet tagué sur la diapositive 5 porte l'identifiant JALRALOR2
            result = My.Component.PreTest.TagShapeOk(Resources, presentation, 5, "JALRALOR2", shapeStateJALRALOR2_5, False)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Vérifie si le nombre de paragraphes est le bon
            result = My.Component.PreTest.IsNumberparagraphOK(Resources, presentation, 3, shapeStateJALRALOR2_3.ShapeIndex, numberParagraph3)
            ' Compares against the counts recorded in InitComplete, so adding or deleting a
            ' paragraph in the tagged shape stops PreTest.
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Vérifie si le nombre de paragraphes est le bon
            result = My.Component.PreTest.IsNumberparagraphOK(Resources, presentation, 4, shapeStateJALRALOR2_4.ShapeIndex, numberParagraph4)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Vérifie si le nombre de paragraphes est le bon
            result = My.Component.PreTest.IsNumberparagraphOK(Resources, presentation, 5, shapeStateJALRALOR2_5.ShapeIndex, numberParagraph5)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Vérifie le mot "1960" sur la diapositive 3
            result = My.Component.PreTest.IsWordOK(Resources, presentation, 3, 2, 3, "1960", wordPos1)
            ' wordPos1 obtained here is used by Test as a word index inside paragraph 3 of the
            ' slide 3 shape.
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Vérifie le mot "1960" sur la diapositive 4
            result = My.Component.PreTest.IsWordOK(Resources, presentation, 4, 2, 3, "1960", wordPos2)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Vérifie le mot "1927" sur la diapositive 5
            result = My.Component.PreTest.IsWordOK(Resources, presentation, 5, 2, 3, "1927", wordPos3)
            ' Slide 5 looks for "1927", so its word differs in text from slides 3 and 4; Test
            ' compares only formatting.
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Vérifie si le masque de diapositives a bien été modifié.
            result = My.Component.PreTest.IsSlideMasterOK(Resources, presentation, shapeCount, 3, 5, customLayout, shapeLayout)
            ' Receives the master shape count and layout tag recorded in InitComplete as
            ' references.
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            ' Runs only after IsSlideMasterOK has passed and uses the same customLayout field it
            ' was given.
            result = CheckMask(Resources, presentation, customLayout)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Sauvegarde
            result = My.Component.PreTest.FinalTasks(Resources)
            ' Only when this last step is Ok does PreTest fall through to MyBase.PreTest.
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If
        Catch oMyException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch oEx As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, oEx)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8211_pretest_error
            Trace.TraceError("Error : " + newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw newEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Scores 100 only if three checks pass in turn; the first failing check sets Score 0 and its
    ''' own message, and ends the method. A failed exercise still returns an Ok ReadyState, because
    ''' it is a grading result and not an error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")
        ' The ByRef result is replaced, so anything the caller passed in is discarded.
        result = New Interfaces.AssignedUnit.Result

        Dim textFrame3, textFrame4, textFrame5 As TextFrame2
        Try
            ' ShapeIndex comes from TagShapeOk in PreTest; without PreTest this index is not set.
            textFrame3 = presentation.Slides(3).Shapes(shapeStateJALRALOR2_3.ShapeIndex).TextFrame2
            'Vérifie si le mot du 3ème paragraphe sur la diapositive 3 a la police Comic Sans MS, taille 20pt, non gras, non italique, sans ombre, non souligné et un crénage de 11.
            If textFrame3.TextRange.Paragraphs(3, -1).Words(wordPos1, -1).Font.Name <> "Comic Sans MS" _
              Or textFrame3.TextRange.Paragraphs(3, -1).Words(wordPos1, -1).Font.Size <> 20 _
              Or textFrame3.TextRange.Paragraphs(3, -1).Words(wordPos1, -1).Font.Bold <> Microsoft.Office.Core.MsoTriState.msoFalse _
              Or textFrame3.TextRange.Paragraphs(3, -1).Words(wordPos1, -1).Font.Italic <> Microsoft.Office.Core.MsoTriState.msoFalse _
              Or textFrame3.TextRange.Paragraphs(3, -1).Words(wordPos1, -1).Font.Shadow.Visible <> Microsoft.Office.Core.MsoTriState.msoFalse _
              Or textFrame3.TextRange.Paragraphs(3, -1).Words(wordPos1, -1).Font.UnderlineStyle <> 0 _
              Or textFrame3.TextRange.Paragraphs(3, -1).Words(wordPos1, -1).Font.Kerning <> 11 Then

                ' Or evaluates every operand, so all seven COM reads run. Example: a Comic Sans MS
                ' 20pt word that is bold reports msoTrue, which differs from msoFalse and gives
                ' Html_Response_A. A word partly bold reports a mixed state, which also fails.
                ' UnderlineStyle 0 is the Office no-underline value.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Slide 4 is compared to slide 3's word, not to fixed values. Because slide 3 has just
            ' passed the fixed checks, this also requires the same fill colour, which the fixed
            ' check did not test.
            textFrame4 = presentation.Slides(4).Shapes(shapeStateJALRALOR2_4.ShapeIndex).TextFrame2
            'Vérifie si le mot du 3ème paragraphe sur la diapositive 4 est mis en forme à l'identique de celui de la diapositive 3.
            If Not CompareTextFormat(textFrame3, textFrame4, 3, 3, wordPos1, wordPos2) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")

                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Same comparison for slide 5, using wordPos3, which points at "1927".
            textFrame5 = presentation.Slides(5).Shapes(shapeStateJALRALOR2_5.ShapeIndex).TextFrame2
            'Vérifie si le mot du 3ème paragraphe sur la diapositive 5 est mis en forme à l'identique de celui de la diapositive 3.
            If Not CompareTextFormat(textFrame3, textFrame5, 3, 3, wordPos1, wordPos3) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")

                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all three checks passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch oMyException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch oEx As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, oEx)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8211_test_error
            Trace.TraceError("Error : " + newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        Finally
            ' Runs on every exit path, including the early returns with score 0.
            textFrame3 = Nothing
            textFrame4 = Nothing
            textFrame5 = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' If CommonTasks is not Ok, it restores application settings and returns. Otherwise it
    ''' restores presentation settings, closes the working file and other files, restores
    ''' application settings, checks the folders, quits a hidden instance and runs FinalTasks. The
    ''' Finally block releases the shared fields on every path.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            Dim result As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Only Fail closes the files in the Jalralor folders. Any other non-Ok state
                ' returns after restoring only the application settings.
                If result.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Checks both the destination folder from Init and the template folder; a
                    ' non-Ok answer replaces the original state as the returned value.
                    Dim fermetureManageableFiles As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If fermetureManageableFiles.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return fermetureManageableFiles
                    End If
                End If
                ' Reached for every non-Ok CommonTasks state, so application settings are restored
                ' before returning.
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return result
            End If

            ' Presentation-level settings are restored before CloseWorkingFile closes working file
            ' 1.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' If other files cannot be closed, the method returns here, before
            ' RestoreParamApplication on the next line runs.
            result = My.Component.TestComplete.CloseOtherFiles(Resources)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return result
            End If

            ' Application settings are restored before the folder check, so they are back even if
            ' that check returns non-Ok.
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            'Utilisateur a-t-il fermé les fichiers manipulés par satellite 
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return result
            End If

            'Dans le cas d'un traitement non visible, Satellite PowerPoint étant lancé, il est nécessaire de le fermer
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' FinalTasks is the last step; only when it is Ok does the method return
            ' MyBase.TestComplete.
            result = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return result
            End If

        Catch oMyException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch oEx As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, oEx)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8211_testcomplete_error
            Trace.TraceError("Error : " + newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw newEx
        Finally
            ' Runs for early returns too, so after TestComplete this instance holds no
            ' presentation, shape states, layout or helper objects.
            presentation = Nothing
            shapeStateJALRALOR2_3 = Nothing
            shapeStateJALRALOR2_4 = Nothing
            shapeStateJALRALOR2_5 = Nothing
            common = Nothing
            tag = Nothing
            customLayout = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

#Region "private functions"

    ''' <summary>
    ''' Returns True only when the word at wordPos1 of paragraph numParagraph1 in the first frame
    ''' and the word at wordPos2 of paragraph numParagraph2 in the second frame match on eight font
    ''' properties. These are name, size, bold, italic, shadow visibility, underline style, fill RGB
    ''' and kerning. Example: both words in Comic Sans MS 20pt but coloured 255 and 0 give False.
    ''' </summary>
    Private Function CompareTextFormat(ByVal textFrame1 As TextFrame2, ByVal textFrame2 As TextFrame2, ByVal numParagraph1 As Integer, ByVal numParagraph2 As Integer, ByVal wordPos1 As Integer, ByVal wordPos2 As Integer) As Boolean
        Tracehelp.DebutTrace(Me.GetType.ToString(), "CompareTextFormat")
        Try
            'Vérifie si les deux mots ont la même mise en forme (police, taille, gras, italique, ombre, soulignement, couleur et crénage).
            If (textFrame1.TextRange.Paragraphs(numParagraph1, -1).Words(wordPos1, -1).Font.Name <> textFrame2.TextRange.Paragraphs(numParagraph2, -1).Words(wordPos2, -1).Font.Name) _
                  Or (textFrame1.TextRange.Paragraphs(numParagraph1, -1).Words(wordPos1, -1).Font.Size <> textFrame2.TextRange.Paragraphs(numParagraph2, -1).Words(wordPos2, -1).Font.Size) _
                  Or (textFrame1.TextRange.Paragraphs(numParagraph1, -1).Words(wordPos1, -1).Font.Bold <> textFrame2.TextRange.Paragraphs(numParagraph2, -1).Words(wordPos2, -1).Font.Bold) _
                  Or (textFrame1.TextRange.Paragraphs(numParagraph1, -1).Words(wordPos1, -1).Font.Italic <> textFrame2.TextRange.Paragraphs(numParagraph2, -1).Words(wordPos2, -1).Font.Italic) _
                  Or (textFrame1.TextRange.Paragraphs(numParagraph1, -1).Words(wordPos1, -1).Font.Shadow.Visible <> textFrame2.TextRange.Paragraphs(numParagraph2, -1).Words(wordPos2, -1).Font.Shadow.Visible) _
                  Or (textFrame1.TextRange.Paragraphs(numParagraph1, -1).Words(wordPos1, -1).Font.UnderlineStyle <> textFrame2.TextRange.Paragraphs(numParagraph2, -1).Words(wordPos2, -1).Font.UnderlineStyle) _
                  Or (textFrame1.TextRange.Paragraphs(numParagraph1, -1).Words(wordPos1, -1).Font.Fill.ForeColor.RGB <> textFrame2.TextRange.Paragraphs(numParagraph2, -1).Words(wordPos2, -1).Font.Fill.ForeColor.RGB) _
                  Or (textFrame1.TextRange.Paragraphs(numParagraph1, -1).Words(wordPos1, -1).Font.Kerning <> textFrame2.TextRange.Paragraphs(numParagraph2, -1).Words(wordPos2, -1).Font.Kerning) Then

                ' Or evaluates all eight comparisons before this branch, so an out-of-range
                ' paragraph or word index in either frame raises an exception instead of returning
                ' False.
                Tracehelp.FinTrace(Me.GetType.ToString(), "CompareTextFormat", "False")
                Return False
            End If

            Tracehelp.FinTrace(Me.GetType.ToString(), "CompareTextFormat", "True")
            Return True
        Catch oMyException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "CompareTextFormat")
            Throw
        Catch oEx As Exception
            ' The wrapped exception passes unchanged through Test's first Catch, so the caller
            ' sees the comparetextformat number rather than the test number.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la fonction CompareTextFormat", oEx)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8211_comparetextformat_error
            Trace.TraceError("Error : " + newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "CompareTextFormat")
            Throw newEx
        End Try
    End Function

    ''' <summary>
    ''' Builds the warning content first so it is attached to both outcomes. It then looks at
    ''' paragraph 2 of shape 2 in the given layout and at level 2 of the master's body style. The
    ''' parameters shadow the fields of the same names.
    ''' </summary>
    Private Function CheckMask(resources As V1.ResourceManager, presentation As Presentation, customLayout As CustomLayout) As Base.AssignedUnit.ReadyState
        Dim oMessageBoxContent As New V1.Forms.MessageBoxContent
        Tracehelp.DebutTrace(Me.GetType.ToString(), "CheckMask")
        Try
            oMessageBoxContent.Message = resources.GetStringValue("General_Message_N")
            oMessageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
            oMessageBoxContent.Buttons = MessageBoxButtons.OK
            oMessageBoxContent.Icon = MessageBoxIcon.Warning

            ' Either location at 20pt, the size Test requires of the words, triggers the restart
            ' state. Example: body level 2 at 20 and the layout paragraph at 18 still gives
            ' ShowDialogAndStartAgain. If customLayout is Nothing, reading Shapes throws and the
            ' error is wrapped with the checkmask number.
            If customLayout.Shapes(2).TextFrame2.TextRange.Paragraphs(2, -1).Font.Size = 20 Or
                presentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).Levels(2).Font.Size = 20 Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "CheckMask", "ShowDialogAndStartAgain")
                ' This state makes PreTest return before FinalTasks, carrying the warning for the
                ' caller to show.
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If
            Tracehelp.FinTrace(Me.GetType.ToString(), "CheckMask", "OK")
            ' The Ok state also carries the prepared message content, although no condition for
            ' showing it was met.
            Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok, oMessageBoxContent)
        Catch oMyException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "CheckMask")
            Throw
        Catch oEx As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckMask", oEx)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8211_checkmask_error
            Trace.TraceError("Error : " + newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "CheckMask")
            Throw newEx
        End Try
    End Function

#End Region
End Class
