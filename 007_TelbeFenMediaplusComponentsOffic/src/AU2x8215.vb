' Runs the PowerPoint exercise through its lifecycle phases: checking and preparing the
' application, copying a working file, opening a fresh presentation with one title slide, grading
' what the user built, then restoring settings and closing everything. The phases share state
' through fields. userParameters is saved in PreInit and later restored in TestComplete.
' listPresentation is filled in Init and later handed to CloseNewFilesCreated. The presentation
' field is reassigned by Init and GetPresentationList. Every phase closes its trace before any
' exit. Each phase returns the first non-Ok state it meets, and calls the base implementation only
' when all of its own steps succeed.
Imports PowerPointInterop = Microsoft.Office.Interop.PowerPoint
Imports OfficeCore = Microsoft.Office.Core
Imports PluginBase = TelbeFen.Mediaplus.Client.Plugin.Base

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools

Friend Class AU2x8215

    Inherits AssignedUnitModel

#Region "Variables privées"

    ''' <summary>
    ''' Paramétres utilisateur
    ''' </summary>
    ''' <remarks></remarks>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Full names of the presentations that were already open before Init created its own
    ''' presentation; TestComplete passes this list to CloseNewFilesCreated.
    ''' </summary>
    Private listPresentation As New List(Of String)

    ''' <summary>
    ''' Holds the presentation Init creates, but GetPresentationList overwrites it with each
    ''' presentation it inspects, and TestComplete clears it in its Finally block.
    ''' </summary>
    Private presentation As PowerPointInterop.Presentation = Nothing

#End Region

#Region "Constructeur"

    ''' <summary>
    ''' Constructeur
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

        MyBase.New()

    End Sub

#End Region

#Region "Implémentation des propriétés"

    ''' <summary>
    ''' Retourne l'identifiant du composant
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

#Region "Propriétés protégées"

    ''' <summary>
    ''' Chemins utilisés par le composant
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Property Paths() As Component.Paths
        Get
            ' Exposes the base field pioPaths as Component.Paths; the indexed form
            ' Paths(Resources) is what the phases use as the working destination folder.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Prétraitement"

    ''' <summary>
    ''' Méthode de prétraitement de l'exercice
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Each DebutTrace is paired with a FinTrace on every exit path, including early returns
        ' and both catch blocks, so the trace stays balanced.
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            Dim etat As AssignedUnit.ReadyState

            'On vérifie que l'application est installée
            etat = My.Component.PreInit.isApplicationInstalled(Resources)
            ' The checks run in a fixed order, and the first one that is not Ok is returned as is;
            ' later steps, including saving parameters, never run in that case.
            If (etat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return etat
            End If

            'On vérifie que la boite de dialogue est fermé
            etat = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If (etat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return etat
            End If

            'Tache commune
            Dim riAU As My.Component.PreInit.AU101 = Nothing

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, riAU)

            ' Captures the application settings before the exercise changes them; TestComplete
            ' restores them with RestoreParamApplication, so PreInit must run before the later
            ' phases.
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            etat = My.Component.PreInit.FinalTasks(Resources)
            If (etat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return etat
            End If

        Catch excpW As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")

            ' Exceptions already of the application type pass up unchanged, keeping the error
            ' number they carry.
            Throw

        Catch ex As Exception

            ' Any other exception is wrapped with this class's preinit error number and logged
            ' before it is thrown, so callers only ever see WindowsApplicationException from this
            ' phase.
            Dim excp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            excp.ErrorNumber = enuExceptionNumber.AU2x8215_preinit_error
            Trace.TraceError("Error : " & excp.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")

            Throw excp
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' Reached only when every check returned Ok, so the final state comes from the base class.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Initialisation"

    ''' <summary>
    ''' Méthode d'initialisation de l'exercice
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim fileInfos As PluginBase.Component.FileInfos

        Try

            Dim etat As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Resources, Paths)

            If (etat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                Return etat
            End If

            'Copie le fichier File_SourceName_1 dans le dossier Atelier
            Dim folderInfos As New PluginBase.Component.FolderInfos()
            folderInfos.SourceFolder = Paths.SourceFilePath
            ' The file named by File_SourceName_1 in the source folder is copied into the working
            ' folder under the File_DestinationName_1 name; Test and CheckWordDocument later look
            ' for that destination name.
            folderInfos.DestinationFolder = Paths(Resources)
            fileInfos = New PluginBase.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            PluginBase.Component.FileSystem.FileCopy(folderInfos, False)

            ' Records the presentations open before the new one is added, so TestComplete can tell
            ' them apart from files created during the exercise; the loop variable is local and
            ' does not touch the presentation field.
            For Each presentation As PowerPointInterop.Presentation In My.Component.ApplicationManager.Application.Presentations

                listPresentation.Add(presentation.FullName)

            Next

            'Force l'activation de l'appli
            My.Component.ApplicationManager.Application.Activate()

            'Créer une nouvelle présentation
            presentation = My.Component.ApplicationManager.Application.Presentations.Add(OfficeCore.MsoTriState.msoTrue)

            ' Maximizes the active window only when a presentation came back; Presentations.Add
            ' with msoTrue opens it in a visible window.
            If Not presentation Is Nothing Then

                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PowerPointInterop.PpWindowState.ppWindowMaximized

            End If

            ' Saves presentation settings into the userParameters object from PreInit;
            ' RestoreParamPresentation in TestComplete reads them back.
            My.Component.Init.SaveParamPresentation(userParameters)

            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch excpW As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")

            'Cas a risques : on traite ici
            Throw

        Catch ex As Exception

            Dim excp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            excp.ErrorNumber = enuExceptionNumber.AU2x8215_init_error
            Trace.TraceError("Error : " & excp.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")

            Throw excp
        Finally

            ' Clears the local on every exit path, including when an exception is thrown.
            fileInfos = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()

    End Function

#End Region

#Region "Préinitialisation de fin"

    ''' <summary>
    ''' Méthode de préinitialisation de fin de l'exercice
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        ' Works on the presentation of the active window, which after Init is the new maximized
        ' one; CustomLayouts.Item takes an index, so the ppLayoutTitle value is used as a position
        ' in the master's layouts, and AddSlide(1, ...) puts the slide first.
        Try

            'Sélectionner la disposition de titre
            Dim objCustLayout As PowerPointInterop.CustomLayout = My.Component.ApplicationManager.Application.ActiveWindow.Presentation.SlideMaster.CustomLayouts.Item(PowerPointInterop.PpSlideLayout.ppLayoutTitle)

            'Ajouter une diapo
            My.Component.ApplicationManager.Application.ActiveWindow.Presentation.Slides.AddSlide(1, objCustLayout)

            My.Component.InitComplete.testSave = False

            'On valide 
            Dim etat As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' The validation result decides the outcome; any state other than Ok is returned
            ' before the base InitComplete runs.
            If (etat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return etat
            End If

        Catch excpW As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")

            'Cas a risques : on traite ici
            Throw

        Catch ex As Exception

            Dim excp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            excp.ErrorNumber = enuExceptionNumber.AU2x8215_initcomplete_error
            Trace.TraceError("Error : " & excp.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")

            Throw excp
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

#End Region

#Region "Préevaluation"

    ''' <summary>
    ''' Méthode de préévaluation de l'exercice
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            'Tache commune
            Dim etat As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If (etat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return etat
            End If

            ' Activates the application through the manager between the common and final pre-test
            ' tasks.
            My.Component.ApplicationManager.Activate(False)

            etat = My.Component.PreTest.FinalTasks(Resources)
            If (etat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return etat
            End If

        Catch excpW As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")

            'Cas a risques : on traite ici
            Throw

        Catch ex As Exception

            Dim excp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)
            excp.ErrorNumber = enuExceptionNumber.AU2x8215_pretest_error
            Trace.TraceError("Error : " & excp.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")

            Throw excp
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

#End Region

#Region "Evaluation"

    ''' <summary>
    ''' Méthode d'évaluation de l'exercice
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        ' Used only to ask whether the copied destination file is still open.
        Dim dialogBox As New DialogBox

        Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")

        'Initialiser le résultat à faux
        result = New AssignedUnit.Result

        Try

            ' Grading checks run in order and stop at the first hit: destination file open gives
            ' C, no presentation open gives A, active presentation saved gives D, and failed
            ' content checks give SRF. Each of these cases scores 0 but still returns an Ok state,
            ' because the verdict travels in result.
            If dialogBox.IsWordDocumentOpened(Resources.GetStringValue("File_DestinationName_1")) = True Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")

                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ''Si aucune présentation n'est ouverte
            If My.Component.ApplicationManager.Application.Presentations.Count = 0 Then

                ' With no presentation open at all there is nothing to grade, and
                ' ActivePresentation below would have no target.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ''Si la présentation active est enregistrée
            If Not My.Component.ApplicationManager.Application.ActivePresentation.Path = String.Empty Then

                ' A non-empty Path means the active presentation has been saved to disk; the
                ' exercise expects an unsaved one.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")

                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            Dim isFoundOnePresentation As Boolean
            Dim isFoundWith2Shape As Boolean
            Dim isFoundWithLayout As Boolean

            ' Fills the three criteria flags by scanning every open presentation, not only the
            ' active one.
            GetPresentationList(isFoundOnePresentation, isFoundWith2Shape, isFoundWithLayout)

            ' All three criteria must hold; for example, a matching four-slide presentation with
            ' the wrong layout name still scores 0 with the SRF message.
            If isFoundOnePresentation = False Or isFoundWith2Shape = False Or isFoundWithLayout = False Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")

                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks are given only when none of the failing cases above returned.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch excpW As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")

            'Cas a risques : on traite ici
            Throw

        Catch ex As Exception

            Dim excp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), ex)
            excp.ErrorNumber = enuExceptionNumber.AU2x8215_test_error
            Trace.TraceError("Error : " & excp.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")

            Throw excp
        Finally

            dialogBox = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        ' Évaluation réussie
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "Postévaluation"

    ''' <summary>
    ''' Méthode de postévaluation de l'exercice
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            'Tache commune
            Dim etat As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If (etat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' Only a Fail state closes the files in the work folders. Any other non-Ok
                ' state skips straight to restoring application settings. If closing fails,
                ' application settings are restored before returning.
                If (etat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then

                    ' This branch is taken only when CommonTasks returned None. Closing the
                    ' working-folder files happens here before the application settings are
                    ' restored. Other non-Ok states go straight to the restore below.
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If (closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeState
                    End If

                End If

                ' Settings are restored on this early exit as well, so the user's application
                ' configuration is returned even when the common task fails.
                My.Component.TestComplete.RestoreParamApplication(userParameters)

                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                Return etat

            End If

            'Restaurer les paramétres de la présentation
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            'Ferme toutes les présentations créées
            My.Component.TestComplete.CloseNewFilesCreated(listPresentation, Paths(Resources))

            'S'assurer qu'aucune autre application n'est utilisée par la classe
            etat = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Presentation settings are restored and the new files are closed before this check. A
            ' non-Ok result here or from CheckWordDocument returns before RestoreParamApplication
            ' runs in this call.
            If (etat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return etat
            End If

            ' Blocks the teardown with a manual-action dialog while the copied destination file is
            ' still open.
            etat = CheckWordDocument()
            If (etat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return etat
            End If

            ' Application settings are restored only after the other files are closed and the
            ' destination file is known to be closed.
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            'Fermer tous les fichiers des dossiers de travail
            etat = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If (etat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return etat
            End If

            'Fermer l'appli
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'On valide 
            etat = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If (etat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return etat
            End If

        Catch excpW As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            'Cas a risques : on traite ici
            Throw

        Catch ex As Exception

            Dim excp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            excp.ErrorNumber = enuExceptionNumber.AU2x8215_testcomplete_error
            Trace.TraceError("Error : " & excp.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            Throw excp
        Finally

            ' Runs on every exit, so the field no longer refers to a presentation once this phase
            ' ends.
            presentation = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Méthodes privées"

    ''' <summary>
    ''' Permet d'obtenir la liste des présentations active sur l'application
    ''' </summary>
    ''' <param name="isFoundOnePresentation"></param>
    ''' <param name="isFoundWith2Shape"></param>
    ''' <param name="isFoundWithLayout"></param>
    ''' <remarks></remarks>
    Private Sub GetPresentationList(ByRef isFoundOnePresentation As Boolean, ByRef isFoundWith2Shape As Boolean, ByRef isFoundWithLayout As Boolean)

        ' The flags are reset before the Try, so any early throw leaves them False.
        Const FUNCTION_NAME As String = "GetPresentationList"
        Dim listCustLayout As New List(Of PowerPointInterop.Presentation)
        isFoundOnePresentation = False ' on initialise le critére à faux
        isFoundWith2Shape = False
        isFoundWithLayout = False
        Tracehelp.DebutTrace(Me.GetType.ToString(), FUNCTION_NAME)

        Try

            ' on compte le nombre de presentation ouverte
            Dim isPresentationsNumber As Integer = My.Component.ApplicationManager.Application.Presentations.Count

            '' on parcourt la list des présentations actives
            For i As Integer = 1 To isPresentationsNumber

                '' on affecte la présentation active à un obje présentation
                presentation = My.Component.ApplicationManager.Application.Presentations(i)

                ' alors c'est la présentation recherchée
                If presentation.Slides.Count = 4 And presentation.Path = String.Empty Then

                    ' on garde la présentation
                    isFoundOnePresentation = True
                    ' A candidate must be unsaved, with an empty Path, and have exactly four
                    ' slides. For example, with three presentations open: A unsaved with 4 slides,
                    ' B saved, and C unsaved with 3 slides, only A is kept.
                    listCustLayout.Add(presentation)

                End If

            Next

            ' Walks the candidates backwards so that RemoveAt(i) does not shift the ones still
            ' to be checked. After the walk, isFoundWith2Shape is True when at least one
            ' candidate survived.
            For i As Integer = listCustLayout.Count - 1 To 0 Step -1

                ' Inside the loop this flag only tracks the candidate being checked; its final
                ' value is set after the loop.
                isFoundWith2Shape = True

                Dim j As Integer = 1

                Do

                    ' Slides 1 to 4 are always valid here because every candidate was kept only
                    ' with exactly four slides. A candidate with shape counts 2,2,3,2 is dropped
                    ' at slide 3.
                    If listCustLayout(i).Slides(j).Shapes.Count <> 2 Then

                        listCustLayout.RemoveAt(i)
                        isFoundWith2Shape = False
                        Exit Do
                    End If

                    j = j + 1

                Loop Until j > 4

            Next

            ' True when at least one four-slide unsaved presentation had exactly two shapes on
            ' every slide.
            isFoundWith2Shape = listCustLayout.Count > 0

            ''on parcours la collection
            For Each pres As PowerPointInterop.Presentation In listCustLayout

                ' Only presentations that passed both earlier filters are searched, so a layout
                ' match on a rejected presentation does not count.
                For i As Integer = pres.SlideMaster.CustomLayouts.Count To 1 Step -1

                    ' The match ignores case because both sides are lowercased; the expected name
                    ' comes from the Var_CustomLayoutName resource.
                    If pres.SlideMaster.CustomLayouts(i).Name.ToLower = Resources.GetStringValue("Var_CustomLayoutName").ToLower Then

                        ''OK
                        isFoundWithLayout = True
                        ' Leaves only the layout loop; the outer loop goes on, but the flag stays
                        ' True once set.
                        Exit For

                    End If

                Next
            Next

        Catch excpW As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), FUNCTION_NAME)

            'Cas a risques : on traite ici
            Throw

        Catch ex As Exception

            Dim excp As New WindowsApplicationException("Une erreur est survenue durant la fonction GetPresentationList", ex)
            excp.ErrorNumber = enuExceptionNumber.AU2x8215_getpresentationlist_error
            Trace.TraceError("Error : " & excp.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString(), FUNCTION_NAME)

            Throw excp
        Finally

            ' The candidate list is dropped on every exit; the presentation field still refers to
            ' the last presentation inspected.
            listCustLayout = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), FUNCTION_NAME)

    End Sub

    ''' <summary>
    ''' Returns Ok when the copied destination file is not open. Otherwise it returns
    ''' ShowDialogAndWaitForManualAction carrying a warning message box, which makes TestComplete
    ''' stop before the settings are restored and the files are closed.
    ''' </summary>
    Private Function CheckWordDocument() As AssignedUnit.ReadyState

        Dim mBox As New PluginBase.V1.Forms.MessageBoxContent
        Dim dialogBox As New DialogBox

        Const FUNCTION_NAME As String = "CheckWordDocument"

        Tracehelp.DebutTrace(Me.GetType.ToString(), FUNCTION_NAME)

        Try

            'Si le document est ouvert
            If dialogBox.IsWordDocumentOpened(Resources.GetStringValue("File_DestinationName_1")) Then

                mBox.Message = Resources.GetStringValue("General_Message_G")
                mBox.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                mBox.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                mBox.Icon = System.Windows.Forms.MessageBoxIcon.Warning

                Tracehelp.FinTrace(Me.GetType.ToString(), FUNCTION_NAME, "ShowDialogAndWaitForManualAction")
                ' The message box content travels inside the returned state; no dialog is shown
                ' from this method.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, mBox)

            End If

            Tracehelp.FinTrace(Me.GetType.ToString(), FUNCTION_NAME, "Ok")

            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch excpW As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), FUNCTION_NAME)

            'Cas a risques : on traite ici
            Throw

        Catch ex As Exception

            Dim excp As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckWordDocument", ex)
            excp.ErrorNumber = enuExceptionNumber.AU2x8215_checkworddocument_error
            Trace.TraceError("Error : " & excp.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString(), FUNCTION_NAME)

            Throw excp
        Finally

            dialogBox = Nothing

        End Try

    End Function

#End Region

#Region "Enumérations"

    ''' <summary>
    ''' Numéros d'erreur de la classe
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' One error number per method, each assigned only in that method's catch-all block, so a
        ''' wrapped exception's number identifies which phase or helper failed.
        ''' </summary>
        AU2x8215_preinit_error = 74531670
        AU2x8215_init_error = 74531671
        AU2x8215_initcomplete_error = 74531672
        AU2x8215_pretest_error = 74531673
        AU2x8215_test_error = 74531674
        AU2x8215_testcomplete_error = 74531675
        AU2x8215_getpresentationlist_error = 74531676
        AU2x8215_checkworddocument_error = 74531677
    End Enum

#End Region

End Class
