' Runs one PowerPoint exercise through the host's lifecycle of PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, each overriding a base phase and returning a ReadyState. PreInit
' saves the application settings into userParameters. Init copies a resource file, records the
' presentations already open and opens a blank one, which InitComplete gives a first slide. Test
' scores 0 or 100 by checking Word, then the open presentations through GetPresentationList.
' TestComplete restores settings, closes files and quits PowerPoint, but stops early and hands
' back any non-Ok state, including the Word warning from CheckWordDocument.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions

''' <summary>
''' Each phase that reaches its end returns the base class's version of the same phase, so the base
''' result, not Ok, is what the host finally sees on the normal path.
''' </summary>
Friend Class AU2x6215
    Inherits AssignedUnitModel


#Region "Enum"
    ''' <summary>
    ''' One number per method, set on the WindowsApplicationException that wraps an unexpected error
    ''' there; exceptions already of that type pass through unwrapped and keep their own number.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6215_PreInit_Error = 22492645
        AU2x6215_Init_Error = 22492646
        AU2x6215_InitComplete_Error = 22492647
        AU2x6215_PreTest_Error = 22492648
        AU2x6215_Test_Error = 22492649
        AU2x6215_TestComplete_Error = 22492650
        AU2x6215_GetPresentationList_Error = 22492651
        AU2x6215_CheckWordDocument_Error = 22492652
    End Enum
#End Region

    ''' <summary>
    ''' Filled in PreInit and read by Init and TestComplete, so PreInit must run first or those
    ''' calls receive Nothing.
    ''' </summary>
    Private userParameters As Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Full names of the presentations that were open before Init added its blank one; TestComplete
    ''' passes this list to CloseNewFilesCreated. Nothing in this class clears it, so a second Init
    ''' appends the same names again.
    ''' </summary>
    Private listPresentation As New List(Of String)
    ''' <summary>
    ''' Holds the blank presentation from Init until GetPresentationList reuses it as a loop
    ''' variable; after a Test it refers to the last presentation scanned, and TestComplete resets
    ''' it to Nothing.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing


#Region "Proprietés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Hides the base property and casts the shared base field to the PowerPoint Paths type, so the
    ''' cast fails if the base holds a Paths object of another type.
    ''' </summary>
    Protected Shadows Property Paths() As Powerpoint.Component.Paths
        Get
            Return CType(MyBase.pioPaths, Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As Powerpoint.Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property
#End Region

#Region "Méthodes"
    ''' <summary>
    ''' Stops at the first check that is not Ok and returns its state unchanged, so the later tasks,
    ''' including saving the user parameters, run only after the installation and open-dialog checks
    ''' pass.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Vérification si l'application n'est pas déjà installé
            objReadyState = My.Component.PreInit.isApplicationInstalled(Resources)

            ' Every return path calls FinTrace so that each DebutTrace for this method is matched,
            ' whether the method returns early, rethrows or finishes.
            If objReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

            objReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If objReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' The saved settings are needed later by SaveParamPresentation, Init's FinalTasks and
            ' the restore calls in TestComplete.
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            objReadyState = My.Component.PreInit.FinalTasks(Resources)
            If objReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If
        Catch objException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU2x6215_PreInit_Error
            Trace.TraceError("Error : " & newException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newException
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when all three checked states were Ok.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Only Init.CommonTasks can stop this phase with a non-Ok state; the later tasks report
    ''' problems by throwing.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim sourceFolder As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim objFileRessources As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Dim objReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            objReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If objReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return objReadyState
            End If

            'Copie des fichiers dans le dossier de l'jalralor
            sourceFolder = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The copy goes from the component's source folder to the folder that Paths yields for
            ' Resources, which TestComplete later closes files in.
            sourceFolder.SourceFolder = Paths.SourceFilePath
            sourceFolder.DestinationFolder = Paths(Resources)

            'nom du fichier à recopier
            objFileRessources = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            ' Only one file pair is listed, so a single resource file is copied, renamed from
            ' File_SourceName_1 to File_DestinationName_1.
            sourceFolder.FileInfosList.Add(objFileRessources)

            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(sourceFolder, False)

            'list all presentation open in PP
            'Permet de sauvegarder toutes les présentations ouvertes dans le logiciel
            For Each openPresentation As Microsoft.Office.Interop.PowerPoint.Presentation In My.Component.ApplicationManager.Application.Presentations
                listPresentation.Add(openPresentation.FullName)
            Next

            'Activation de l'application
            My.Component.ApplicationManager.Application.Activate()

            'creation d'une présentation vide
            presentation = My.Component.ApplicationManager.Application.Presentations.Add()

            ' The window is maximized only when Add returned a presentation; InitComplete then
            ' works on ActiveWindow.Presentation, relying on this new presentation being the
            ' active one.
            If Not presentation Is Nothing Then
                'restore Pp to full screen
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde les parametres de la présentation
            My.Component.Init.SaveParamPresentation(userParameters)

            'Final Task
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch objException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU2x6215_Init_Error
            Trace.TraceError("Error : " & newException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newException
        Finally
            ' Runs on success and on failure, so both locals are released even when the copy or a
            ' PowerPoint call throws.
            sourceFolder = Nothing
            objFileRessources = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Adds one slide at position 1 of the active presentation, using the slide master layout at
    ''' the index given by the ppLayoutTitle value, so the layout is chosen by position in the
    ''' collection, not by its type; Test later requires exactly four slides.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myMasterCustomLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout

        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            '--- CODE A PLACER LORS DE L'INITIALISATION COMPLETE DE L'EXERCICE -------
            'Récupération de la première mise en page du Masque des diapositives
            myMasterCustomLayout = My.Component.ApplicationManager.Application.ActiveWindow.Presentation.SlideMaster.CustomLayouts(Microsoft.Office.Interop.PowerPoint.PpSlideLayout.ppLayoutTitle)
            'Ajout d'une nouvelle diapositive dans la présentation
            My.Component.ApplicationManager.Application.ActiveWindow.Presentation.Slides.AddSlide(1, myMasterCustomLayout)

            My.Component.InitComplete.testSave = False
            'Final Task
            Dim temp As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' Only this FinalTasks state can end the phase early; the slide is already added by
            ' then.
            temp = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If temp.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return temp
            End If

        Catch objException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU2x6215_InitComplete_Error
            Trace.TraceError("Error : " & newException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newException
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Activation runs only after CommonTasks returned Ok, and FinalTasks only after activation, so
    ''' a failed first check leaves the application untouched.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            objReadyState = My.Component.PreTest.CommonTasks(Resources)
            If objReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            My.Component.ApplicationManager.Activate(False)

            objReadyState = My.Component.PreTest.FinalTasks(Resources)
            If objReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If
        Catch objException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU2x6215_PreTest_Error
            Trace.TraceError("Error : " & newException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newException
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scoring outcomes, good or bad, always return an Ok state with the verdict held in result;
    ''' only exceptions signal a failure of the test itself.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objDialogBox As New DialogBox

        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Created before the Try, so the caller holds a Result object even when the test throws.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try
            'Vérification du document Word
            If objDialogBox.IsWordDocumentOpened(Resources.GetStringValue("File_DestinationName_1")) Then
                ' This check runs first, so an open copy of the resource document gives
                ' Html_Response_C whatever state the presentations are in.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'The presentation need to be open
            'Vérification de la (ou des) présentation(s) ouverte(s) dans PowerPoint
            If My.Component.ApplicationManager.Application.Presentations.Count = 0 Then
                ' With no presentation open there is nothing to inspect, and ActivePresentation
                ' below would have nothing to return.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'check if the active presentation is save
            If My.Component.ApplicationManager.Application.ActivePresentation.Path <> String.Empty Then
                ' A presentation that has been saved has a non-empty Path, so the active
                ' presentation must still be unsaved to pass.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            Dim isFoundOnePresentation As Boolean
            Dim isFoundWith2Shape As Boolean
            Dim isFoundWithLayout As Boolean

            'test the presentation 
            Call GetPresentationList(isFoundOnePresentation, isFoundWith2Shape, isFoundWithLayout)

            ' All three flags must be True; for example, one unsaved four-slide presentation whose
            ' slides each hold two shapes but lacking the named layout still scores 0 with
            ' Html_Response_B.
            If isFoundOnePresentation = False Or isFoundWith2Shape = False Or isFoundWithLayout = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'All is OK
            result.Score = 100
            ' Reached only when no earlier check returned, giving the full score with the shared
            ' well-done message.
            result.Message = Resources.HtmlWellDone

        Catch objException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU2x6215_Test_Error
            Trace.TraceError("Error : " & newException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newException
        Finally
            objDialogBox = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' The trace ends with "Ok" only on this full-score path; each early return above traces
        ' its own response key instead.
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' The success path restores the presentation settings, closes new and other files, checks
    ''' Word, restores the application settings, closes the folder files, quits PowerPoint and runs
    ''' FinalTasks; any step that yields a non-Ok state stops the rest.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            objReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' The inner branch runs for the None state; the application settings are restored on
            ' every path out of this block, before returning either the close result or the
            ' original state.
            If objReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On Cancel, files are closed first and application settings are restored whether
                ' or not closing succeeds. Any other non-Ok state just restores the settings and
                ' is returned.
                If objReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'close all file PP/Word in Jalralor Folder and all file in Templates Folder
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    ' If closing fails, its state is returned instead of the CommonTasks state so
                    ' the host sees why closing stopped.
                    If closeState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If

                'restore the user parameter for the application
                My.Component.TestComplete.RestoreParamApplication(userParameters)

                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'restore the user parameters for the presentation
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            'close new presentation created in list and in JALRALOR Folder
            My.Component.TestComplete.CloseNewFilesCreated(listPresentation, Paths(Resources))

            'close other file in the JALRALOR Folder it's not an assigned unit file
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Stopping here skips the Word check, both restores still pending and the quit, so a
            ' later TestComplete call starts from this point's checks again.
            If objReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'verfy the word file open before quit JALRALOR
            objReadyState = CheckWordDocument()
            ' A Word copy still open makes CheckWordDocument ask for manual action; returning now
            ' leaves the application settings unrestored and PowerPoint running until the user
            ' closes the document and the phase is run again.
            If objReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'restore the user parameter for the application
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            'close all file PP/Word in Jalralor Folder and all file in Templates Folder
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The application settings are already restored at this point, so a failure here
            ' returns with the settings back but PowerPoint still open.
            If objReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'quit the application just like a user 
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Final Task
            objReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            ' The quit has already happened, so a non-Ok FinalTasks state is returned with
            ' PowerPoint closed.
            If objReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If
        Catch objException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU2x6215_TestComplete_Error
            Trace.TraceError("Error : " & newException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newException
        Finally
            ' The field is cleared on every exit, including early returns and exceptions.
            presentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Reports through three ByRef flags: whether any unsaved presentation has four slides, whether
    ''' such a candidate has two shapes on each slide, and whether a remaining candidate has a slide
    ''' master layout named by Var_CustomLayoutName; all three start False.
    ''' </summary>
    Private Sub GetPresentationList(ByRef isFoundOnePresentation As Boolean, ByRef isFoundWith2Shape As Boolean, ByRef isFoundWithLayout As Boolean)
        Dim listPresentationId As New List(Of Microsoft.Office.Interop.PowerPoint.Presentation)

        'par default
        isFoundOnePresentation = False
        isFoundWith2Shape = False
        isFoundWithLayout = False

        Tracehelp.DebutTrace(Me.GetType.ToString, "GetPresentationList")

        Try
            'Recherche de toutes les présentations ouvertes dans PowerPoint dont le nombre de diapositives = 4
            For id As Integer = 1 To My.Component.ApplicationManager.Application.Presentations.Count
                ' The Presentations collection is 1-based, so the loop runs from 1 to Count
                ' inclusive.
                presentation = My.Component.ApplicationManager.Application.Presentations(id)

                ' A presentation qualifies only if it has exactly four slides and has never been
                ' saved; for example, with an unsaved 4-slide, a saved 4-slide and an unsaved
                ' 3-slide presentation open, only the first is kept.
                If presentation.Slides.Count = 4 And presentation.Path = String.Empty Then
                    isFoundOnePresentation = True
                    Call listPresentationId.Add(presentation)
                End If
            Next

            ' Walking the list from the end means RemoveAt(i) only shifts entries already visited,
            ' so no candidate is skipped.
            For i As Integer = listPresentationId.Count - 1 To 0 Step -1

                isFoundWith2Shape = True

                'Parcours de toutes les présentations retenues
                '4 = Nombre de diapositives
                For idSlide As Integer = 1 To 4
                    'Vérification du nombre de zones de texte dans la diapositive en cours
                    'Si différent de 2 alors suppression de la présentation des présentations retenues
                    If listPresentationId.Item(i).Slides.Item(idSlide).Shapes.Count <> 2 Then
                        ' One slide with more or fewer than two shapes removes the whole
                        ' presentation; Exit For leaves the slide loop at once, since index i no
                        ' longer refers to that presentation.
                        listPresentationId.RemoveAt(i)
                        isFoundWith2Shape = False
                        Exit For
                    End If
                Next
            Next

            ' True when at least one candidate kept two shapes on each of its slides.
            isFoundWith2Shape = listPresentationId.Count > 0

            'Check the custom layout of the master presentation
            For Each presentationItem As Microsoft.Office.Interop.PowerPoint.Presentation In listPresentationId
                ' Exit For only leaves this inner loop, so a match in any remaining candidate is
                ' enough to set the flag, and the outer loop carries on over the other candidates.
                For id As Integer = presentationItem.SlideMaster.CustomLayouts.Count To 1 Step -1
                    ' Both names are lower-cased, so the layout name matches regardless of letter
                    ' case; an empty candidate list leaves the flag False.
                    If (presentationItem.SlideMaster.CustomLayouts(id).Name.ToLower = Resources.GetStringValue("Var_CustomLayoutName").ToLower) Then
                        isFoundWithLayout = True
                        Exit For
                    End If
                Next
            Next

        Catch objException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "GetPresentationList")
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la fonction GetPresentationList", ex)
            newException.ErrorNumber = enuExceptionNumber.AU2x6215_GetPresentationList_Error
            Trace.TraceError("Error : " & newException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "GetPresentationList")
            Throw newException
        Finally
            ' Only the local list is released; the field presentation still refers to the last
            ' presentation scanned.
            listPresentationId = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "GetPresentationList")
    End Sub

    ''' <summary>
    ''' Used by TestComplete before the application is quit: if the copied document is still open in
    ''' Word, it returns a warning message for the host to show instead of continuing.
    ''' </summary>
    Private Function CheckWordDocument() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim messageB As New V1.Forms.MessageBoxContent
        Dim objDialogbox As New DialogBox

        Tracehelp.DebutTrace(Me.GetType.ToString, "CheckWordDocument")
        Try
            'Check the word file
            If objDialogbox.IsWordDocumentOpened(Resources.GetStringValue("File_DestinationName_1")) Then
                With messageB
                    .Message = Resources.GetStringValue("General_Message_G")
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning") 'Avertissement
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckWordDocument", "ShowDialogAndWaitForManualAction")
                ' The message box content travels inside the ReadyState with a
                ' ShowDialogAndWaitForManualAction state, so it is the host, not this method, that
                ' shows the dialog and waits.
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageB)
            End If

            Tracehelp.FinTrace(Me.GetType.ToString, "CheckWordDocument", "Ok")
            Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch objException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "CheckWordDocument")
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckWordDocument", ex)
            newException.ErrorNumber = enuExceptionNumber.AU2x6215_CheckWordDocument_Error
            Trace.TraceError("Error : " & newException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "CheckWordDocument")
            Throw newException
        Finally
            objDialogbox = Nothing
        End Try

    End Function
#End Region

End Class
