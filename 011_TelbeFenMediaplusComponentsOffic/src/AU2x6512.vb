' Runs a PowerPoint exercise through its lifecycle. It copies an exercise file and opens it,
' checks that the learner's presentation is ready to be graded, then scores how the learner
' divided it into sections. Afterwards it restores the saved settings and closes the files. The
' phases share two fields: userParams, which PreInit fills and Init and TestComplete read, and
' presentation, which Init opens, PreTest and Test use, and TestComplete clears. Each phase stops
' at the first helper that returns a state other than Ok and passes that state back to the caller.
' Otherwise it ends by calling the base implementation. Unexpected exceptions are wrapped with an
' error number for that phase.
#Region " Imports "
Imports TelbeFen.Common.Exceptions
Imports MsPowerPoint = Microsoft.Office.Interop.PowerPoint
Imports Mscore = Microsoft.Office.Core
Imports AssignedUnit = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Interfaces = TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports BaseComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports UserParameters = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.UserParameters
#End Region


Friend Class AU2x6512
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Preferences captured by SaveParamApplication in PreInit. Init saves the presentation
    ''' settings into it, and TestComplete restores both the application and presentation settings
    ''' from it. It stays Nothing if PreInit returns before reaching that call.
    ''' </summary>
    Private userParams As UserParameters

#Region " Variables Globales "
    ' Objet Présentation
    Private presentation As MsPowerPoint.Presentation = Nothing

#End Region

#Region " Interface utilisateur "
    ''' <summary>
    ''' Retourne un guid indiquant la version et le type de l'unité
    ''' </summary>
    ''' <value />
    ''' <remarks />
    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property
#End Region

#Region " Phase de pré_initialisation "
    ''' <summary>
    ''' Définit les actions à effectuer lors de la phase préliminaire d'initialisation
    ''' </summary>
    ''' <returns />
    ''' <remarks />
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every start trace here is matched by a FinTrace on each exit path, including early
        ' returns and both catch blocks, so any new return added to this method must call FinTrace
        ' first.
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")


        Try


            ' First gate: if the application is not installed, its non-Ok state is returned
            ' unchanged and no later step runs.
            Dim tmpReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)

            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return tmpReadyState
            End If

            ' Reached only when the application is installed. A dialog box that is still open
            ' blocks the phase the same way.
            tmpReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)

            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return tmpReadyState
            End If


            ' Creation de la classe parametre des preferences utilisateurs
            '----------------------------------------------------------------
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            ' The preferences are stored before FinalTasks runs, so userParams is set even when
            ' FinalTasks then returns a non-Ok state.
            Me.userParams = My.Component.PreInit.SaveParamApplication(Me.Resources)


            tmpReadyState = My.Component.PreInit.FinalTasks(Me.Resources)

            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return tmpReadyState
            End If

        Catch ex As WindowsApplicationException
            ' Exceptions already of this type are rethrown with a bare Throw, which keeps their
            ' original error number and stack. Only other exception types are wrapped below.
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit error number, logged through Trace,
            ' and thrown so the caller sees one exception type.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6512_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Only when every gate returned Ok does the phase defer to the base class for its final
        ' state.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Views the inherited pioPaths field as Component.Paths. DirectCast throws an
    ''' InvalidCastException if the field holds a different type. The setter stores the value
    ''' without any check.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return DirectCast(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region " Phase d'initialisation "
    ''' <summary>
    ''' Définit les actions à effectuer lors de la phase d'initialisation
    ''' </summary>
    ''' <returns />
    ''' <remarks />
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Both locals are declared outside the Try block so that the Finally clause can clear them
        ' on every exit.
        Dim tplFolder As BaseComponent.FileInfos
        Dim pioFolderInfos As BaseComponent.FolderInfos

        Try


            'Vérifie si les répertoires souhaités par l'UA existent...
            'Si ces répertoires n'existent pas, ils sont créés
            'Puis, recopie tous les fichiers dont-on à besoin
            '----------------------------------------------------------------
            Dim tmpReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)

            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return tmpReadyState
            End If

            ' Builds a single-file copy job: the file named by File_SourceName_1 in SourceFilePath
            ' is copied into the destination folder given by Paths(Resources) under the name
            ' File_DestinationName_1.
            pioFolderInfos = New BaseComponent.FolderInfos()
            pioFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            tplFolder = New BaseComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            pioFolderInfos.FileInfosList.Add(tplFolder)

            BaseComponent.FileSystem.FileCopy(pioFolderInfos, False)



            ' On active l'application PowerPoint
            My.Component.ApplicationManager.Application.Activate()

            ' Charge la présentation d'exercice
            Me.presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Mscore.MsoTriState.msoFalse, Mscore.MsoTriState.msoFalse, Mscore.MsoTriState.msoTrue)

            ' The Open call above takes the copied file by its destination name and opens it
            ' read-write, not as untitled, and with a window. The active window is maximized only
            ' when Open returned a presentation object.
            If Not (Me.presentation Is Nothing) Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MsPowerPoint.PpWindowState.ppWindowMaximized

            ' Must follow the Open call and relies on userParams from PreInit to record the
            ' presentation settings that TestComplete restores later.
            My.Component.Init.SaveParamPresentation(Me.userParams)

            'Spécifique à l'UA
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParams)

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6512_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' Runs on every exit, including the early return and both rethrows, so the copy
            ' descriptors are never kept after Init.
            pioFolderInfos = Nothing
            tplFolder = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region " Phase de post_initialisation "
    ''' <summary>
    ''' Définit les actions à effectuer lors de la phase de post-initialisation.
    ''' </summary>
    ''' <returns />
    ''' <remarks />
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")


        Try
            ' Prepares the opened presentation first. The steps that follow then select the first
            ' slide in normal view and save the file through the FileSave ribbon command before
            ' the unit-specific final tasks run.
            My.Component.InitComplete.CommonTasks(Me.presentation)


            'Met le focus sur la première slide de la présentation             
            My.Component.InitComplete.ActiveSlide(MsPowerPoint.PpViewType.ppViewNormal, 1, True)

            ' On sauvegarde le fichier
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")


            'Spécifique à l'UA
            Dim tmpReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)

            ' A non-Ok state from the final tasks is returned as is. By this point the file has
            ' already been saved.
            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return tmpReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6512_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region " Phase de pré_test "
    ''' <summary>
    ''' Définit les actions à effectuer lors de la phase de pré-test.
    ''' </summary>
    ''' <returns />
    ''' <remarks />
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")


        Try


            ' The gates below run in a fixed order: common tasks, then application focus, then
            ' locating the presentation. Only after that come the active, tag, slide and final
            ' checks. The first one that is not Ok ends the phase.
            Dim tmpReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If


            'Donne le focus à l'application avant de commencer le test
            My.Component.ApplicationManager.Activate(False)


            ' Locates the presentation named File_DestinationName_1 using the current presentation
            ' field. The checks that follow all use Me.presentation.
            tmpReadyState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, Me.Resources.GetStringValue("File_DestinationName_1"))

            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If


            'Vérifie si le fichier exemple est actif
            tmpReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)

            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If


            'On verifie la présence du TAG
            tmpReadyState = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)

            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If


            ' The slide check receives the literal 7 together with the presentation.
            tmpReadyState = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 7)

            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If


            'Spécifique à l'UA
            tmpReadyState = My.Component.PreTest.FinalTasks(Me.Resources)

            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6512_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region " Phase de test "
    ''' <summary>
    ''' Only the first member has an explicit value. Each following member is one higher, so
    ''' Init_Error is 22492969, InitComplete_Error is 22492970, PreTest_Error is 22492971,
    ''' Test_Error is 22492972 and TestComplete_Error is 22492973.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6512_PreInit_Error = 22492968
        AU2x6512_Init_Error
        AU2x6512_InitComplete_Error
        AU2x6512_PreTest_Error
        AU2x6512_Test_Error
        AU2x6512_TestComplete_Error
    End Enum
    ''' <summary>
    ''' Définit les actions à effectuer pour tester la réponse proposée par l'apprenant.
    ''' </summary>
    ''' <param name="result" />
    ''' <returns />
    ''' <remarks />
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Test reads Me.presentation directly, so it relies on an earlier phase having set it.
        ' TestComplete clears it.
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        'Réinitialisation du resultat
        result = New Interfaces.AssignedUnit.Result

        Try
            ' Grading stops at the first failed rule: no sections gives A, any count other than
            ' two gives B, a second section that does not start on slide 5 gives C, and a second
            ' section with the wrong name gives D. For example, two sections with the second
            ' starting on slide 5 under the expected name pass every rule and score 100. A wrong
            ' answer still returns Ok, because it is a valid result and not an error.
            If Me.presentation.SectionProperties.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf Me.presentation.SectionProperties.Count <> 2 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf Me.presentation.SectionProperties.FirstSlide(2) <> 5 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf Me.presentation.SectionProperties.Name(2).ToLower <> Me.Resources.GetStringValue("Var_NameSection").ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Réponse Ok
            result.Score = 100
            ' Reached only when all four rules pass. The success message comes from the resources,
            ' not from a keyed response string.
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6512_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        End Try

        ' The trace ends with the Ok marker only on the success path. Each failure branch above
        ' ends its trace with its own response key instead.
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region " Phase de test_complete "
    ''' <summary>
    ''' Définit les actions à effectuer lors de la phase de post-test.
    ''' </summary>
    ''' <returns />
    ''' <remarks />
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")


        Try

            'Spécifique à l'UA
            Dim tmpReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' When common tasks are not Ok, only the application settings are restored before
            ' returning. The presentation settings are not restored on this path. Folder files
            ' are closed first only when the state is None.
            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If tmpReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim tmpCloseState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If tmpCloseState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParams)
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return tmpCloseState
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(Me.userParams)
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tmpReadyState
            End If

            ' On the Ok path, the presentation settings are restored before the working file is
            ' closed, while the presentation is still open.
            My.Component.TestComplete.RestoreParamPresentation(Me.userParams)

            ' Closes the working file identified by the index 1 through the shared helper.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            tmpReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            ' If other files cannot be closed, the phase returns here before
            ' RestoreParamApplication runs, so the application settings remain as the exercise
            ' left them.
            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tmpReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(Me.userParams)

            ' Runs after the application settings are restored. A failure here returns without
            ' going on to quit the application or run the final tasks.
            tmpReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tmpReadyState
            End If

            ' Quitting the application for a hidden presentation happens only after every file has
            ' been closed successfully.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            tmpReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)

            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tmpReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6512_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        Finally
            ' Clears the presentation on every exit, including early returns and thrown
            ' exceptions, so no later phase reuses the closed exercise file.
            Me.presentation = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
