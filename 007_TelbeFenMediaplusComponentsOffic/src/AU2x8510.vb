' Runs one graded PowerPoint exercise as a sequence of lifecycle phases that the base unit model
' calls: PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit saves the user's
' application settings into userParameters, and TestComplete restores them. Init copies the
' exercise file into the working folder and opens it, storing it in the presentation field, which
' InitComplete, PreTest and Test rely on and TestComplete clears. Test checks that the window is
' in handout master view and which tagged shapes the handout master holds, then scores 0 or 100.
' Every phase stops at its first non-Ok step and wraps unexpected exceptions with its own error
' number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools

''' <summary>
''' Overrides every lifecycle phase of AssignedUnitModel. On success, PreInit, Init, InitComplete,
''' PreTest and TestComplete hand the final result to the base implementation, while Test builds its
''' own Ok result.
''' </summary>
Friend Class AU2x8510
    Inherits AssignedUnitModel


    ''' <summary>
    ''' Error numbers run one per phase in consecutive values. Each phase's catch-all block stamps
    ''' its own value onto the WindowsApplicationException it throws, so a logged number tells which
    ''' phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x8510_preinit_error = 74531983
        AU2x8510_init_error = 74531984
        AU2x8510_initcomplete_error = 74531985
        AU2x8510_pretest_error = 74531986
        AU2x8510_test_error = 74531987
        AU2x8510_testcomplete_error = 74531988
    End Enum

    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication and holds Nothing until then. Init passes it to
    ''' SaveParamPresentation and FinalTasks, and TestComplete hands it to both restore calls, so
    ''' PreInit must run first.
    ''' </summary>
    Private userParameters As Tools.UserParameters

#Region " Objets de l'unite "

    '-	Présentation active
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#End Region

#Region " Properties "

    ''' <summary>
    ''' Retourne un GUID
    ''' </summary>
    Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Get or set cls_Path
    ''' </summary>
    ''' <value>Utilisé pour le stockage des chemins (bin path, working path, file path...)</value>
    Protected Overloads Property Paths() As Component.Paths
        Get
            ' Returns the base pioPaths field cast to Component.Paths. If the base holds a Paths
            ' object of an incompatible type, CType throws InvalidCastException.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            ' Writes to the same base field, so this class and the base model always share one
            ' Paths object.
            MyBase.pioPaths = Value
        End Set
    End Property

#End Region

#Region " PreInit "

    ''' <summary>
    ''' Returns the first non-Ok state from the install check, the dialog-box check or FinalTasks.
    ''' Common tasks and the settings backup run only after both checks pass.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim steReturnEvent As AssignedUnit.ReadyState

            '-	On test la bonne installation de l'application
            steReturnEvent = My.Component.PreInit.isApplicationInstalled(Me.Resources)

            ' FinTrace is called before every return and every throw, so each DebutTrace for this
            ' phase gets a matching end entry.
            If steReturnEvent.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return steReturnEvent
            End If

            '-	On test si il n'y a pas de boîte de dialogue ouverte
            steReturnEvent = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)

            If steReturnEvent.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return steReturnEvent
            End If

            ' Receives Nothing as its last argument, while Init later passes the real
            ' userParameters to its own FinalTasks.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            '-	On sauvegarde les parametres utilisateurs de l'application
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            '-	On libère les objets
            steReturnEvent = My.Component.PreInit.FinalTasks(Me.Resources)
            If steReturnEvent.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return steReturnEvent
            End If

        Catch jalralorEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged rather than rewrapped, which
            ' keeps the error number and stack set by the helper that raised it.
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException, so the original cause and stack travel with the
            ' phase-level error.
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de " & _
                        "pré - initialisation de la classe : " & Me.GetType.ToString, ex)

            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x8510_preinit_error
            ' The wrapped error is written to the trace listeners before it is thrown, so it is
            ' logged even if the caller swallows it.
            Trace.TraceError("Error : " & jalralorEx.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw jalralorEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success, the base PreInit decides the final state, not the Ok value returned by
        ' FinalTasks.
        Return MyBase.PreInit()
    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Copies the source file into the working folder, brings PowerPoint forward, opens the copy
    ''' into the presentation field and maximizes its window. It then records the session settings.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        '-	Debut du trace
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so the Finally block can clear it on every exit path.
        Dim Fileinfos As FileInfos

        Try
            Dim steReturnEvent As AssignedUnit.ReadyState

            '-	On teste la bonne installation d'Office
            steReturnEvent = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If steReturnEvent.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return steReturnEvent
            End If

            '-	On copie les fichiers dans le répertoire de travail
            Dim FolderInfos As New FolderInfos With
                                 {
                                     .SourceFolder = Me.Paths.SourceFilePath,
                                     .DestinationFolder = Me.Paths(Me.Resources)
                                 }

            ' File_DestinationName_1 names the working copy. openFile and PreTest's
            ' GetPresentation also rely on this key, so the copy target and the file later looked
            ' up stay the same.
            Fileinfos = New FileInfos(CType(Me.Resources, ResourceManager).GetStringValue("File_SourceName_1"),
                                      CType(Me.Resources, ResourceManager).GetStringValue("File_DestinationName_1"))

            FolderInfos.FileInfosList.Add(Fileinfos)

            ' The copy runs before openFile, so the file opened is the working copy, not the
            ' source file.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos, False)

            '-	On placera Office devant l'application MediaPlus	
            My.Component.ApplicationManager.Application.Activate()

            ' openFile receives the resource key name itself, whereas PreTest passes the looked-up
            ' string value. The window is maximized only when a presentation came back.
            Me.presentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)

            '-	On maximise la fenêtre
            If Me.presentation IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            '-	On sauvegarde les parametres de la session
            My.Component.Init.SaveParamPresentation(Me.userParameters)

            '-	On libère les objets
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)

        Catch jalralorEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase " & _
                    "d'initialisation de la classe : " & Me.GetType.ToString, ex)

            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x8510_init_error
            Trace.TraceError("Error : " & jalralorEx.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw jalralorEx
        Finally
            Fileinfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        ' Unlike the other checks, FinalTasks here is called without its result being inspected
        ' before the base Init result is returned.
        Return MyBase.Init()
    End Function

#End Region

#Region " InitComplete "

    ''' <summary>
    ''' Tags the working file and its handout master, shows slide 1 in normal view, then saves
    ''' through the FileSave ribbon command so the tags persist on disk for PreTest's TagOk check.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Created before the Try so the Finally block can release it even when tagging fails.
        Dim objectTag As New Tag
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim steReturnEvent As AssignedUnit.ReadyState

            '-	On place les tags dans le fichier de travail
            My.Component.InitComplete.CommonTasks(Me.presentation)

            '-	On place un tag dans le master
            objectTag.TagHandoutMaster(My.Component.ApplicationManager.Application.ActivePresentation)

            '-	On active la première diapo
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            '-	On enregistre le fichier
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            '-	On libère les objets
            steReturnEvent = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If steReturnEvent.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return steReturnEvent
            End If

        Catch jalralorEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase " & _
                  "d'initialisation de la classe : " & Me.GetType.ToString, ex)

            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x8510_initcomplete_error
            Trace.TraceError("Error : " & jalralorEx.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw jalralorEx
        Finally
            ' Cleared on every exit, including the early return after a non-Ok FinalTasks.
            objectTag = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region " PreTest "

    ''' <summary>
    ''' Runs its checks in order and returns the first failure: install state, fetching the working
    ''' presentation by its destination file name, whether it is active, tag presence, then SlidesOk
    ''' with an expected count of 5. PowerPoint is activated before the presentation is fetched.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim steReturnEvent As AssignedUnit.ReadyState

            '-	On teste la bonne installation d'Office
            steReturnEvent = My.Component.PreTest.CommonTasks(Me.Resources)
            If steReturnEvent.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return steReturnEvent
            End If

            '-	On se place sur Office
            My.Component.ApplicationManager.Activate(False)

            '-	On récupère la présentation de travail
            steReturnEvent = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation,
                                                     CType(Me.Resources, ResourceManager).GetStringValue("File_DestinationName_1"))
            ' The active, tag and slide checks that follow all read the presentation field handed
            ' to GetPresentation here.
            If steReturnEvent.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return steReturnEvent
            End If

            '-	On test si la présentation de travail est active
            steReturnEvent = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
            If steReturnEvent.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return steReturnEvent
            End If

            '-	On teste la présence du tag
            steReturnEvent = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
            If steReturnEvent.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return steReturnEvent
            End If

            '-	On teste la présence du bon nombre de slides dans la présentation
            steReturnEvent = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 5)
            If steReturnEvent.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return steReturnEvent
            End If

            '-	On libère les objets
            steReturnEvent = My.Component.PreTest.FinalTasks(Me.Resources)
            If steReturnEvent.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

                '-	On arrete la commande	
                Return steReturnEvent
            End If

        Catch jalralorEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de " & _
                                  "pré-test de la classe : " & Me.GetType.ToString, ex)

            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x8510_pretest_error
            Trace.TraceError("Error : " & jalralorEx.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw jalralorEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' Replaces the caller's result and grades it. Wrong answers still return an Ok state, so only
    ''' unexpected exceptions count as failures of the phase.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        ' Kept outside the Try so the Finally block can drop the COM reference on every exit.
        Dim objectWindow As Microsoft.Office.Interop.PowerPoint.DocumentWindow = Nothing
        ' One flag per expected Identite tag value. Each starts False and becomes True only when a
        ' shape with that tag is found.
        Dim boolPresence1 As Boolean = False
        Dim boolPresence2 As Boolean = False
        Dim boolPresence3 As Boolean = False
        Dim boolPresence4 As Boolean = False

        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Assigned before any check, so the caller's ByRef result is a fresh Result even when the
        ' phase later throws.
        result = New AssignedUnit.Result()

        Try
            Try
                ' If reading ActiveWindow raises a COMException, the attempt is graded as wrong
                ' (score 0, Html_Response_SRF) instead of being wrapped as a test error.
                objectWindow = My.Component.ApplicationManager.Application.ActiveWindow
            Catch ex As Runtime.InteropServices.COMException
                result.Score = 0
                result.Message = CType(Resources, ResourceManager).GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End Try

            '-	On teste si le mode est 'masque du document'
            If CType(objectWindow, Microsoft.Office.Interop.PowerPoint.DocumentWindow).ViewType <> Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewHandoutMaster Then
                ' A window in any view other than handout master gets the same Html_Response_SRF
                ' message as an unreadable window.
                result.Score = 0
                result.Message = CType(Me.Resources, ResourceManager).GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '-	On teste la présence de chaque zone dans le handout master
            For intSlideCourantTest As Integer = 1 To Me.presentation.HandoutMaster.Shapes.Count
                ' Shapes is a 1-based COM collection, hence the loop runs 1 to Count. An
                ' ArgumentOutOfRangeException from reading one shape's tag is ignored, and the
                ' loop moves to the next shape. Other exceptions reach the outer catch-all.
                Try
                    Dim strIdentity As String = Me.presentation.HandoutMaster.Shapes(intSlideCourantTest).Tags.Item("Identite")
                    ' Only the four exact values set a flag. Other values are ignored, and a
                    ' repeated value just sets its flag again.
                    Select Case strIdentity
                        Case "JALRALOR1"
                            boolPresence1 = True
                        Case "JALRALOR2"
                            boolPresence2 = True
                        Case "JALRALOR3"
                            boolPresence3 = True
                        Case "JALRALOR4"
                            boolPresence4 = True
                    End Select

                Catch ex As ArgumentOutOfRangeException
                End Try
            Next

            '-	On teste la présence de chaque zone
            If boolPresence4 Then
                ' The zone tagged JALRALOR4 is the one the learner had to remove. It is checked
                ' before the other three, so a file that still holds all four zones gets
                ' Html_Response_B, not Html_Response_C.
                result.Score = 0
                ' Html_Response_B wins over every other outcome once the JALRALOR4 tag is seen
                ' anywhere in the handout master.
                result.Message = CType(Me.Resources, ResourceManager).GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '-	On teste la présence de chaque zone
            If (Not boolPresence1) Or (Not boolPresence2) Or (Not boolPresence3) Then
                ' Reached only when JALRALOR4 is absent. For example, flags 1=True, 2=True,
                ' 3=False give Html_Response_C, while all three True falls through to the full
                ' score.
                result.Score = 0
                result.Message = CType(Me.Resources, ResourceManager).GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks need handout master view, JALRALOR1 to 3 present and JALRALOR4 absent.
            result.Score = 100
            ' Reads HtmlWellDone as a Resources property rather than through a GetStringValue key,
            ' unlike the failure messages.
            result.Message = Resources.HtmlWellDone
        Catch jalralorEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception

            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du " & _
                                         "test de la classe : " & Me.GetType.ToString, ex)

            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x8510_test_error
            Trace.TraceError("Error : " & jalralorEx.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw jalralorEx
        Finally
            objectWindow = Nothing
        End Try

        ' The third trace argument records the outcome: "Ok" here, and the response key on each
        ' early exit.
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Returns its own Ok state rather than the base Test result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region " TestComplete "

    ''' <summary>
    ''' Restores settings and closes the working file and any other open files, including those in
    ''' the working and template folders. It then quits the application when the presentation was
    ''' hidden. The order matters: the presentation settings are restored before the working file is
    ''' closed.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim steReturnEvent As AssignedUnit.ReadyState

            '-	On réalise les taches communes
            steReturnEvent = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' On any non-Ok CommonTasks state, the application settings are still restored before
            ' returning. When the state is None, open files in the working and template folders
            ' are closed first.
            If steReturnEvent.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                '-	Si presentation cachée
                If steReturnEvent.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    '-	On ferme les documents ouverts
                    Dim irs As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources),
                                                                                                Me.Paths.TemplateFolder(Me.Resources),
                                                                                                Me.Resources)

                    ' If closing those files fails, that state is returned in place of
                    ' CommonTasks' state, after the settings have been restored.
                    If irs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(UserParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return irs
                    End If
                End If

                '-	On restaure les parametres utilisateur de l'application
                My.Component.TestComplete.RestoreParamApplication(UserParameters)

                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Returns the CommonTasks state, so a None state reaches the caller even after
                ' cleanup succeeded.
                Return steReturnEvent
            End If

            '-	On restaure les parametres de la présentation
            My.Component.TestComplete.RestoreParamPresentation(UserParameters)

            '-	On ferme la présentation de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            '-	On ferme tous les autres fichiers
            steReturnEvent = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A failure here returns before RestoreParamApplication and before the folder files
            ' are closed.
            If steReturnEvent.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

                '-	On arrete la commande	
                Return steReturnEvent
            End If

            '-	On restaure les parametres utilisateur de l'application
            My.Component.TestComplete.RestoreParamApplication(UserParameters)

            '-	On ferme les documents ouverts
            steReturnEvent = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources),
                                                                    Me.Paths.TemplateFolder(Me.Resources),
                                                                    Me.Resources)
            ' A failure here returns after the user settings were restored but before
            ' QuitAppForHiddenPresentation and FinalTasks run.
            If steReturnEvent.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

                '-	On arrete la commande	
                Return steReturnEvent
            End If

            '-	On quitte l'application si c'est une présentation cachée
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            '-	On libère les objets
            steReturnEvent = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If steReturnEvent.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

                '-	On arrete la commande	
                Return steReturnEvent
            End If

        Catch jalralorEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase " & _
                                "du testcomplete de la classe : " & Me.GetType.ToString, ex)

            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x8510_testcomplete_error
            Trace.TraceError("Error : " & jalralorEx.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw jalralorEx
        Finally
            ' Runs on every exit, including the early returns, so a later PreTest or Test needs
            ' Init to open the presentation again.
            Me.presentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
