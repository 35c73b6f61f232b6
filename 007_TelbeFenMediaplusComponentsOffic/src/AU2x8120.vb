' Grades one PowerPoint exercise inside the assigned-unit lifecycle. Each overridden phase calls
' the shared My.Component helpers for its stage, returns at once with the first non-Ok ready
' state, and otherwise hands off to the base implementation. State flows between phases through
' the fields: user parameters saved in PreInit are reused in Init and restored in TestComplete;
' the time and open-file snapshot taken in InitComplete feed Test and TestComplete; a blank
' presentation added in Init is closed in InitComplete. Test scores 0 or 100 from the open
' presentations, the active presentation's path and document date, and its template name. Other
' exceptions are wrapped in WindowsApplicationException with a per-method number from
' enuExceptionNumber, while a WindowsApplicationException passes through unchanged.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools

Friend Class AU2x8120
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication. Init passes it to SaveParamPresentation and
    ''' FinalTasks, and TestComplete restores from it, so PreInit must run first or Nothing is
    ''' passed along.
    ''' </summary>
    Dim userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set in InitComplete, and Test fails any active presentation whose document date is not later
    ''' than this. If InitComplete never ran, it keeps DateTime's default minimum, so any readable
    ''' document date passes that check.
    ''' </summary>
    Dim dateInit As DateTime
    ''' <summary>
    ''' Full names of the presentations open at InitComplete, handed to CloseNewFilesCreated in
    ''' TestComplete. The list is only ever appended to in this class.
    ''' </summary>
    Dim listPresentations As New List(Of String)
    ''' <summary>
    ''' Set only when Init had to add a presentation because none was open. InitComplete closes it,
    ''' and TestComplete clears the reference in its Finally.
    ''' </summary>
    Dim presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    ''' <summary>
    ''' Returns the ID of the Assigned Unit
    ''' </summary>
    ''' <returns>ID of the Assigned Unit</returns>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base field pioPaths. CType throws InvalidCastException if that field
    ''' holds another type, and each phase would then wrap that error with its own number.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Method launched before the startup of the AssignedUnit
    ''' </summary>
    ''' <returns>Ready state</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit below calls FinTrace with the same method name, so each DebutTrace is closed,
        ' including the early returns and both catch branches.
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim ready As AssignedUnit.ReadyState
            'vérifier que c'est la bonne version de l'application et bloquer sinon
            ready = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Each check returns its non-Ok state immediately. Later steps, such as saving user
            ' parameters, are then skipped and userParameters keeps its previous value.
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ready
            End If

            'verifier qu'aucune boite de dial n'est ouverte sinon on la ferme apres sauvegarde
            ready = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ready
            End If

            'Tache Commune de Preinit
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName(), Resources, Paths, Nothing)

            'save des parametres utilisateur
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            ready = My.Component.PreInit.FinalTasks(Resources)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ready
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' An already-classified WindowsApplicationException is rethrown as is, so its own
            ' error number survives. Only other exceptions get AU2x8120_preinit_error.
            Throw
        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU2x8120_preinit_error
            Trace.TraceError("Error : " + AppEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw AppEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every helper returned Ok, and the base class then decides the final
        ' ready state.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Method launched after the startup of the AssignedUnit
    ''' </summary>
    ''' <returns>Ready state</returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            Dim ready As AssignedUnit.ReadyState
            'Tache Commune (ouverture,...)
            ready = My.Component.Init.CommonTasks(Resources, Paths)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return ready
            End If
            ' initialisation application
            Dim folderInfos As New Client.Plugin.Base.Component.FolderInfos()

            folderInfos.SourceFolder = Paths.SourceFilePath   'on sauvegarde le dossier source
            folderInfos.DestinationFolder = Paths.WorkingFolder(Resources)  'on sauvegarde le dossier de destination

            'on met powerpoint au premier plan 
            My.Component.ApplicationManager.Application.Activate()
            ' A blank presentation is added only when none is open. It is kept in the presentation
            ' field so that InitComplete can close it again after taking the snapshot.
            If My.Component.ApplicationManager.Application.Presentations.Count = 0 Then
                presentation = My.Component.ApplicationManager.Application.Presentations.Add()
            End If

            'save des parametres utilisateur
            My.Component.Init.SaveParamPresentation(userParameters)
            ' FinalTasks receives the same userParameters captured in PreInit and just passed to
            ' SaveParamPresentation.
            ready = My.Component.Init.FinalTasks(Resources, Paths, userParameters)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return ready
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex
        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU2x8120_init_error
            Trace.TraceError("Error : " + AppEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw AppEx
        Finally
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Method launched before the startup of the AssignedUnit
    ''' </summary>
    ''' <returns>ReadyState.Ready if all is ok</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'date init
            dateInit = Now()

            'sauvegarde des fichiers ouverts
            For Each openPresentation As Microsoft.Office.Interop.PowerPoint.Presentation In My.Component.ApplicationManager.Application.Presentations
                ' The snapshot is taken before the blank presentation from Init is closed, so that
                ' presentation's full name is in the list too.
                listPresentations.Add(openPresentation.FullName)
            Next

            If Not presentation Is Nothing Then
                presentation.Close()
            End If

            'on met à jour la propriété de sauvegarde des documents
            My.Component.InitComplete.testSave = False

            'Tache Commune de InitComplete

            Dim ready As AssignedUnit.ReadyState
            ' Runs after testSave is reset and the snapshot and dateInit are in place, so a non-Ok
            ' result here still leaves them set for Test and TestComplete.
            ready = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ready
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU2x8120_initcomplete_error
            Trace.TraceError("Error : " + AppEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw AppEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Method launched before the test of the AssignedUnit
    ''' </summary>
    ''' <returns>The ready state</returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim ready As AssignedUnit.ReadyState

            'Tache commune de PreTest
            ready = My.Component.PreTest.CommonTasks(Resources)
            ' Both helper results gate this phase: the first non-Ok state is returned, and
            ' MyBase.PreTest is not called.
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ready = My.Component.PreTest.FinalTasks(Resources)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU2x8120_pretest_error
            Trace.TraceError("Error : " + AppEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw AppEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Method launched for the test of the AssignedUnit
    ''' </summary>
    ''' <returns>The ready state</returns>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is ByRef and replaced before any check, so the caller always gets a fresh Result,
        ' even when an exception is thrown later.
        result = New AssignedUnit.Result

        Try

            ' The grade travels in result.Score and result.Message, and the returned state is Ok
            ' for pass and fail alike. Checks run in order, and the first failing one decides the
            ' message.
            If My.Component.ApplicationManager.Application.Presentations.Count = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'on cherche si on a sauvegardé le document
            If My.Component.ApplicationManager.Application.ActivePresentation.Path <> "" Then
                ' A non-empty Path on the active presentation ends grading here with score 0 and
                ' response B, the same message the date check below uses.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' GetDocumentDate reads item 11 of the built-in document properties. A value equal to
            ' or earlier than dateInit also gives response B. For example, with dateInit at
            ' 10:00:00, a document date of 10:00:00 fails and 10:00:01 goes on to the theme check.
            If GetDocumentDate(My.Component.ApplicationManager.Application.ActivePresentation) <= dateInit Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'on teste le theme
            Dim listTheme As New List(Of String)
            ' Var_ThemeDefault is a semicolon-separated list lowercased before splitting, so the
            ' match against TemplateName ignores case. For example, "Alpha;Beta" becomes ["alpha",
            ' "beta"].
            listTheme.AddRange(Resources.GetStringValue("Var_ThemeDefault").ToLower().Split(";"c))
            ' Fails only when all three conditions hold, and And evaluates every operand: a
            ' template name is set, it is not in the list, and it is not "blank". With the list
            ' ["alpha", "beta"], "Gamma" fails with response C, while "BETA", "Blank" or an empty
            ' name pass.
            If My.Component.ApplicationManager.Application.ActivePresentation.TemplateName <> "" And _
                Not listTheme.Contains(My.Component.ApplicationManager.Application.ActivePresentation.TemplateName.ToLower()) And _
                My.Component.ApplicationManager.Application.ActivePresentation.TemplateName.ToLower() <> "blank" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks only after the presence, path, date and template checks have all passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            ' This also catches the WindowsApplicationException raised by GetDocumentDate, so a
            ' failed date read surfaces with AU2x8120_getdocumentdate_error rather than the test
            ' error number.
            Throw
        Catch ex As Exception
            'S'il y un problème, message d'erreur avec le numéro
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU2x8120_test_error
            Trace.TraceError("Error : " + AppEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw AppEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Unlike the other phases, Test returns Ok directly instead of calling the base
        ' implementation.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Method launched after the test of the AssignedUnit
    ''' </summary>
    ''' <returns>The ready state</returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim ready As AssignedUnit.ReadyState
            'Tache Commune de TestComplete
            ready = My.Component.TestComplete.CommonTasks(Resources)
            ' When CommonTasks is not Ok, none of the file-closing steps after this block run,
            ' whichever branch below is taken.
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only on TestFailed are the files in the JALRALOR folders closed. Every non-Ready
                ' state then restores the application settings, but not the presentation settings.
                If ready.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'on ferme tous les fichiers des dossiers JALRALOR
                    Dim ready2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    ' If closing those files fails, ready2 is returned in place of the CommonTasks
                    ' state, after the same application restore.
                    If ready2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ready2
                    End If
                End If
                'restore des parametres utilisateur
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

            'restore des parametres utilisateur
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            'on ferme les fichiers créés au cours du test
            My.Component.TestComplete.CloseNewFilesCreated(listPresentations, Paths.WorkingFolder(Resources))

            ' Runs after the presentation parameters are restored and the files outside the
            ' InitComplete snapshot are handled. Its state gates the application restore and the
            ' JALRALOR cleanup that follow.
            ready = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

            ' restore des parametres utilisateur
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            'on ferme tous les fichiers des dossiers JALRALOR
            ready = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

            'on test si l'application n'est plus visible afin de la fermer
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' Reached only after the application may have been quit for a hidden presentation. Its
            ' state is the last gate before MyBase.TestComplete.
            ready = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU2x8120_testcomplete_error
            Trace.TraceError("Error : " + AppEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw AppEx
        Finally
            ' Finally runs on every exit, including the early Return statements and rethrows, so
            ' the reference from Init is dropped however the phase ends.
            presentation = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Permet d'obtenir la date du document
    ''' </summary>
    ''' <param name="presentation">document</param>
    ''' <returns>date</returns>
    Private Function GetDocumentDate(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation) As DateTime

        Tracehelp.DebutTrace(Me.GetType.ToString, "GetDocumentDate")

        Dim oDocument As Object
        Dim oValue As Object

        Try

            ' The property chain is read through late-bound reflection on the COM object: first
            ' BuiltInDocumentProperties, then its Item at index 11, then that item's Value.
            oDocument = presentation.GetType.InvokeMember("BuiltInDocumentProperties", System.Reflection.BindingFlags.GetProperty, Nothing, presentation, New Object() {})
            oValue = oDocument.GetType.InvokeMember("Item", System.Reflection.BindingFlags.GetProperty, Nothing, oDocument, New Object() {11})

            Tracehelp.FinTrace(Me.GetType.ToString, "GetDocumentDate", "oValue")

            ' CDate converts the returned Value. A value that cannot be converted to a date
            ' throws, and the generic catch below wraps it with AU2x8120_getdocumentdate_error.
            Return CDate(oValue.GetType.InvokeMember("Value", System.Reflection.BindingFlags.GetProperty, Nothing, oValue, New Object() {}))

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "GetDocumentDate")
            Throw
        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du GetDocumentDate de la classe : " + Me.GetType.ToString, ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU2x8120_getdocumentdate_error
            Trace.TraceError("Error : " + AppEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "GetDocumentDate")
            Throw AppEx
        Finally
            ' Drops the local references to the COM property objects on every exit, success
            ' included.
            oDocument = Nothing
            oValue = Nothing
        End Try

    End Function

#Region " Enumérations "
    ''' <summary>
    ''' Enumération regroupant les numéros des exceptions de cette classe
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        '__________________Méthodes Public________________________
        AU2x8120_preinit_error = 74531549
        ''' <summary>
        ''' The numbers run consecutively, one per overridden phase in lifecycle order, so a thrown
        ''' error identifies the phase that wrapped it.
        ''' </summary>
        AU2x8120_init_error = 74531550
        AU2x8120_initcomplete_error = 74531551
        AU2x8120_pretest_error = 74531552
        AU2x8120_test_error = 74531553
        AU2x8120_testcomplete_error = 74531554

        ''' <summary>
        ''' This number is used only by the private GetDocumentDate, so a failure inside Test can
        ''' carry it instead of AU2x8120_test_error.
        ''' </summary>
        AU2x8120_getdocumentdate_error = 74531555
    End Enum
#End Region

End Class
