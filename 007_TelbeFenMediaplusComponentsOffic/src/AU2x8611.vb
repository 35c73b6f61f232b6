' Runs one graded PowerPoint exercise as six overridden phases that share state through three
' fields and need to run in order: PreInit saves application settings into userParameters, Init
' copies and opens the working presentation, InitComplete hides the signatures pane and records
' the Signatures bar's visibility, PreTest re-locates and checks the presentation, Test scores it,
' and TestComplete restores settings and closes files. Each phase returns a ReadyState, and any
' state other than Ok ends that phase at once and is passed back unchanged. Exceptions of the
' project's own WindowsApplicationException type are rethrown as they are, while any other
' exception is wrapped with that phase's number from enuExceptionNumber.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp

Friend Class AU2x8611
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then used by Init and by the restore calls in
    ''' TestComplete. It stays Nothing if PreInit returned before that line, and the later phases
    ''' then receive Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set by openFile in Init and passed to each PreTest check. Test reads it with no Nothing
    ''' check, so it relies on PreTest having returned Ok. The Finally block in TestComplete clears
    ''' it on every exit.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.Powerpoint.Presentation = Nothing
    ''' <summary>
    ''' Holds the Signatures command bar's visibility as it was before InitComplete hid it, so that
    ''' TestComplete can put back that exact value.
    ''' </summary>
    Private isVisibleSignaturePane As Boolean

#Region "Traces - Exceptions"
    ''' <summary>
    ''' Enumération de l'ensemble des numéros d'erreur de la class
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>Numéro d'erreur pour la procédure PreInit</summary>
        AU2x8611_preinit_error = 74532147
        ''' <summary>Numéro d'erreur pour la procédure Init</summary>
        AU2x8611_init_error = 74532148
        ''' <summary>Numéro d'erreur pour la procédure InitComplete</summary>
        AU2x8611_initcomplete_error = 74532149
        ''' <summary>Numéro d'erreur pour la procédure PreTest</summary>
        AU2x8611_pretest_error = 74532150
        ''' <summary>Numéro d'erreur pour la procédure Test</summary>
        AU2x8611_test_error = 74532151
        ''' <summary>Numéro d'erreur pour la procédure TestComplete</summary>
        AU2x8611_testcomplete_error = 74532152
    End Enum
#End Region

#Region " Propriétés "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name; both accessors go straight to the inherited
    ''' pioPaths field, so every Me.Paths call in this class reads and writes that storage.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region " PreInit "
    ''' <summary>
    ''' Runs three gates in order: the application is installed, no dialog box is open, and the
    ''' final tasks succeed. The application settings are saved before the last gate.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Each DebutTrace is paired with exactly one FinTrace on every exit path, including early
        ' returns and both catch blocks.
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            '------------------------------------------------------------------------
            '   Exemple d'un code dans la méthode PreInit
            '------------------------------------------------------------------------

            ' Test si l'application est installée
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
            'COMMENCEMENT Bloc de code n° 1 CONTROLER INSTALL APP
            readyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Any non-Ok state, such as None or an error state, is returned unchanged so the
            ' caller sees which gate failed, and the later gates do not run.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If
            'FIN 

            ' Test si une boite de dialogue est ouverte alors que ce n'est pas prévu - Equivalente à la fonction Control_Boite_Popup
            'COMMENCEMENT Bloc de code n° 2 Vérifie que toutes les boites de dialogue sont fermées
            readyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            ' Reached only when the installation check returned Ok.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If
            'FIN 

            'COMMENCEMENT ->premiers morceaux de code potentiellement reutilisables (bloc de code n°3)
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)
            ' Settings are captured only after both gates have passed, so an early return leaves
            ' userParameters as Nothing for the rest of the cycle.
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
            ' Only this FinalTasks result is checked here; CommonTasks and SaveParamApplication
            ' report problems only by throwing.
            readyState = My.Component.PreInit.FinalTasks(Me.Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If
            'FIN -> fin de la duplication possible

        Catch ex As Common.Exceptions.WindowsApplicationException

            ' A bare Throw keeps the helper's own error number and stack trace. Only exceptions of
            ' other types reach the wrapping branch below.
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' Wraps the unexpected exception as the inner exception, so the original cause stays
            ' visible in the trace output.
            Dim appExc As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' Each phase uses its own number, so a logged error shows which phase failed.
            appExc.ErrorNumber = enuExceptionNumber.AU2x8611_preinit_error
            Diagnostics.Trace.TraceError("Error : " & appExc.ToString)
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw appExc

        End Try

        FinTrace(Me.GetType.ToString, "PreInit")
        ' When every gate passes, the base class's PreInit result becomes the value returned.
        Return MyBase.PreInit()

    End Function
#End Region

#Region " Init "
    ''' <summary>
    ''' Copies the resource-named source file into the working folder, opens the copy, saves the
    ''' presentation settings and runs the final tasks. Only CommonTasks can end this phase early
    ''' with a non-Ok state.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so that the Finally block can reach it.
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos

        Try

            '------------------------------------------------------------------------
            '   Exemple d'un code dans la méthode Init
            '------------------------------------------------------------------------
            Dim oReadyState As client.Plugin.Base.AssignedUnit.ReadyState

            ' Tâches communes à ce projet
            'COMMENCEMENT Bloc de code n°3 commoneTask
            oReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            ' A non-Ok state from CommonTasks skips the copy, so no file is opened and
            ' presentation keeps its earlier value.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "Init")
                Return oReadyState
            End If
            'FIN 

            Dim oFolderInfos As New Client.Plugin.Base.Component.FolderInfos
            ' Source and destination folders both come from Paths; the destination depends on
            ' Resources through WorkingFolder.
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
            ' The resource key File_DestinationName_1 names the copy here and is used again for
            ' openFile below and for GetPresentation in PreTest, so all three refer to the same
            ' file.
            oFileInfos = New Client.Plugin.Base.Component.FileInfos( _
              Me.Resources.GetStringValue("File_SourceName_1"), _
              Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            'COMMENCEMENT Bloc de code n°4 : copier fichier - Copie de fichiers
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)
            'FIN 

            'COMMENCEMENT Bloc de code n°5 - ouvrir fichier
            My.Component.ApplicationManager.Application.Activate()
            ' openFile receives the resource key rather than the resolved name and looks the name
            ' up itself.
            presentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)
            ' If openFile returns Nothing, the window is not maximized but Init still carries on
            ' to SaveParamPresentation and the base Init, with no error raised here.
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If
            ' Uses the userParameters captured in PreInit; if that phase returned early, Nothing
            ' is passed.
            My.Component.Init.SaveParamPresentation(userParameters)
            'FIN

            'COMMENCEMENT Bloc de code n°7 - FinalTasks Init
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)
            'FIN

        Catch ex As Common.Exceptions.WindowsApplicationException

            FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim appExc As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appExc.ErrorNumber = enuExceptionNumber.AU2x8611_init_error
            Diagnostics.Trace.TraceError("Error : " & appExc.ToString)
            FinTrace(Me.GetType.ToString, "Init")
            Throw appExc

        Finally
            ' Runs on every exit, including the rethrow branches.
            oFileInfos = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function
#End Region

#Region " InitComplete "
    ''' <summary>
    ''' Ensures the active presentation's signatures pane ends up hidden, hides the Signatures
    ''' command bar after recording its visibility, and then runs the final tasks.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim tag As New Tools.Tag
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            '------------------------------------------------------------------------
            '   Exemple d'un code dans la méthode InitComplete
            '------------------------------------------------------------------------

            'COMMENCEMENT Bloc de code n°8 - InitComplete

            If Not My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("FileViewDigitalSignatures") Then

                'affiche et ferme le panel de type signature
                My.Component.ApplicationManager.Application.ActivePresentation.Signatures.ShowSignaturesPane = True

                ' When the digital-signatures control is not pressed, the pane is opened and then
                ' closed at once; when it is pressed, it is only closed. Either way
                ' ShowSignaturesPane is False afterwards.
                My.Component.ApplicationManager.Application.ActivePresentation.Signatures.ShowSignaturesPane = False

            Else

                My.Component.ApplicationManager.Application.ActivePresentation.Signatures.ShowSignaturesPane = False

            End If

            ' The value has to be read before the next line changes it; TestComplete writes this
            ' saved value back.
            isVisibleSignaturePane = My.Component.ApplicationManager.Application.CommandBars.Item("Signatures").Visible
            If isVisibleSignaturePane Then
                ' The bar is only touched when it was visible, so a bar that was already hidden is
                ' left alone.
                My.Component.ApplicationManager.Application.CommandBars.Item("Signatures").Visible = False
            End If
            ' The shared testSave flag is reset to False on every InitComplete before the final
            ' tasks run.
            My.Component.InitComplete.testSave = False
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' The only ReadyState checked in this phase; errors in the pane and bar steps can only
            ' surface as exceptions.
            readyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "InitComplete")
                Return readyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim appExc As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appExc.ErrorNumber = enuExceptionNumber.AU2x8611_initcomplete_error
            Diagnostics.Trace.TraceError("Error : " & appExc.ToString)
            FinTrace(Me.GetType.ToString, "InitComplete")

            Throw appExc

        Finally

        End Try

        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function
#End Region

#Region " PreTest "
    ''' <summary>
    ''' Chains five checks in a fixed order: the common tasks, locating the presentation, checking
    ''' that it is active, checking its tag, and the final tasks. The first check that is not Ok is
    ''' returned and the rest are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            '------------------------------------------------------------------------
            '   Exemple d'un code dans la méthode PreTest
            '------------------------------------------------------------------------
            'COMMENCEMENT Bloc de code n°9 -precommontesk -
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Runs before the application is activated, so a failure here leaves the application
            ' window as it was.
            readyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            My.Component.ApplicationManager.Activate(False)
            ' Looks up the working copy by the same destination name used in Init. The later
            ' checks both take the presentation field, so this step has to come first.
            readyState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            ' Ensures that the presentation which Test reads is the one the user is working in.
            readyState = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            ' Tag validation on the presentation; a failure here stops the run before Test reads
            ' it.
            readyState = My.Component.PreTest.TagOk(Me.Resources, presentation)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            readyState = My.Component.PreTest.FinalTasks(Me.Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            'FIN

        Catch ex As Common.Exceptions.WindowsApplicationException

            FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim appExc As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            appExc.ErrorNumber = enuExceptionNumber.AU2x8611_pretest_error
            Diagnostics.Trace.TraceError("Error : " & appExc.ToString)

            FinTrace(Me.GetType.ToString, "PreTest")
            Throw appExc

        End Try

        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function
#End Region

#Region " Test "
    ''' <summary>
    ''' Result is always replaced by a new object, so the caller never sees stale values. The
    ''' ReadyState is Ok whenever the checks finish, and the pass or fail outcome is carried only in
    ''' result.Score and result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "Test")
        ' Assigned before the Try so that a thrown exception still leaves the caller with a fresh,
        ' empty Result.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            '------------------------------------------------------------------------
            '   Exemple d'un code dans la méthode Test
            '------------------------------------------------------------------------

            ' Acceptable scenarios - Numérotez-les pour vous y repérer et indiquez les clairement ce qu'ils font :
            'COMMENCEMENT scénarios acceptable

            With presentation

                ' Checked first, so a presentation that is not marked final scores 0 with
                ' Html_Response_B whatever signatures it has.
                If Not .Final Then

                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")
                    FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                End If

                ' Any signature, even one, fails the exercise. For example, Final True with Count
                ' 1 gives 0 and Html_Response_SRF, while Final True with Count 0 falls through to
                ' 100.
                If .Signatures.Count <> 0 Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                    FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                End If

                ' Reached only when the presentation is final and has no signatures.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone

            End With

        Catch ex As Common.Exceptions.WindowsApplicationException

            FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim appExc As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            appExc.ErrorNumber = enuExceptionNumber.AU2x8611_test_error
            Diagnostics.Trace.TraceError("Error : " & appExc.ToString)
            FinTrace(Me.GetType.ToString, "Test")
            Throw appExc

        End Try

        ' Returns a ReadyState built here; unlike the other phases, this one does not call the
        ' base Test.
        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)


    End Function
#End Region

#Region " TestComplete "
    ''' <summary>
    ''' Restores the user's settings, closes the working files, quits a hidden application and runs
    ''' the final tasks. Each non-Ok state returns at once, and the Finally block clears
    ''' presentation however the method exits.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            '------------------------------------------------------------------------
            '   Exemple d'un code dans la méthode TestComplete
            '------------------------------------------------------------------------
            'COMMENCEMENT Bloc de code n°10a testcomplete
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' A None state is handled as a special case before returning; any other non-Ok state
            ' only restores the application settings.
            readyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' For None, files in the working and template folders are closed first; a failure
                ' there is returned in place of the None state.
                If readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim closeReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
                    closeReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    ' If closing fails, RestoreParamApplication is called before its state is
                    ' returned.
                    If closeReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        ' The settings are restored before the close failure is returned, so this
                        ' early exit leaves the application as it was before PreInit.
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState
                    End If

                End If
                ' Reached for every non-Ok CommonTasks state, including None when the close
                ' succeeded. In that case the original None state is returned.
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If
            'FIN :

            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            ' Writes back the visibility recorded in InitComplete; if InitComplete never ran, the
            ' field's default of False hides the bar.
            My.Component.ApplicationManager.Application.CommandBars.Item("Signatures").Visible = isVisibleSignaturePane

            'COMMENCEMENT Bloc de code n°12 CloseWorkingFiles
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            'FIN

            'COMMENCEMENT Bloc de code 14 Fermeture des fichiers qui n'ont rien à voir avec la ppt ouverte
            readyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A failure here returns before the application settings are restored.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If
            'END
            My.Component.TestComplete.RestoreParamApplication(userParameters)
            ' Runs the same folder-wide close as the None branch, this time after the application
            ' settings have been restored.
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If
            'FIN :

            'quit the app if the app was invisible
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' Dernière chose à faire pour compléter un Test

            readyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            ' The last gate; when it is Ok, the base TestComplete supplies the value that is
            ' returned.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim appExc As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            appExc.ErrorNumber = enuExceptionNumber.AU2x8611_testcomplete_error
            Diagnostics.Trace.TraceError("Error : " & appExc.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw appExc

        Finally

            ' Runs even after early returns, so Test has no presentation until a new Init or
            ' PreTest sets it again.
            presentation = Nothing

        End Try

        FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function
#End Region

End Class
