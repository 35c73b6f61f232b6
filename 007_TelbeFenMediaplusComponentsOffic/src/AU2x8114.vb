' Runs one graded PowerPoint exercise through the plugin lifecycle. PreInit checks the application
' and saves its settings, and Init copies the exercise file into the working folder and opens it.
' InitComplete tags shapes and saves the file twice around a change of text language. PreTest
' validates the open presentation, and Test counts target words on slide 2 to set the score.
' TestComplete restores settings, closes files and removes the learner's added words from the
' custom spelling dictionaries. State passes from phase to phase through fields, so the phases
' depend on running in lifecycle order; every phase wraps unexpected exceptions in
' WindowsApplicationException with its own error number.
Imports System.IO
Imports System.Text
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.IO.Extensions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.My.Component
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Win32

''' <summary>
''' Field flow across phases: Init opens presentation, InitComplete records numberParagraphs,
''' PreTest passes presentation to its checks and reads stateShape, Test reads presentation, and
''' TestComplete sets presentation and stateShape to Nothing.
''' </summary>
Friend Class AU2x8114
    Inherits AssignedUnitModel

#Region "enumuration"
    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException built in each lifecycle phase's generic
    ''' catch, one per phase, so a logged error shows which phase failed; the helper routines
    ''' further down set no number.
    ''' </summary>
    Friend Enum enuExceptionNumber
        '''<summary>Exception inattendue</summary>
        AU2x8114_preinit_error = 74531510
        AU2x8114_init_error = 74531511
        AU2x8114_initcomplete_error = 74531512
        AU2x8114_pretest_error = 74531513
        AU2x8114_test_error = 74531514
        AU2x8114_testcomplete_error = 74531515
    End Enum
#End Region

#Region "variable"

    ''' <summary>
    ''' Settings captured by SaveParamApplication in PreInit; the assignment there writes to this
    ''' field because Visual Basic names are case-insensitive. Init passes it to
    ''' SaveParamPresentation and FinalTasks, and TestComplete hands it to the Restore calls.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Used in PreTest only for its ShapeIndex, read right after the TagShapeOk call, and reset to
    ''' Nothing in TestComplete's Finally block.
    ''' </summary>
    Private stateShape As Tools.Tag.ShapeState
    ''' <summary>
    ''' Paragraph count of the second shape on slide 2 as taken in InitComplete; PreTest passes it
    ''' to IsNumberparagraphOK, and it stays 0 if InitComplete has not run.
    ''' </summary>
    Private numberParagraphs As Integer = 0
    ''' <summary>
    ''' Lower-case uses of presentation elsewhere in the class refer to this same field; it is
    ''' opened in Init, passed to the PreTest checks, read by Test, and cleared in TestComplete's
    ''' Finally.
    ''' </summary>
    Private Presentation As Presentation = Nothing

#End Region

#Region "propriétés"
    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Exposes the base class's pioPaths through the component-specific Paths type; the getter
    ''' casts with CType, so an incompatible stored object raises InvalidCastException, and the
    ''' setter writes straight to the base field so both views share one object.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property
#End Region

#Region "méthodes"
    ''' <summary>Administration des préparatifs</summary>
    ''' <returns>ReadyStateOK si juste</returns>
    Public Overrides Function PreInit() As ReadyState
        ' Each begin trace is matched by an end trace before every Return and Throw below, so the
        ' trace nesting stays balanced on all exit paths.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim readystateret As ReadyState

        Try

            ' The checks run in sequence and the first non-Ok state is returned as it is, so the
            ' caller sees which check failed and nothing later runs; for example, an open dialog
            ' box stops PreInit before settings are saved.
            readystateret = My.Component.PreInit.isApplicationInstalled(resources)
            If Not readystateret.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readystateret
            End If

            readystateret = My.Component.PreInit.IsDialogBoxClosed(resources)
            If Not readystateret.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readystateret
            End If

            ' Common preparation runs before SaveParamApplication, and the saved settings are what
            ' TestComplete restores at the end.
            My.Component.PreInit.CommonTasks(resources.ApplicationProcessName, resources, Paths, Nothing)
            UserParameters = My.Component.PreInit.SaveParamApplication(resources)

            readystateret = My.Component.PreInit.FinalTasks(resources)
            If Not readystateret.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readystateret
            End If

        Catch winEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit error number and traced, while
            ' exceptions already of the plugin type are rethrown unchanged in the catch above so
            ' their own number survives.
            Dim winEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            winEx.ErrorNumber = enuExceptionNumber.AU2x8114_preinit_error
            Trace.TraceError("Error : " + winEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw winEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit result is returned only when every local check passed.
        Return MyBase.PreInit()
    End Function

    ''' <summary>Le fonction va contenir toutes les m捗hodes de copie des fichiers et
    ''' les fichiers 6  utiliser ainsi que les diff6rentes propri等s du document</summary>
    ''' <returns>ReadyState.OK si le fonction est r6ussie</returns>
    Public Overrides Function Init() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim readystateRet As ReadyState
        Dim filesInfos As FileInfos

        Try
            ' A non-Ok result from the common tasks ends Init before any file is copied.
            readystateRet = My.Component.Init.CommonTasks(resources, Paths)
            If Not readystateRet.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return readystateRet
            End If
            ' One source/destination pair is copied: the file names come from the resource keys
            ' File_SourceName_1 and File_DestinationName_1, the source folder is the component's
            ' source path and the destination is the working folder.
            Dim folderInfos As New FolderInfos() With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(resources)}

            filesInfos = New FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(filesInfos)


            ' The exercise file is copied into the working folder before openFile, which opens it
            ' under the same destination resource key.
            FileSystem.FileCopy(folderInfos, False)

            ' The window is maximized only when openFile returned a presentation, so ActiveWindow
            ' is touched only after a file was opened.
            ApplicationManager.Application.Activate()

            presentation = My.Component.Init.openFile("File_DestinationName_1", resources, Paths)
            If Not presentation Is Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Presentation-level settings are stored in userParameters so that
            ' RestoreParamPresentation can put them back in TestComplete.
            My.Component.Init.SaveParamPresentation(userParameters)

            My.Component.Init.FinalTasks(resources, Paths, userParameters)

        Catch winEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim winEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            winEx.ErrorNumber = enuExceptionNumber.AU2x8114_init_error
            Trace.TraceError("Error : " + winEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw winEx
        Finally

            ' Runs on both success and failure, dropping the local FileInfos reference.
            filesInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' TagShapes is called with 2, the same slide index that every later read and check in
            ' this class uses.
            My.Component.InitComplete.CommonTasks(presentation)
            My.Component.InitComplete.TagShapes(ApplicationManager.Application.ActivePresentation, 2, False)
            ' Switches to Normal view before slide 2's text is read and changed.
            ApplicationManager.Application.ActiveWindow.ViewType = PpViewType.ppViewNormal

            ' Paragraphs(-1, -1) returns every paragraph of the text, so Count is the total; a
            ' text with three paragraphs gives 3. Shape 2 of slide 2 is the second shape, since
            ' the PowerPoint collections start at 1, and a slide with fewer shapes throws, which
            ' is reported as the InitComplete error.
            numberParagraphs = ApplicationManager.Application.ActivePresentation.Slides.Item(2).Shapes.Item(2).TextFrame.TextRange.Paragraphs(-1, -1).Count

            ' The original language ID is kept so that it can be put back after the first save.
            Dim oLanguageBefore As MsoLanguageID = ApplicationManager.Application.ActivePresentation.Slides.Item(2).Shapes.Item(2).TextFrame.TextRange.LanguageID
            ApplicationManager.Application.ActivePresentation.Slides.Item(2).Shapes.Item(2).TextFrame.TextRange.LanguageID = MsoLanguageID.msoLanguageIDEnglishUS

            'On simule une modif de fichier pour lancer le message de modif de fichier pour enregistrer les donn慶s utilisateurs dans les dictionnaires et l'autrecorrection automatique
            ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            ' The fixed one-second pause separates the first save from the language being set
            ' back, and that language change is what triggers the second save.
            System.Threading.Thread.Sleep(1000) 'Wainting of uproof


            ' Restoring the saved language and saving again leaves the file's text in its original
            ' language.
            ApplicationManager.Application.ActivePresentation.Slides.Item(2).Shapes.Item(2).TextFrame.TextRange.LanguageID = oLanguageBefore
            ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' A non-Ok state from FinalTasks is returned as it is instead of the base InitComplete
            ' result.
            Dim readystateRet = My.Component.InitComplete.FinalTasks(resources, Paths)
            If Not readystateRet.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readystateRet
            End If

        Catch winEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim winEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            winEx.ErrorNumber = enuExceptionNumber.AU2x8114_initcomplete_error
            Trace.TraceError("Error : " + winEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw winEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim assignedUnitState As ReadyState

        Try
            ' The PreTest checks run as a chain, each returning its non-Ok state at once, so later
            ' checks can assume that the earlier ones passed.
            assignedUnitState = My.Component.PreTest.CommonTasks(resources)

            If Not assignedUnitState.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return assignedUnitState
            End If

            ' The application is activated before the presentation is looked up by its destination
            ' file name.
            ApplicationManager.Activate(False)
            ' The presentation field is passed in here and then handed to each of the following
            ' checks.
            assignedUnitState = My.Component.PreTest.GetPresentation(resources, Paths, presentation, resources.GetStringValue("File_DestinationName_1"))
            If Not assignedUnitState.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return assignedUnitState
            End If

            assignedUnitState = My.Component.PreTest.IsPresentationActive(resources, presentation)
            If Not assignedUnitState.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return assignedUnitState
            End If

            assignedUnitState = My.Component.PreTest.TagOk(resources, presentation)
            If Not assignedUnitState.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return assignedUnitState
            End If

            ' SlidesOk is called with 5, and like the checks around it, returns its own state when
            ' the check does not pass.
            assignedUnitState = My.Component.PreTest.SlidesOk(resources, presentation, 5)
            If Not assignedUnitState.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return assignedUnitState
            End If

            ' The tag check looks at slide 2 for the shape tagged JALRALOR2 and is passed
            ' stateShape, whose ShapeIndex the paragraph check below relies on.
            assignedUnitState = My.Component.PreTest.TagShapeOk(resources, presentation, 2, "JALRALOR2", stateShape, False)
            If Not assignedUnitState.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return assignedUnitState
            End If

            ' Compares the tagged shape's paragraph count with the count recorded in InitComplete;
            ' the shape is located through stateShape.ShapeIndex rather than the fixed index 2
            ' used in InitComplete.
            assignedUnitState = My.Component.PreTest.IsNumberparagraphOK(resources, presentation, 2, stateShape.ShapeIndex, numberParagraphs)
            If Not assignedUnitState.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return assignedUnitState
            End If

            assignedUnitState = My.Component.PreTest.FinalTasks(resources)

            If Not assignedUnitState.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return assignedUnitState
            End If
        Catch winEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim winEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            winEx.ErrorNumber = enuExceptionNumber.AU2x8114_pretest_error
            Trace.TraceError("Error : " + winEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw winEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' result is replaced with a new Result before any work, so the ByRef argument never carries an
    ''' older score into this call.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim common As New Tools.Common
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New Result()

        Try

            ' Despite its name, this is the number of shapes on slide 2, and slideIndex in the
            ' loop below walks those shapes, not slides.
            Dim maxSlideIndex As Integer = presentation.Slides.Item(2).Shapes.Count

            Dim wrongWord1Occurence As Integer = 0
            Dim wrongWord2Occurence As Integer = 0
            Dim correctWord1Occurence As Integer = 0
            Dim correctWord2Occurence As Integer = 0

            For slideIndex As Integer = 1 To maxSlideIndex
                ' Only shapes with a text frame are searched; each of the four resource words is
                ' counted per shape and summed over the slide.
                If presentation.Slides.Item(2).Shapes.Item(slideIndex).HasTextFrame = MsoTriState.msoTrue Then
                    ' These counts come from Tools.Common.FindText on the TextFrame2 range, not
                    ' from the FindText defined in this class, which takes a PowerPoint TextRange.
                    wrongWord1Occurence += common.FindText(presentation.Slides.Item(2).Shapes.Item(slideIndex).TextFrame2.TextRange, resources.GetStringValue("Var_WrongWord1"), False)
                    wrongWord2Occurence += common.FindText(presentation.Slides.Item(2).Shapes.Item(slideIndex).TextFrame2.TextRange, resources.GetStringValue("Var_WrongWord2"), False)
                    correctWord1Occurence += common.FindText(presentation.Slides.Item(2).Shapes.Item(slideIndex).TextFrame2.TextRange, resources.GetStringValue("Var_CorrectWord1"), False)
                    correctWord2Occurence += common.FindText(presentation.Slides.Item(2).Shapes.Item(slideIndex).TextFrame2.TextRange, resources.GetStringValue("Var_CorrectWord2"), False)
                End If
            Next

            ' Wrong words are checked first, so any occurrence of either one scores 0 even when
            ' both correct words are present; for example, wrong1=1, correct1=2 and correct2=1
            ' give Html_Response_SRF.
            If wrongWord1Occurence > 0 Or wrongWord2Occurence > 0 Then
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Both correct words must appear at least once: correct1=3 with correct2=0 scores 0
            ' with Html_Response_B, and only 0 wrong words with at least one of each correct word
            ' reaches the score of 100.
            If correctWord1Occurence = 0 Or correctWord2Occurence = 0 Then
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Every scoring outcome returns an Ok state; the grade travels only in result.Score
            ' and result.Message.
            result.Score = 100
            result.Message = resources.HtmlWellDone

        Catch winEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim winEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            winEx.ErrorNumber = enuExceptionNumber.AU2x8114_test_error

            Trace.TraceError("Error : " + winEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw winEx
        Finally
            ' Runs on every exit, including the early scoring returns, and drops the Tools.Common
            ' helper.
            common = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function


    Public Overrides Function TestComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' When the common tasks return a non-Ok state, settings and dictionaries are still
            ' restored before that state is returned, and the normal closing sequence further down
            ' is skipped.
            Dim readystateRet = My.Component.TestComplete.CommonTasks(resources)

            If Not readystateRet.ReadyState = ReadyState.EnuReadyState.Ok Then
                ' Only the None state closes the files in the working and template folders first;
                ' any other non-Ok state goes straight to restoring settings.
                If readystateRet.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim assignedUnitState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(resources), Paths.TemplateFolder(resources), resources)
                    ' If closing files fails on the RE_INIT path, the application settings are restored
                    ' and the method returns before the dictionaries are restored.
                    If Not assignedUnitState.ReadyState = ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return assignedUnitState
                    End If
                End If

                ' On this path only the application settings are restored, not the presentation
                ' settings, before the dictionaries are cleaned.
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                'Remise en etat des dictionnaires
                'Utilisation du dictionnaire .dic dans le fichier de donnees utilisateur
                'Suppression des mots ajoutes par l'apprenant
                RestoreDictionnaries()
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readystateRet
            End If

            ' Normal path order: restore presentation settings while the file is still open, then
            ' close the working file, then close the other files.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            My.Component.TestComplete.CloseWorkingFile(resources, 1)
            ' If closing the other files fails, the method returns before the application settings
            ' and dictionaries are restored.
            readystateRet = My.Component.TestComplete.CloseOtherFiles(resources)

            If Not readystateRet.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readystateRet
            End If

            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' The files in both folders are closed before the dictionaries are rewritten, and the
            ' application settings are restored before that.
            readystateRet = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(resources), Paths.TemplateFolder(resources), resources)
            If Not readystateRet.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readystateRet
            End If
            ' Dictionary cleanup runs only after every close step succeeded, and the
            ' hidden-presentation quit comes after it.
            RestoreDictionnaries()
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' A non-Ok state from FinalTasks is returned instead of the base TestComplete result.
            readystateRet = My.Component.TestComplete.FinalTasks(resources, Paths)
            If Not readystateRet.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readystateRet
            End If

        Catch winEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim winEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            winEx.ErrorNumber = enuExceptionNumber.AU2x8114_testcomplete_error
            Trace.TraceError("Error : " + winEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw winEx
        Finally
            ' Finally runs on every exit, including the early returns above, so after TestComplete
            ' the presentation and shape state are always Nothing until Init and PreTest run
            ' again.
            presentation = Nothing
            stateShape = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "fonctions utilitaires"

    ''' <summary>
    ''' Counts matches of textToFind among the range's words and returns the count; an empty range
    ''' returns 0.
    ''' </summary>
    Public Function FindText(ByVal textRange As TextRange, ByVal textToFind As String, Optional ByVal twoWords As Boolean = False) As Integer
        Dim numberOccurence As Integer = 0

        Trace.WriteLine("DEBUT function FindText")
        Trace.Indent()

        Try
            ' In two-word mode each pair of neighbouring words is joined and trimmed as a whole,
            ' then compared case-sensitively; the loop stops at Count - 1 so that wordIndex + 1
            ' stays in range, and a range of one word yields 0.
            If twoWords Then
                For wordIndex = 1 To textRange.Words.Count - 1
                    If (textRange.Words(wordIndex).Text + textRange.Words(wordIndex + 1).Text).Trim = textToFind Then
                        numberOccurence += 1
                    End If
                Next
            Else
                ' In single-word mode each word is lowercased and trimmed and compared with the
                ' lowercased textToFind, so "TEH" matches "teh"; textToFind itself is not trimmed.
                For wordIndex = 1 To textRange.Words.Count
                    If textRange.Words(wordIndex).Text.ToLower.Trim = textToFind.ToLower Then
                        numberOccurence += 1
                    End If
                Next
            End If

            Trace.TraceInformation("Retour : " + CStr(numberOccurence))
            Return numberOccurence

        Catch winEx As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim winEx As New WindowsApplicationException("Une erreur est survenue durant la phase du FindText_1 de la classe : " + Me.GetType.ToString, ex)
            Trace.TraceError("Error : " + winEx.ToString)
            Throw winEx
        Finally
            ' Unindent runs in Finally so the trace indentation is undone even when the search
            ' throws.
            Trace.Unindent()
            Trace.WriteLine("FIN function FindText")
        End Try
    End Function

    Private Sub RestoreDictionnaries()

        Dim regkey As RegistryKey = Nothing
        Dim regValList As List(Of RegistryValue) = New List(Of RegistryValue)

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "RestoreDictionnaries")
        Try
            ' The key under the current user's hive is opened read-only; when it is absent,
            ' nothing is done and the method returns quietly.
            regkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries", False)
            If Not regkey Is Nothing Then

                'R敬up敲r la clé de registre contenant le chemin des dictionnaires de l'utilisateur
                regValList = GetDicRegistryValues(regkey)

                Dim dicPath As String

                'Pour chaque dictionnaire, supprimer les mots ajoutés par l'apprenant
                For Each regVal In regValList
                    ' A value containing a backslash is taken as a full file path; any other value
                    ' is taken as a file name inside the user's roaming application data folder
                    ' under Microsoft\UProof.
                    If regVal.Value.ToString.Contains("\") Then
                        'Si on utilise un dictionnaire en dehors du profil utilisateur
                        dicPath = regVal.Value.ToString
                    Else
                        'Si on utilise un dictionnaire dans le profil utilisateur
                        'On sait qu'il remplace le dictionnaire officiel
                        dicPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Microsoft\UProof\" & regVal.Value.ToString

                    End If

                    ' Both wrong-word resources are removed from every listed dictionary, and a
                    ' dictionary file that does not exist is skipped inside DeleteDicoWords.
                    DeleteDicoWords(dicPath, resources.GetStringValue("Var_WrongWord1"), resources.GetStringValue("Var_WrongWord2"))
                Next

                regkey.Close()

            End If

        Catch winEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "RestoreDictionnaries")
            Throw
        Catch ex As Exception
            Dim winEx As New WindowsApplicationException("Une erreur est survenue durant la fonction RestoreDictionnaries", ex)
            Trace.TraceError("Error : " + winEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "RestoreDictionnaries")
            Throw winEx
        Finally
            ' Finally closes the key on the error paths too, since the Close inside the If runs
            ' only when the loop completes.
            If regkey IsNot Nothing Then regkey.Close()
            regkey = Nothing
            regValList = Nothing
        End Try
    End Sub

    Private Function GetDicRegistryValues(ByVal regKey As RegistryKey) As List(Of RegistryValue)
        Dim oReturnList As New List(Of RegistryValue)
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "GetDicRegistryValues")
        Try
            'Construction du retour de la fonction
            Dim regValueNames As String() = regKey.GetValueNames()
            For Each regValueName In regValueNames
                ' Only string-valued entries whose text ends in .dic (in any letter case) are
                ' kept; AndAlso makes GetValue run only for values of string kind, so other kinds
                ' such as DWORD are skipped.
                If regKey.GetValueKind(regValueName) = RegistryValueKind.String AndAlso regKey.GetValue(regValueName).ToString.ToLower.EndsWith(".dic") Then
                    ' Each kept entry is copied into a RegistryValue, so the list stays usable
                    ' after the key is closed.
                    oReturnList.Add(New RegistryValue(regValueName, regKey.GetValueKind(regValueName), regKey.GetValue(regValueName)))
                End If
            Next

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "GetDicRegistryValues", "oReturnList")
            Return oReturnList
        Catch winEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "GetDicRegistryValues")
            Throw
        Catch ex As Exception
            Dim winEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction GetDicRegistryValues du point : " + Me.GetType.ToString, ex)
            Trace.TraceError("Error : " + winEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "GetDicRegistryValues")
            Throw winEx
        End Try
    End Function

    ''' <summary>
    ''' Rewrites a dictionary file without the given words; each word is removed only where it forms
    ''' a whole line ending.
    ''' </summary>
    Private Sub DeleteDicoWords(ByVal FileDico As String, ByVal ParamArray WordsToDelete As String())

        Dim sDicoContents As String = ""

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "DeleteDicoWords")

        Try

            ' A missing file returns without error, because this routine only edits existing
            ' dictionaries and never creates one.
            If Not System.IO.File.Exists(FileDico) Then
                'Si le dictionnaire n'existe pas, on ne peut le reinitialiser
                'les fichiers de dico ne peuvent etre cree par l'application
                Return
            End If

            ' The file is read as UTF-16 (Encoding.Unicode), and the same encoding is used when it
            ' is written back below.
            Using fluxlecture As New StreamReader(FileDico, Encoding.Unicode)
                sDicoContents = fluxlecture.ReadToEnd()
                fluxlecture.Close()
            End Using

            'Remove eol specific to environmenent
            sDicoContents = sDicoContents.Replace(vbLf, "")

            ' After line feeds are stripped, each entry ends with a carriage return, so removing
            ' word plus CR removes that entry; for example "apple CR LF teh CR LF" becomes "apple
            ' CR teh CR", then "apple CR" after removing "teh", and finally "apple CR LF".
            For iIndex = 0 To WordsToDelete.Length - 1
                'Suppression des mots ajoutes par l'apprenant
                'On supprime tous les mots post合is au pr合ent
                sDicoContents = sDicoContents.Replace(WordsToDelete(iIndex) + vbCr, "")
            Next

            ' Each word is written back with its CR LF, as Office writes its dictionaries.
            sDicoContents = sDicoContents.Replace(vbCr, vbCrLf)

            'Ouvrir le fichier dictionnaire personnel et mise a blanc
            Using fluxeEcriture As New StreamWriter(FileDico, False, Encoding.Unicode)
                ' The StreamWriter was opened with append set to False, so the cleaned text
                ' replaces the whole previous file content.
                fluxeEcriture.Write(sDicoContents)
                fluxeEcriture.Close()
            End Using

        Catch winEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "DeleteDicoWords")
            Throw
        Catch ex As Exception
            Dim winEx As New WindowsApplicationException("Une erreur est survenue durant la phase du DeleteDicoWords de la classe : " + Me.GetType.ToString, ex)
            Trace.TraceError("Error : " + winEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "DeleteDicoWords")
            Throw winEx
        Finally
            sDicoContents = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Holds the name, kind and value of one registry entry as read by GetDicRegistryValues; it
    ''' keeps no link to the registry key it came from.
    ''' </summary>
    Private Class RegistryValue
        Private typeReg As RegistryValueKind
        Private nameReg As String
        Private valueReg As Object

        ''' <summary>
        ''' Assigns through the public properties, which store into the private backing fields.
        ''' </summary>
        Public Sub New(name As String, type As Microsoft.Win32.RegistryValueKind, value As Object)
            Me.Name = name
            Me.Type = type
            Me.Value = value
        End Sub

        Public Property Type As RegistryValueKind
            Get
                Return typeReg
            End Get
            Set(value As RegistryValueKind)
                typeReg = value
            End Set
        End Property

        Public Property Name As String
            Get
                Return nameReg
            End Get
            Set(value As String)
                nameReg = value
            End Set
        End Property

        Public Property Value As Object
            Get
                Return valueReg
            End Get
            Set(value As Object)
                valueReg = value
            End Set
        End Property
    End Class
#End Region
End Class
