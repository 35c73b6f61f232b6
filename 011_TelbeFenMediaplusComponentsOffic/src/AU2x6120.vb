' Grades one PowerPoint exercise through the assigned-unit lifecycle: PreInit, Init, InitComplete,
' PreTest, Test, TestComplete. Each phase hands most of its work to the shared My.Component
' helpers for that phase. State passes between phases in fields: PreInit saves the user's
' application settings, Init opens a presentation if none exists, and InitComplete records the
' start time and the names of the presentations already open. Test compares the active
' presentation against that state, and TestComplete restores settings and closes files. A phase
' stops at the first helper ReadyState that is not Ok and returns it; only full success returns
' the base class result.
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools

''' <summary>
''' Expects the phases to be called in lifecycle order. Test reads dateInit set by InitComplete,
''' Init and TestComplete read userParameters set by PreInit, and TestComplete reads
''' listPresentations filled by InitComplete.
''' </summary>
Friend Class AU2x6120
Inherits AssignedUnitModel
#Region "  ******** EXCEPTIONS ********"
    ' #############################################################################################
    ' Constantes des exceptions de l'unité affectée courante
    ' !!!! Plage de numéro d'exception allouées de ~ à ~ !!!
    ' #############################################################################################
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Later members take consecutive values, so Init_Error is 22492526 and
        ''' GetDocumentDate_Error is 22492531. Each value is written to ErrorNumber only in the
        ''' general catch of the matching method.
        ''' </summary>
        AU2x6120_PreInit_Error = 22492525
        AU2x6120_Init_Error
        AU2x6120_InitComplete_Error
        AU2x6120_PreTest_Error
        AU2x6120_Test_Error
        AU2x6120_TestComplete_Error
        AU2x6120_GetDocumentDate_Error
    End Enum
#End Region

#Region "  ******** Constantes ********"
#End Region

#Region "  ******** Méthodes non statiques ********"

#Region "  ******** Properties spécifiques ********"
    ''' <summary>
    ''' Captured in PreInit, passed to SaveParamPresentation and FinalTasks in Init, and passed to
    ''' the restore calls in TestComplete. It stays Nothing if PreInit returns before capturing it.
    ''' </summary>
    Private userParameters As UserParameters
    ''' <summary>
    ''' Set to Now in InitComplete. Test fails any presentation whose document date is not strictly
    ''' later than this value.
    ''' </summary>
    Private dateInit As DateTime
    ''' <summary>
    ''' Full names of every presentation open during InitComplete, handed to CloseNewFilesCreated in
    ''' TestComplete. Nothing in this class clears the list.
    ''' </summary>
    Private listPresentations As New List(Of String)
    ''' <summary>
    ''' Holds only a presentation that Init itself added, so that InitComplete can close exactly
    ''' that one. It stays Nothing when presentations were already open, and the Finally in
    ''' TestComplete resets it.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#End Region

#Region "  ******** Constructeurs ********"

#End Region

#Region "  ******** Propriétés non statiques ********"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Overloads hides the base member of this name. It reads and writes pioPaths, which every
    ''' phase uses for its source, working and template folders.
    ''' </summary>
    Protected Overloads Property Paths() As Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region "  ******** Prototype surchargé ********"
    ''' <summary>
    ''' Méthode d'initialisation de l'unité affectée courante
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function PreInit() As ReadyState
        ' Steps run in this order: installation check, closed external dialogs, common tasks,
        ' settings capture, final tasks. The first non-Ok ReadyState is returned as is, so every
        ' later step, including the settings capture, is skipped.
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Est ce que l'application est bien installé ?
            Dim pReadyState As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If pReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return pReadyState
            End If

            ' PREALABLE : Est ce que toutes les fenêtres externes à PowerPoint sont bien fermées ?
            pReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If pReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return pReadyState
            End If

            ' Tache commune pour toutes ces unités sur PowerPoint ...
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            ' TACHE 10 : Récupérer et stocker en mémoire les paramètres de PowerPoint qui vont être utilisés 
            ' pendant l'unité affectée et qui seront restitués en phase de testcomplete afin de conserver
            ' le contexte initial de l'élève (Voir cahier de recette).
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            ' Achèvement des taches de preinit de fin d'unité
            pReadyState = My.Component.PreInit.FinalTasks(Resources)
            ' An Ok result here falls through past the Try to the base PreInit result.
            If pReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return pReadyState

            End If
        Catch pobjExp As WindowsApplicationException
            ' Errors already typed as WindowsApplicationException, including those raised by the
            ' helpers, keep their own ErrorNumber; only the trace is closed before rethrowing.
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch pobjExp As Exception
            ' Any other exception becomes a WindowsApplicationException with the original as its
            ' inner exception and error number 22492525, and is logged through Trace before being
            ' thrown.
            Dim objExp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, pobjExp)
            objExp.ErrorNumber = enuExceptionNumber.AU2x6120_PreInit_Error
            Trace.TraceError("Error : " & objExp.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objExp
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Méthode d'initialisation de l'unité affectée courante
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function Init() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim objFolderInfos As FolderInfos = Nothing
        Dim pFileInfos As FileInfos = Nothing
        Try
            ' PREALABLE : Est ce que l'application est bien installé ?
            Dim pReadyState As ReadyState = My.Component.Init.CommonTasks(Resources, Paths)

            ' When the CommonTasks result of Init is not Ok, nothing below runs: PowerPoint is not
            ' activated and no presentation is created.
            If pReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return pReadyState
            End If

            ' Préparation de l'objet FolderInfos avec la liste des dossiers et les fichiers sources à déposer lors de l'initialisation
            objFolderInfos = New FolderInfos()
            objFolderInfos.SourceFolder = Paths.SourceFilePath
            objFolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)


            ' Brings PowerPoint forward before checking whether any presentation exists.
            ApplicationManager.Application.Activate()

            'TACHE 20: Si aucune présentation n'existe, une nouvelle présentation est ouverte
            If ApplicationManager.Application.Presentations.Count = 0 Then
                ' msoTrue asks PowerPoint to show the new presentation in a window. Keeping the
                ' reference is what lets InitComplete close this one and no other.
                presentation = ApplicationManager.Application.Presentations.Add(Microsoft.Office.Core.MsoTriState.msoTrue)
            End If

            ' On renseigne quelques paramètres utiles pour l'élève notamment la vue initiale.
            ' ========================================================================================================================
            My.Component.Init.SaveParamPresentation(userParameters)

            ' Receives the same userParameters instance that PreInit captured and
            ' SaveParamPresentation was just given.
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            ' Success returns from inside the Try. The Finally below still runs on every path,
            ' including early returns and rethrows.
            Return MyBase.Init()
        Catch pobjExp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch pobjExp As Exception
            Dim objExp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, pobjExp)
            objExp.ErrorNumber = enuExceptionNumber.AU2x6120_Init_Error
            Trace.TraceError("Error : " & objExp.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objExp
        Finally
            objFolderInfos = Nothing
            pFileInfos = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Méthode d'initialisation complete de l'unité affectée courante
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function InitComplete() As ReadyState
        ' The start time and the list of open names are taken before the presentation added by
        ' Init is closed. That presentation's name is therefore in the list as well.
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Mémorisation de la date d'ouverture du document
            dateInit = Now
            ' TACHE 30 : Enregistrement d'une liste des noms de tous les documents déjà présents dans PowerPoint avant 
            ' l'ouverture par l'élève des fichiers requis par l'unité affectée.
            For Each presentationRead As Microsoft.Office.Interop.PowerPoint.Presentation In ApplicationManager.Application.Presentations
                listPresentations.Add(presentationRead.FullName)
            Next

            ' FERMETURE D UNE PRESENTATION OUVERTE POUR BLOQUER SAVE
            If Not presentation Is Nothing Then
                presentation.Close()
            End If

            ' A shared flag on the InitComplete helper, set to False before that helper's
            ' FinalTasks runs.
            My.Component.InitComplete.testSave = False

            Dim ReadyState As ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ReadyState
            End If
        Catch pobjExp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch pobjExp As Exception
            Dim objExp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, pobjExp)
            objExp.ErrorNumber = enuExceptionNumber.AU2x6120_InitComplete_Error
            Trace.TraceError("Error : " & objExp.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objExp
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' Reached only when FinalTasks returned Ok.
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Méthode de pretest de l'unité affectée courante
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function PreTest() As ReadyState
        ' Runs CommonTasks, then FinalTasks, and returns the first non-Ok state. The base PreTest
        ' result is returned only when both report Ok.
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' PREALABLE : Est ce que l'application est bien installé ?
            Dim ReadyState As ReadyState = My.Component.PreTest.CommonTasks(Resources)

            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Achèvement des taches de pretest de fin d'unité
            ReadyState = My.Component.PreTest.FinalTasks(Resources)
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If
        Catch pobjExp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch pobjExp As Exception
            Dim objExp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, pobjExp)
            objExp.ErrorNumber = enuExceptionNumber.AU2x6120_PreTest_Error
            Trace.TraceError("Error : " & objExp.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objExp
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Méthode de test de l'unité affectée courante
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState
        ' The checks are ordered so the first failing one decides the message. No presentation
        ' open gives A; the active presentation has a path gives B; the document date is not after
        ' dateInit gives B; a non-blank template gives C. Passing all four gives 100 and
        ' HtmlWellDone.
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A fresh Result replaces whatever the caller passed ByRef before any check runs, so the
        ' caller's variable is replaced even if an exception follows.
        result = New Interfaces.AssignedUnit.Result

        Try
            ' Vérifions si une présentation est ouverte
            If ApplicationManager.Application.Presentations.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A failed check still returns Ok. The ReadyState only reports that the test ran,
                ' while the grade is carried in result.Score and result.Message.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifions si la présentation est bien nommée
            If ApplicationManager.Application.ActivePresentation.Path <> "" Then
                ' A non-empty Path means the active presentation has been saved to disk. This case
                ' scores 0 with message B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifions si le document a été modifié
            If (Me.GetDocumentDate(ApplicationManager.Application.ActivePresentation) <= dateInit) Then
                ' Shares message B with the path check. Example: with dateInit at 10:00:00, a
                ' document date of 10:00:00 or earlier scores 0, while 10:05:00 moves on to the
                ' template check. A failure inside GetDocumentDate reaches the caller with the
                ' GetDocumentDate error number, because the first catch below rethrows it
                ' unchanged.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            ' Vérifions quelle est la bonne présentation créée
            Dim listBlankPresentation As New List(Of String)
            ' Var_ThemeDefault is a semicolon-separated list that is lowercased before splitting.
            ' Matching below therefore ignores case but is otherwise exact, including any spaces
            ' around entries.
            listBlankPresentation.AddRange(Resources.GetStringValue("Var_ThemeDefault").ToLower.Split(";"C))
            ' Fails only when all three conditions hold: the template name is non-empty, it is not
            ' in that list, and it is not "blank" in any case. Example: "Blank" passes, "" passes,
            ' and a name absent from the list fails with message C. VB's And evaluates every
            ' operand, so TemplateName is read all three times.
            If Not ApplicationManager.Application.ActivePresentation.TemplateName = "" And Not listBlankPresentation.Contains(ApplicationManager.Application.ActivePresentation.TemplateName.ToLower) And Not ApplicationManager.Application.ActivePresentation.TemplateName.ToLower = "blank" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every check above passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch pobjExp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch pobjExp As Exception
            Dim objExp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, pobjExp)
            objExp.ErrorNumber = enuExceptionNumber.AU2x6120_Test_Error
            Trace.TraceError("Error : " & objExp.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objExp
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Reads a built-in document property through late-bound reflection calls on the COM object, in
    ''' three steps. It gets BuiltInDocumentProperties, then the Item at index 11, then that item's
    ''' Value, which is converted with CDate.
    ''' </summary>
    Private Function GetDocumentDate(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation) As DateTime
        Tracehelp.DebutTrace(Me.GetType.ToString, "GetDocumentDate")
        Dim oBuiltIns As New Object
        Dim oValue As New Object

        Try

            oBuiltIns = presentation.GetType.InvokeMember("BuiltInDocumentProperties", Reflection.BindingFlags.GetProperty, Nothing, presentation, New Object() {})
            oValue = oBuiltIns.GetType.InvokeMember("Item", Reflection.BindingFlags.GetProperty, Nothing, oBuiltIns, New Object() {11})
            Tracehelp.FinTrace(Me.GetType.ToString, "GetDocumentDate", "oValue")
            ' CDate throws if the Value cannot be converted to a date. That exception lands in the
            ' general catch and is wrapped with error number 22492531.
            Return CDate(oValue.GetType.InvokeMember("Value", Reflection.BindingFlags.GetProperty, Nothing, oValue, New Object() {}))
        Catch pobjExp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "GetDocumentDate")
            Throw
        Catch pobjExp As Exception
            Dim objExp As New WindowsApplicationException("Une erreur est survenue durant la phase du GetDocumentDate de la classe : " & Me.GetType.ToString, pobjExp)
            objExp.ErrorNumber = enuExceptionNumber.AU2x6120_GetDocumentDate_Error
            Trace.TraceError("Error : " & objExp.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "GetDocumentDate")
            Throw objExp
        Finally
            ' The Finally runs after the Return expression has been evaluated, so clearing these
            ' references does not affect the returned date.
            oBuiltIns = Nothing
            oValue = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Méthode d'initialisation de fin de l'unité affectée courante
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function TestComplete() As ReadyState
        ' Two paths depend on the CommonTasks result. On Ok it restores presentation settings,
        ' closes the files created since InitComplete and other files, restores application
        ' settings, cleans the working and template folders, quits PowerPoint and runs FinalTasks.
        ' Otherwise it takes the short path below.
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' PREALABLE : Est ce que l'application est bien installé ?
            Dim ReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks reports None, files in the working and template folders are
                ' closed first. If that closing fails, its state is returned instead, after
                ' application settings are restored.
                If ReadyState.ReadyState = ReadyState.EnuReadyState.None Then

                    Dim myReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        ' Application settings are restored on this branch as well, so every
                        ' non-Ok CommonTasks outcome restores them before returning.
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return myReadyState
                    End If
                End If

                ' Phase 11: Reconfiguration des paramètres à leur valeur d'origine
                My.Component.TestComplete.RestoreParamApplication(userParameters)

                ' Returns the CommonTasks state, not the folder-closing state, when the closing
                ' step succeeded or was not needed.
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' Phase 9 : Reconfiguration des paramètres de la présentation
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            ' Fermeture de la présentation créée par l'élève
            My.Component.TestComplete.CloseNewFilesCreated(listPresentations, Paths.WorkingFolder(Resources))

            ' Fermeture des autres fichiers non enregistrés par l'utilisateur
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure here returns before RestoreParamApplication runs, so on this path the
            ' application settings are not restored.
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' Phase 11: Reconfiguration des paramètres à leur valeur d'origine
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' The same folder cleanup as in the None branch, run on this path only after the
            ' application settings are restored.
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' Fermeture PowerPoint
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' Achèvement des taches du test complete de fin d'unité
            ReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            ' Any non-Ok result from FinalTasks is returned instead of the base result.
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If
        Catch pobjExp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch pobjExp As Exception
            Dim objExp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, pobjExp)
            objExp.ErrorNumber = enuExceptionNumber.AU2x6120_TestComplete_Error
            Trace.TraceError("Error : " & objExp.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objExp
        Finally
            ' Runs on every exit, including early returns and exceptions, so a later run starts
            ' with no reference to a presentation from an earlier one.
            presentation = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete result is returned only when every step above reported Ok.
        Return MyBase.TestComplete()
    End Function

#End Region
#End Region
End Class
