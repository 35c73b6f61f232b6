' Runs a PowerPoint exercise through the assigned-unit phases and grades it. PreInit checks the
' application, and Init copies the starting presentation into a working folder and opens it.
' InitComplete switches to outline mode, tags shapes on every slide and saves. PreTest checks the
' working presentation, and Test checks that slide 2 is expanded in the outline, that slides 1, 3,
' 4 and 5 are collapsed, and that slide 2's four body paragraphs stand in one set order.
' TestComplete restores settings and closes files. The presentation and userParameters fields
' carry state between phases, so the phases must run in lifecycle order.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports System.Diagnostics
''' <summary>
''' Each lifecycle override returns a helper's non-Ok ReadyState unchanged and stops there, so the
''' caller sees which step halted the phase. The base implementation is called only after every
''' check in that phase returned Ok.
''' </summary>
Friend Class AU2x6214
    Inherits AssignedUnitModel


    '**
    ' Variables
    '**
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' The working presentation opened in Init. PreTest passes it to GetPresentation and its
    ''' checks, Test reads its slides and window view, and TestComplete's Finally sets it back to
    ''' Nothing.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    '**
    ' Constantes
    '**

    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Only the first member has an explicit value and each later member is the previous value
        ''' plus one, so member order fixes every error number. Inserting a member in the middle
        ''' shifts the numbers of all members after it.
        ''' </summary>
        AU2x6214_PreInit_Error = &H15735DA
        AU2x6214_Init_Error
        AU2x6214_InitComplete_Error
        AU2x6214_PreTest_Error
        AU2x6214_Test_Error
        AU2x6214_TestComplete_Error
        AU2x6214_CheckParagraphs_Error
        AU2x6214_HasExpandTitle2_Error
        AU2x6214_HasCollapseTitleOther2_Error
        AU2x6214_ReInitView_Error
        AU2x6214_GetIndexParagraph_Error
    End Enum
    'End of enuExceptionNumber

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base class's pioPaths. CType throws InvalidCastException if the stored
    ''' object is not a Component.Paths, and that exception is then wrapped by whichever phase
    ''' touched Paths.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property


#Region "AssignedUnitModel"

    ''' <summary>
    ''' Runs in order: the installed-application check, the open-dialog check, common setup, saving
    ''' of application settings, and final tasks. The first non-Ok state is returned before any
    ''' later step runs, so in that case userParameters is not assigned.
    ''' </summary>
    Public Overloads Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try

            Dim _ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            _ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return _ReadyState
            End If

            _ReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return _ReadyState
            End If
            
            ' The cast requires Resources to be the V1 ResourceManager. Any other type throws
            ' inside the Try and surfaces as AU2x6214_PreInit_Error.
            Dim appProcessName As String = CType(Me.Resources, Client.Plugin.Base.V1.AssignedUnit.ResourceManager).ApplicationProcessName
            My.Component.PreInit.CommonTasks(appProcessName, Me.Resources, Me.Paths, Nothing)

            ' Must run before Init and TestComplete, which pass this value on to save and restore
            ' calls.
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            _ReadyState = My.Component.PreInit.FinalTasks(Me.Resources)
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return _ReadyState
            End If

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException raised by a helper is rethrown unchanged so its own
            ' error number survives. Only the trace is closed here.
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the original as inner exception, given this
            ' phase's number, logged through Trace.TraceError and thrown. Every method below
            ' handles errors the same way with its own enum member.
            Dim winAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            winAppEx.ErrorNumber = CInt(enuExceptionNumber.AU2x6214_PreInit_Error)
            Trace.TraceError("Error : " & winAppEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw winAppEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' Reached only when every check above returned Ok.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Runs common tasks, copies the starting file into the working folder, opens it, then saves
    ''' document settings and runs final tasks. Only the common-tasks state is checked for non-Ok;
    ''' the remaining steps report problems by throwing.
    ''' </summary>
    Public Overloads Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim folderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos

        Try

            Dim _ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Tâches communes à toutes les phases
            _ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                Return _ReadyState
            End If

            '**
            ' Copier fichier(s)
            '**
            folderInfos = New Client.Plugin.Base.Component.FolderInfos()
            ' The copy reads File_SourceName_1 from the source folder and writes it to the
            ' destination folder under File_DestinationName_1. The Open call below builds its path
            ' from the same destination key, so the two keys must name the same working file.
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            folderInfos.DestinationFolder = Me.Paths(Me.Resources)
            Dim resUtils = Me.Resources
            fileInfos = New Client.Plugin.Base.Component.FileInfos(resUtils.GetStringValue("File_SourceName_1"), resUtils.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            ' The False passed with the folder list goes to FileCopy unchanged; any copy failure
            ' throws and is wrapped as AU2x6214_Init_Error.
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

            ' Shell
            My.Component.ApplicationManager.Application.Activate()

            '**
            ' Ouvrir le fichier
            '**
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' Open is called with ReadOnly false, Untitled false and WithWindow true, so the copy
            ' opens editable in its own window. The window is maximized only when Open returned an
            ' object, and the remaining steps run either way.
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Sauvegarde des paramètres Document
            My.Component.Init.SaveParamPresentation(Me.userParameters)

            ' Tâches de fin
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)


        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim winAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            winAppEx.ErrorNumber = CInt(enuExceptionNumber.AU2x6214_Init_Error)
            Trace.TraceError("Error : " & winAppEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw winAppEx
        Finally
            ' Runs on both the normal and the exception path, dropping the local copy descriptors.
            folderInfos = Nothing
            fileInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Init")

        ' Reached only when common tasks returned Ok and no step threw.
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Prepares the view and the tags that Test relies on. It runs common tasks on the
    ''' presentation, sets slide 2 in normal view, turns on the outline toggle, tags the shapes of
    ''' every slide, and saves the file.
    ''' </summary>
    Public Overloads Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try

            Dim _ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Tâches communes à toutes les phases
            My.Component.InitComplete.CommonTasks(presentation)

            ' Normal view is set first because Test accepts only a window whose ViewType is normal
            ' while the ViewOutlineViewPowerPoint control reports pressed, the state this phase
            ' then sets up.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)

            ' Passage en mode plan et prise du focus sur la première diapositive
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ViewOutlineViewPowerPoint")

            '-----------
            '   Parcours de toutes les diapositives 
            '------------
            For slideIndex = 1 To My.Component.ApplicationManager.Application.ActivePresentation.Slides.Count
                ' The loop runs from 1 to the slide count of ActivePresentation, not the
                ' presentation field. Test later looks for the JALRALOR1 and JALRALOR2 tags on
                ' shapes 1 and 2 of slides 1 to 5.
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, slideIndex, False)
            Next

            ' Saves through the ribbon command after tagging, so the working file on disk holds
            ' the tags.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Tâches de fin
            _ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            ' Only the final-tasks state can stop this phase; the earlier calls report problems by
            ' throwing.
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return _ReadyState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim winAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            winAppEx.ErrorNumber = CInt(enuExceptionNumber.AU2x6214_InitComplete_Error)
            Trace.TraceError("Error : " & winAppEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw winAppEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Each check runs only when the previous one returned Ok: common tasks, window activation,
    ''' fetching the working presentation named by File_DestinationName_1, and then checks that its
    ''' window is active, that its tags are present and that it has the required slides.
    ''' </summary>
    Public Overloads Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try

            Dim _ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Tâches communes à toutes les phases
            _ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return _ReadyState
            End If

            '**
            ' Activation de la fenêtre
            '**
            My.Component.ApplicationManager.Activate(False)


            '**
            ' Ouverture du document
            '**
            _ReadyState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return _ReadyState
            End If


            '**
            ' Vérifier si la fenetre du document est active
            '**
            _ReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return _ReadyState
            End If

            '**
            ' Vérifier présence tags
            '**
            _ReadyState = My.Component.PreTest.TagOk(Me.Resources, presentation)
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return _ReadyState
            End If

            '**
            ' Vérifier nombre de diapositives
            '**
            _ReadyState = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 5)
            ' The 5 given to SlidesOk matches the five slides that Test reads by index, so the two
            ' numbers must change together.
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return _ReadyState
            End If

            ' Tâches de fin
            _ReadyState = My.Component.PreTest.FinalTasks(Me.Resources)
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return _ReadyState
            End If


        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim winAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            winAppEx.ErrorNumber = CInt(enuExceptionNumber.AU2x6214_PreTest_Error)
            Trace.TraceError("Error : " & winAppEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw winAppEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")

        ' Reached only when every check above returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the presentation and always returns ReadyState Ok. The outcome is carried only by
    ''' result.Score (0 or 100) and result.Message, where the message key names the first failed
    ''' check in order F, A, B, G, H, E, D, C. Exceptions are wrapped as AU2x6214_Test_Error.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim tRange As Microsoft.Office.Interop.PowerPoint.TextRange = Nothing
        Dim currentSlide As Microsoft.Office.Interop.PowerPoint.Slide = Nothing
        ' ParagraphCount is a structure, so this starts with four zero fields until
        ' GetIndexParagraph replaces it.
        Dim paragraphIndexes As New ParagraphCount()
        Dim sTitle As String = String.Empty

        ' activePane and activeTextRange record the user's pane and text selection before the
        ' checks move the selection, so ReInitView can put them back.
        Dim activePane As Microsoft.Office.Interop.PowerPoint.Pane = Nothing
        Dim activeTextRange As Microsoft.Office.Interop.PowerPoint.TextRange = Nothing
        Dim activeThumbnailPane As Microsoft.Office.Interop.PowerPoint.Pane = Nothing

        Dim _tag As New Tag()
        Dim commonTools As New Tools.Common

        Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")
        ' A new Result is assigned before any check, so every return path hands the caller a fresh
        ' object.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            '---------
            '   Vérification de la présence du mode diaporama
            '----------------
            If commonTools.getSlideShowWindowPresentation(Me.presentation) IsNot Nothing Then
                ' An open slide show window for this presentation fails with Html_Response_F
                ' before any slide is read.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '--------------
            '   Vérifier si la fenetre du document est active
            '  APR CR2139-M26
            '----------------
            If Not (Not (presentation.Windows(1).ViewType <> Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal) And CBool(My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("ViewOutlineViewPowerPoint"))) Then
                ' The test above passes only when both hold. Example: ViewType is normal and the
                ' outline control is pressed, so the inner value is True and Not gives False, and
                ' grading goes on. If either is false, the result is F. And does not
                ' short-circuit, so GetPressedMso is always called.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '-------------
            ' Vérification de la structure de chaque slide
            ' et vérification de la présence des tags
            '-------------------------------
            For slideIndex As Integer = 1 To 5

                ' Vérification de la structure de la slide
                If presentation.Slides(slideIndex).Shapes.Count < 2 Then
                    ' Each of slides 1 to 5 needs at least two shapes, because shapes 1 and 2 are
                    ' read as title and body below; fewer fails with Html_Response_A.
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_A")
                    Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Vérifier si les tags sont présents
                If Not _tag.CheckTag(presentation.Slides(slideIndex).Shapes(1), "JALRALOR1") Or Not _tag.CheckTag(presentation.Slides(slideIndex).Shapes(2), "JALRALOR2") Then
                    ' Both CheckTag calls run even when the first fails, because Or does not
                    ' short-circuit; a missing tag on either shape gives Html_Response_A.
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_A")
                    Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' si dans un des diapositives il n y pas de texte Alors ...
                If presentation.Slides(slideIndex).Shapes(1).TextFrame.HasText = Microsoft.Office.Core.MsoTriState.msoFalse Or presentation.Slides(slideIndex).Shapes(2).TextFrame.HasText = Microsoft.Office.Core.MsoTriState.msoFalse Then
                    ' A slide whose shape 1 or shape 2 has no text also fails with A, before
                    ' CheckParagraphs reads the paragraphs of slide 2.
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_A")
                    Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' Slide 2 is the only slide whose body is graded in detail; the other four are checked
            ' only for being collapsed in the outline.
            currentSlide = presentation.Slides(2)

            '-------------
            ' Vérifier si les paragraphes de la 2ème diapositive existent
            '-------------------------------
            If Not CheckParagraphs(currentSlide) Then
                ' B means shape 2 of slide 2 does not hold each of the four expected texts exactly
                ' once with nothing else; order is not judged yet.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            Dim _app As Microsoft.Office.Interop.PowerPoint.Application = My.Component.ApplicationManager.Application
            ' The slide number is read from the current selection before anything is selected, so
            ' ReInitView can return the user to it. Every failure after this point calls
            ' ReInitView before returning.
            Dim _slideNumber As Integer = _app.ActiveWindow.Selection.SlideRange.SlideNumber
            activePane = _app.ActiveWindow.ActivePane

            If _app.ActiveWindow.Selection.Type = Microsoft.Office.Interop.PowerPoint.PpSelectionType.ppSelectionText Then
                activeTextRange = _app.ActiveWindow.Selection.TextRange
            End If

            ' Récupération de l'interface Outline
            For paneIndex As Integer = 1 To _app.ActiveWindow.Panes.Count
                ' The first pane whose ViewType is outline is kept; if none matches,
                ' activeThumbnailPane stays Nothing.
                If _app.ActiveWindow.Panes(paneIndex).ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewOutline Then
                    activeThumbnailPane = My.Component.ApplicationManager.Application.ActiveWindow.Panes(paneIndex)
                    Exit For
                End If
            Next paneIndex

            ' Activation de la fenetre
            If activePane IsNot activeThumbnailPane Then
                ' The outline pane is activated so that the Select below gives a selection text
                ' range taken from the outline, which HasExpandTitle2 compares with the slide's
                ' title and body.
                activeThumbnailPane.Activate()
            End If

            currentSlide.Select()
            ' HasCollapseTitleOther2 later replaces tRange through its ByRef parameter, so it does
            ' not keep slide 2's range after that call.
            tRange = _app.ActiveWindow.Selection.TextRange


            '-------------
            ' Vérifier si le titre est en mode Expand 
            '-------------------------------

            If Not HasExpandTitle2(currentSlide, tRange, sTitle) Then
                ' G: slide 2's outline selection does not match its expected expanded form.
                ReInitView(_slideNumber, activePane, activeTextRange)
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_G")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_G")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '-------------
            ' Vérifier si les titres des autres diapositives sont en mode Collapse 
            '-------------------------------
            If Not HasCollapseTitleOther2(Me.presentation, sTitle, tRange) Then
                ' H: one of slides 1, 3, 4 or 5 shows more than its title in the outline
                ' selection.
                ReInitView(_slideNumber, activePane, activeTextRange)
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_H")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_H")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '-------------
            ' Récuperer les index de chacun des paragraphes de la 2ème diapositive
            '-------------------------------
            paragraphIndexes = GetIndexParagraph(currentSlide)

            '-------------
            ' Vérifier si toute la phrase n'est pas présente dans un paragraphe
            '-------------------------------
            If paragraphIndexes.IndexParagraph4 = 4 Then
                ' The four texts are known to be present, so StartText_4 still in paragraph 4
                ' means it was not moved; this is reported as E before the more specific order
                ' checks.
                ReInitView(_slideNumber, activePane, activeTextRange)
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '-------------
            ' Vérifier si le texte 4 se trouve dans le paragraphe 2 sous l'ancien titre
            '-------------------------------
            If paragraphIndexes.IndexParagraph4 <> 2 Then
                ' D: StartText_4 was moved, but not to paragraph 2. Example: order 1, 2, 4, 3
                ' gives IndexParagraph4 = 3, which fails here.
                ReInitView(_slideNumber, activePane, activeTextRange)
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '-------------
            ' Vérifier si les autres paragraphes sont à la bonne place
            '-------------------------------
            If paragraphIndexes.IndexParagraph1 <> 1 Or paragraphIndexes.IndexParagraph2 <> 3 Or paragraphIndexes.IndexParagraph3 <> 4 Then
                ' C: only the order StartText_1, StartText_4, StartText_2, then the paragraph
                ' containing StartText_3, reaches success. Or evaluates all three comparisons.
                ReInitView(_slideNumber, activePane, activeTextRange)
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '-------------
            ' Pas d'erreur, toutes les conditions sont remplies
            '        
            ReInitView(_slideNumber, activePane, activeTextRange)
            ' Success scores 100 with HtmlWellDone, after the view has been restored as on every
            ' failure past the selection change.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim winAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            winAppEx.ErrorNumber = CInt(enuExceptionNumber.AU2x6214_Test_Error)
            Trace.TraceError("Error : " & winAppEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw winAppEx
        Finally
            ' Runs on every exit, including the early returns, and drops the local COM references
            ' and helpers.
            currentSlide = Nothing
            tRange = Nothing
            activeThumbnailPane = Nothing
            paragraphIndexes = Nothing
            _tag = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Cleanup depends on the state from CommonTasks. A non-Ok state restores application settings
    ''' and returns, closing folder files first only for None. Ok restores document settings, closes
    ''' the working file and other files, restores application settings, closes folder files, quits
    ''' the instance used for hidden presentations and runs final tasks.
    ''' </summary>
    Public Overloads Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try

            Dim _ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            _ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' Any non-Ok state from CommonTasks ends the phase here, but application settings are
            ' restored on every such path.
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If _ReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    ' Only for None are files in the JALRALOR and template folders closed. If that
                    ' close fails, settings are still restored and the close state is returned
                    ' instead of None.
                    Dim closeState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Resources)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeState
                    End If

                End If
                ' Restauration des paramètres application
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                ' For non-Ok states other than None, only application settings are restored and no
                ' files are closed.
                Return _ReadyState
            End If

            '**
            ' Restauration des paramètres Document
            '**
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            ' Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            
            ' Fermeture des autres fichiers
            _ReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A non-Ok state from CloseOtherFiles returns here, before the RestoreParamApplication
            ' call below.
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return _ReadyState
            End If
            ' Restauration des paramètres application
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
            ' Fermeture des fichiers dans le répertoire JALRALOR
            _ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Resources)
            ' Folder files are closed only after application settings were restored on this path.
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return _ReadyState
            End If

            ' Remove application instance for hidden presentation
            My.Component.TestComplete.QuitAppForHiddenPresentation()
            
            ' Tâches de fin
            _ReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return _ReadyState
            End If


        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim winAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            winAppEx.ErrorNumber = CInt(enuExceptionNumber.AU2x6214_TestComplete_Error)
            Trace.TraceError("Error : " & winAppEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw winAppEx
        Finally
            ' Runs on every exit, including exceptions, so the field no longer points to the
            ' presentation closed above.
            Me.presentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        ' Reached only when every close and final step returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

    '__________________________
    '-----------------------
    ' Mes procedures metiers
    '-----------------------
    '__________________________

    Private Function CheckParagraphs(ByVal slide As Microsoft.Office.Interop.PowerPoint.Slide) As Boolean
        ' Returns True only when every paragraph of shape 2 matches one of the four expected texts
        ' and each text occurs exactly once. Texts 1, 2 and 4 must be equal to a whole paragraph,
        ' while text 3 only has to be contained in one.
        Tracehelp.DebutTrace(Me.GetType.ToString(), "CheckParagraphs")
        Try

            ' The ParagraphCount fields serve here as counters, not as paragraph positions as in
            ' GetIndexParagraph.
            Dim paragraphCounter As New ParagraphCount()

            ' Vérifier si les paragraphes de la slide existent
            For paraIndex As Integer = 1 To slide.Shapes(2).TextFrame.TextRange.Paragraphs().Count
                ' Carriage returns are stripped from both sides before comparing, so paragraph
                ' marks do not affect a match. Any paragraph matching none of the four rules fails
                ' at once, so an extra or edited paragraph gives False.
                If (slide.Shapes(2).TextFrame.TextRange.Paragraphs(paraIndex).Text.Replace(vbCr, String.Empty) <> Me.Resources.GetStringValue("Var_StartText_1").Replace(vbCr, String.Empty) And slide.Shapes(2).TextFrame.TextRange.Paragraphs(paraIndex).Text.Replace(vbCr, String.Empty) <> Me.Resources.GetStringValue("Var_StartText_2").Replace(vbCr, String.Empty) And slide.Shapes(2).TextFrame.TextRange.Paragraphs(paraIndex).Text.Replace(vbCr, String.Empty).IndexOf(Me.Resources.GetStringValue("Var_StartText_3").Replace(vbCr, String.Empty)) = -1 And slide.Shapes(2).TextFrame.TextRange.Paragraphs(paraIndex).Text.Replace(vbCr, String.Empty) <> Me.Resources.GetStringValue("Var_StartText_4").Replace(vbCr, String.Empty)) Then
                    Tracehelp.FinTrace(Me.GetType.ToString(), "CheckParagraphs", "False")
                    Return False
                End If

                ' Compter le nombre de paragraphes 1
                If slide.Shapes(2).TextFrame.TextRange.Paragraphs(paraIndex).Text.Replace(vbCr, String.Empty) = Me.Resources.GetStringValue("Var_StartText_1").Replace(vbCr, String.Empty) Then
                    paragraphCounter.IndexParagraph1 += 1
                End If

                ' Compter le nombre de paragraphes 2
                If slide.Shapes(2).TextFrame.TextRange.Paragraphs(paraIndex).Text.Replace(vbCr, String.Empty) = Me.Resources.GetStringValue("Var_StartText_2").Replace(vbCr, String.Empty) Then
                    paragraphCounter.IndexParagraph2 += 1
                End If

                ' Compter le nombre de paragraphes 3
                If slide.Shapes(2).TextFrame.TextRange.Paragraphs(paraIndex).Text.Replace(vbCr, String.Empty).IndexOf(Me.Resources.GetStringValue("Var_StartText_3").Replace(vbCr, String.Empty)) <> -1 Then
                    paragraphCounter.IndexParagraph3 += 1
                End If

                ' Compter le nombre de paragraphes 4
                If slide.Shapes(2).TextFrame.TextRange.Paragraphs(paraIndex).Text.Replace(vbCr, String.Empty) = Me.Resources.GetStringValue("Var_StartText_4").Replace(vbCr, String.Empty) Then
                    paragraphCounter.IndexParagraph4 += 1
                End If
            Next

            ' Example: a duplicated StartText_1 paragraph leaves IndexParagraph1 = 2 and fails. An
            ' empty body runs no loop pass, leaves all fields 0, and fails too.
            If paragraphCounter.IndexParagraph1 <> 1 Or paragraphCounter.IndexParagraph2 <> 1 Or paragraphCounter.IndexParagraph3 <> 1 Or paragraphCounter.IndexParagraph4 <> 1 Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "CheckParagraphs", "False")
                Return False
            End If


            Tracehelp.FinTrace(Me.GetType.ToString(), "CheckParagraphs", "True")
            Return True

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "CheckParagraphs")
            Throw
        Catch ex As Exception
            Dim winAppEx = New WindowsApplicationException("Une erreur est survenue durant la fonction CheckParagraphs", ex)
            winAppEx.ErrorNumber = CInt(enuExceptionNumber.AU2x6214_CheckParagraphs_Error)
            Trace.TraceError("Error : " & winAppEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "CheckParagraphs")
            Throw winAppEx
        End Try
    End Function

    ''' <summary>
    ''' Holds four integers that CheckParagraphs uses as match counts and GetIndexParagraph uses as
    ''' 1-based paragraph positions. As a structure it is copied on return and starts with all
    ''' fields at 0.
    ''' </summary>
    Private Structure ParagraphCount
        Public IndexParagraph1 As Integer
        Public IndexParagraph2 As Integer
        Public IndexParagraph3 As Integer
        Public IndexParagraph4 As Integer
    End Structure

    ''' <summary>
    ''' Returns, for each of the four expected texts, the number of the paragraph of shape 2 where
    ''' it appears, using the same matching rules as CheckParagraphs.
    ''' </summary>
    Private Function GetIndexParagraph(ByVal oSlide As Microsoft.Office.Interop.PowerPoint.Slide) As ParagraphCount
        Tracehelp.DebutTrace(Me.GetType.ToString(), "GetIndexParagraph")
        Dim structParagraphs As New ParagraphCount

        Try

            ' A later match overwrites an earlier one, so each field ends as the last matching
            ' paragraph number, or 0 if nothing matched. Once CheckParagraphs has passed, each
            ' text occurs once, so these are its positions.
            For paraIndex = 1 To oSlide.Shapes(2).TextFrame.TextRange.Paragraphs().Count

                ' Compter le nombre de paragraphes 1
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(paraIndex).Text.Replace(vbCr, String.Empty) = Me.Resources.GetStringValue("Var_StartText_1").Replace(vbCr, String.Empty) Then
                    structParagraphs.IndexParagraph1 = paraIndex
                End If

                ' Compter le nombre de paragraphes 2
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(paraIndex).Text.Replace(vbCr, String.Empty) = Me.Resources.GetStringValue("Var_StartText_2").Replace(vbCr, String.Empty) Then
                    structParagraphs.IndexParagraph2 = paraIndex
                End If

                ' Compter le nombre de paragraphes 3
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(paraIndex).Text.Replace(vbCr, String.Empty).IndexOf(Me.Resources.GetStringValue("Var_StartText_3").Replace(vbCr, String.Empty)) <> -1 Then
                    ' Text 3 is found by containment, as in CheckParagraphs, so its paragraph may
                    ' carry extra text.
                    structParagraphs.IndexParagraph3 = paraIndex
                End If

                ' Compter le nombre de paragraphes 4
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(paraIndex).Text.Replace(vbCr, String.Empty) = Me.Resources.GetStringValue("Var_StartText_4").Replace(vbCr, String.Empty) Then
                    structParagraphs.IndexParagraph4 = paraIndex
                End If

            Next

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "GetIndexParagraph")
            Throw
        Catch ex As Exception
            Dim winAppEx = New WindowsApplicationException("Une erreur est survenue durant la fonction GetIndexParagraph", ex)
            winAppEx.ErrorNumber = CInt(enuExceptionNumber.AU2x6214_GetIndexParagraph_Error)
            Trace.TraceError("Error : " & winAppEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "GetIndexParagraph")
            Throw winAppEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "GetIndexParagraph")

        Return structParagraphs
    End Function

    ''' <summary>
    ''' Checks that slides 1, 3, 4 and 5 each show only their title in the outline selection. It
    ''' returns False at the first slide that does not.
    ''' </summary>
    Private Function HasCollapseTitleOther2(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByRef textTitle As String, ByRef textRange As Microsoft.Office.Interop.PowerPoint.TextRange) As Boolean
        Tracehelp.DebutTrace(Me.GetType.ToString(), "HasCollapseTitleOther2")
        Try
            ' Slide 2 is skipped because it must be expanded, which HasExpandTitle2 has already
            ' checked.
            For index As Integer = 1 To 5
                If index = 2 Then
                    Continue For
                End If
                ' Selecting the slide changes the window selection, and textRange is read from it.
                ' ReInitView later restores the user's view.
                presentation.Slides(index).Select()
                textRange = My.Component.ApplicationManager.Application.ActiveWindow.Selection.TextRange
                ' textTitle is overwritten from each slide's title before use, so the value passed
                ' in has no effect, and the caller ends up holding slide 5's title and selection.
                textTitle = presentation.Slides(index).Shapes(1).TextFrame.TextRange.Text
                ' Compter les paragraphes
                If textRange.Count <> 1 Then
                    Tracehelp.FinTrace(Me.GetType.ToString(), "HasCollapseTitleOther2", "False")
                    Return False
                End If
                ' Carriage returns are removed and case is ignored. Example: title "Plan" with
                ' selection text "Plan" plus a mark passes as "plan" against "plan". A selection
                ' that also shows a body line "x" gives "planx" and fails.
                If (textTitle & vbCr).Replace(vbCr, String.Empty).ToLower <> textRange.Text.Replace(vbCr, String.Empty).ToLower Then
                    Tracehelp.FinTrace(Me.GetType.ToString(), "HasCollapseTitleOther2", "False")
                    Return False
                End If

            Next
            Tracehelp.FinTrace(Me.GetType.ToString(), "HasCollapseTitleOther2", "True")
            Return True
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "HasCollapseTitleOther2")
            Throw
        Catch ex As Exception
            Dim winAppEx = New WindowsApplicationException("Une erreur est survenue durant la fonction HasCollapseTitleOther2", ex)
            winAppEx.ErrorNumber = CInt(enuExceptionNumber.AU2x6214_HasCollapseTitleOther2_Error)
            Trace.TraceError("Error : " & winAppEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "HasCollapseTitleOther2")
            Throw winAppEx
        End Try
    End Function

    ''' <summary>
    ''' Checks the outline selection of slide 2 against its title and four body paragraphs. It
    ''' returns False when Count is neither 1 nor 2, or when Count is 1 and the texts differ.
    ''' </summary>
    Private Function HasExpandTitle2(ByVal oSlide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal oTextRange As Microsoft.Office.Interop.PowerPoint.TextRange, ByVal sTitle As String) As Boolean
        Tracehelp.DebutTrace(Me.GetType.ToString(), "HasExpandTitle2")
        Dim correctParagraph1 As String
        Dim correctParagraph2 As String
        Dim correctParagraph3 As String
        Dim correctParagraph4 As String
        Try

            ' A Count of 2 passes without any text comparison.
            If oTextRange.Count <> 1 And oTextRange.Count <> 2 Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "HasExpandTitle2", "False")
                Return False
            End If
            If oTextRange.Count = 1 Then
                ' sTitle is passed ByVal, so this assignment stays local and the caller's sTitle
                ' keeps its value.
                sTitle = oSlide.Shapes(1).TextFrame.TextRange.Text
                ' Paragraphs 1 to 4 are read directly; CheckParagraphs has already required the
                ' four texts, so the body normally holds four paragraphs at this point.
                correctParagraph1 = oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(1).Text
                correctParagraph2 = oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(2).Text
                correctParagraph3 = oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(3).Text
                correctParagraph4 = oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(4).Text
                'the title and the four paragraphs are not equal
                ' Tester le titre et les 4 premiers 
                If (sTitle & vbCr & correctParagraph1 & correctParagraph2 & correctParagraph3 & correctParagraph4 & vbCr).ToLower <> oTextRange.Text.ToLower Then
                    ' The expected text is the title, a carriage return, the four paragraph texts
                    ' as returned, then a carriage return, compared without case. Example: title
                    ' "T" and paragraphs "a", "b", "c", "d" with their marks must equal the
                    ' selection "T", "a", "b", "c", "d", each followed by a mark.
                    Tracehelp.FinTrace(Me.GetType.ToString(), "HasExpandTitle2", "False")
                    Return False
                End If
            End If
            Tracehelp.FinTrace(Me.GetType.ToString(), "HasExpandTitle2", "True")
            Return True
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "HasExpandTitle2")
            Throw
        Catch ex As Exception
            Dim winAppEx = New WindowsApplicationException("Une erreur est survenue durant la fonction HasExpandTitle2", ex)
            winAppEx.ErrorNumber = CInt(enuExceptionNumber.AU2x6214_HasExpandTitle2_Error)
            Trace.TraceError("Error : " & winAppEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "HasExpandTitle2")
            Throw winAppEx
        End Try
    End Function

    ''' <summary>
    ''' Returns the window to the slide, pane and text selection recorded at the start of Test. It
    ''' is called before each result once the checks have moved the selection.
    ''' </summary>
    Private Sub ReInitView(ByVal numSlide As Integer, ByVal activePane As Microsoft.Office.Interop.PowerPoint.Pane, ByVal activeTextRange As Microsoft.Office.Interop.PowerPoint.TextRange)
        Try
            Tracehelp.DebutTrace(Me.GetType.ToString(), "ReInitView")
            With My.Component.ApplicationManager.Application.ActiveWindow
                ' GotoSlide undoes the slide changes made by the Select calls in the checks, and
                ' the original pane is then activated again.
                .View.GotoSlide(numSlide)
                activePane.Activate()
                ' The text selection is restored only if one was captured and it still has text.
                ' AndAlso keeps .Text from being read on Nothing.
                If activeTextRange IsNot Nothing AndAlso activeTextRange.Text <> String.Empty Then
                    activeTextRange.Select()
                End If
            End With
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "ReInitView")
            Throw
        Catch ex As Exception
            Dim winAppEx = New WindowsApplicationException("Une erreur est survenue durant la fonction ReInitView", ex)
            winAppEx.ErrorNumber = CInt(enuExceptionNumber.AU2x6214_ReInitView_Error)
            Trace.TraceError("Error : " & winAppEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "ReInitView")
            Throw winAppEx
        Finally
            ' Clears only the local parameter copies; the caller's variables keep their
            ' references.
            activePane = Nothing
            activeTextRange = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "ReInitView")
    End Sub

    'End of Class
End Class
'End of Namespace
