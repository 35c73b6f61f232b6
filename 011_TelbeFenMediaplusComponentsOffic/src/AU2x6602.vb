' Runs one PowerPoint exercise through the assigned-unit lifecycle. PreInit checks PowerPoint and
' saves the user's application settings. Init copies seven resource-listed files and opens a fresh
' maximized presentation, InitComplete gives it a title slide, and PreTest brings PowerPoint to
' the front. Test looks for a new, never-saved presentation whose name and first-slide text match
' resource values and scores 100 or 0, then TestComplete restores settings and closes the created
' and working files. The phases share userParameters, the list of presentations open before the
' exercise and the new presentation, so they must run in the order listed, and each wraps
' unexpected exceptions in a WindowsApplicationException carrying a phase-specific number.
#Region "Imports"

Imports TelbeFen.Common.Exceptions
Imports MSO = Microsoft.Office.Interop.PowerPoint
Imports COMP = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports AU = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports DI = TelbeFen.Mediaplus.Client.Plugin.Interfaces

#End Region

''' <summary>
''' Each override ends by calling its AssignedUnitModel counterpart only when every step returned
''' Ok; any early return of a non-Ok state skips that base call.
''' </summary>
Friend Class AU2x6602 : Inherits AssignedUnitModel

#Region "Field"
    ' page 2.6.6.02
    Private userParameters As UserParameters

#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return New Guid()
        End Get
    End Property

#End Region

#Region "Paths"
    ''' <summary>The file system paths related to this assigned unit.</summary>
    Protected Property Paths() As Component.Paths
        Get
            ' CType throws InvalidCastException if the base pioPaths field holds an object that is
            ' not a Component.Paths; the setter writes straight back to that same base field.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region "Pre Init"
    ''' <summary>
    ''' The "PreInit" method is called before initialization.
    ''' </summary>
    Public Overrides Function PreInit() As AU.ReadyState

        ' Every exit path below calls FinTrace before returning or throwing, so each DebutTrace
        ' gets a matching end trace.
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim preInitState As AU.ReadyState

            ' The checks run in order and the first non-Ok state is returned unchanged, so later
            ' checks, the common tasks and the settings save are all skipped and userParameters
            ' stays unset.
            preInitState = My.Component.PreInit.isApplicationInstalled(Me.Resources)

            If preInitState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return preInitState
            End If

            preInitState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)

            If preInitState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return preInitState
            End If

            ' ratacher la page 1.01
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            ' sauvegarde des paramètres du vaos page 2.6.6.02
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            ' FinalTasks runs after the settings save, so even when it returns a non-Ok state
            ' userParameters is already filled for Init and TestComplete.
            preInitState = My.Component.PreInit.FinalTasks(Me.Resources)
            If preInitState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return preInitState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Exceptions already of the application type are rethrown as they are, keeping their
            ' own error number; any other exception is wrapped below with AU2x6602_PreInit_Error.
            Throw
        Catch notHandledException As Exception

            Dim handledException As New WindowsApplicationException(
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(),
                 notHandledException) With {.ErrorNumber = CInt(enuExceptionNumber.AU2x6602_PreInit_Error)}

            Trace.TraceError("Error : " & handledException.ToString)

            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw handledException
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every check returned Ok; the base class then supplies the final state.
        Return MyBase.PreInit()

    End Function
#End Region

#Region "Init"
    Public Overrides Function Init() As AU.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim fi As COMP.FileInfos
        Dim fis As COMP.FolderInfos
        Try

            Dim initState As AU.ReadyState
            initState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)

            If initState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return initState
            End If

            fis = New COMP.FolderInfos
            fis.SourceFolder = Me.Paths.SourceFilePath
            ' The destination is the folder the Paths default indexer computes from the resources.
            fis.DestinationFolder = Me.Paths(Me.Resources)

            ' Seven source/destination name pairs come from numbered resource keys; for example, I
            ' = 3 reads File_SourceName_3 and File_DestinationName_3.
            For I As Integer = 1 To 7
                fi =
                    New COMP.FileInfos(CType(Me.Resources(), Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_" & CStr(I)), CType(Me.Resources(), Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_" & CStr(I)))
                fis.FileInfosList.Add(fi)
            Next

            ' copie les fichiers sources dans le dossier default Folder de l'utilisateur
            COMP.FileSystem.FileCopy(fis, False)


            ' récupère la liste des fichiers avant l'action du point
            For I As Integer = 1 To My.Component.ApplicationManager.Application.Presentations.Count
                ' The PowerPoint collection is 1-based. Names pass through formatLocalSkyDrivePath
                ' then encodePath, the same chain Test uses, so the same document yields equal
                ' strings. The list is built before the new presentation is added below, so that
                ' presentation is not in it.
                Me.listPresentationBeforePoint.Add(
                    Me.Paths.encodePath(Me.Paths.formatLocalSkyDrivePath((DirectCast(My.Component.ApplicationManager.Application.Presentations.Item(I), MSO._Presentation)).FullName, Me.Resources, "")))
            Next

            My.Component.ApplicationManager.Application.Activate()
            ' msoTrue opens the new presentation with a visible window, which becomes the active
            ' window that is maximized here and used later by InitComplete.
            Me.presentation = My.Component.ApplicationManager.Application.Presentations.Add(Microsoft.Office.Core.MsoTriState.msoTrue)

            If Not Me.presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MSO.PpWindowState.ppWindowMaximized
            End If

            ' Both calls receive the settings object captured in PreInit.
            My.Component.Init.SaveParamPresentation(Me.userParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch notHandledException As Exception

            Dim handledException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), notHandledException) With {.ErrorNumber = CInt(enuExceptionNumber.AU2x6602_Init_Error)}
            Trace.TraceError("Error : " & handledException.ToString)

            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw handledException

        Finally
            ' Only the local references are dropped; the copied files and the new presentation
            ' stay in place for the later phases.
            fis = Nothing
            fi = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function
#End Region

#Region "InitComplete"
    Public Overrides Function InitComplete() As AU.ReadyState

        Dim customLayout As MSO.CustomLayout = Nothing
        Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            ' ajout d'une slide sur la presentation
            customLayout = My.Component.ApplicationManager.Application.ActiveWindow.Presentation.SlideMaster.CustomLayouts(MSO.PpSlideLayout.ppLayoutTitle)
            ' CustomLayouts is indexed by the numeric value of ppLayoutTitle, and the slide is
            ' inserted at position 1 of the active window's presentation, which is the one Init
            ' opened and maximized.
            My.Component.ApplicationManager.Application.ActiveWindow.Presentation.Slides.AddSlide(1, customLayout)


            ' test sauvegarde ou pas dans inittest 
            My.Component.InitComplete.testSave = False

            Dim initTestCompleteState As AU.ReadyState
            ' testSave is cleared just before this call; a non-Ok state goes back to the caller
            ' and the base InitComplete is skipped.
            initTestCompleteState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If initTestCompleteState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return initTestCompleteState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch notHandledException As Exception
            Dim handledException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), notHandledException) With {.ErrorNumber = CInt(enuExceptionNumber.AU2x6602_InitComplete_Error)}
            Trace.TraceError("Error : " & handledException.ToString)

            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw handledException
        Finally
            ' The layout reference is cleared whether or not the slide was added.
            customLayout = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "Pre Test"

    Public Overrides Function PreTest() As AU.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim preTestState As AU.ReadyState
            preTestState = My.Component.PreTest.CommonTasks(Resources)

            If preTestState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return preTestState
            End If

            ' mettre en avant power point
            My.Component.ApplicationManager.Activate(False)

            ' PowerPoint is brought forward only after CommonTasks returned Ok, just before these
            ' final checks run.
            preTestState = My.Component.PreTest.FinalTasks(Resources)
            If preTestState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return preTestState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch notHandledException As Exception
            Dim handledException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), notHandledException) With {.ErrorNumber = CInt(enuExceptionNumber.AU2x6602_PreTest_Error)}
            Trace.TraceError("Error : " & handledException.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw handledException
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"
    Public Overrides Function Test(ByRef result As DI.AssignedUnit.Result) As AU.ReadyState

        Dim listPresentation As New List(Of MSO.Presentation)
        ' Becomes True only when one presentation matches both the album name and the slide-text
        ' prefix.
        Dim topFile As Boolean = False

        Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' result is replaced before the Try, so the caller receives a fresh object even when an
        ' exception is thrown later.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' récupère la liste des fichiers après l'action du point

            For I As Integer = 1 To My.Component.ApplicationManager.Application.Presentations.Count

                ' A presentation counts as new when its encoded full name was not recorded in Init
                ' and its Path is empty, which means it has never been saved to disk.
                If Not Me.listPresentationBeforePoint.Contains(Me.Paths.encodePath(Me.Paths.formatLocalSkyDrivePath((My.Component.ApplicationManager.Application.Presentations.Item(I)).FullName, Me.Resources, ""))) AndAlso (My.Component.ApplicationManager.Application.Presentations.Item(I)).Path = String.Empty Then
                    listPresentation.Add(My.Component.ApplicationManager.Application.Presentations.Item(I))
                End If

            Next

            ' The presentation created in Init is itself unrecorded and unsaved, so it lands in
            ' this list as well and at least one more is needed. For example, Init's presentation
            ' plus the learner's album gives 2 and goes on to the match check, while Init's
            ' presentation alone gives 1 and scores 0.
            If listPresentation.Count <= 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AU.ReadyState(AU.ReadyState.EnuReadyState.Ok)
            End If

            For Each p As MSO.Presentation In listPresentation
                Try

                    ' The name comparison lowercases both sides, but the text comparison
                    ' lowercases only the shape text. Because And evaluates both operands, slide 1
                    ' shape 2 is read for every candidate, and a missing slide or shape can raise
                    ' the COMException caught below.
                    If p.Name.ToLower() = Resources.GetStringValue("Var_Presentation_Name_Album").ToLower() And p.Slides.Item(1).Shapes.Item(2).TextFrame2.TextRange.Text.ToLower().StartsWith(CType(Me.Resources(), Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Shape2_Text")) Then
                        topFile = True
                        Exit For
                    End If

                Catch comEx As System.Runtime.InteropServices.COMException

                    ' A presentation whose slide or shape cannot be read counts as a non-match,
                    ' and the loop moves on to the next candidate.
                    topFile = False

                End Try

            Next

            ' A score of 0 still returns an Ok state; only exceptions signal that the test itself
            ' failed to run.
            If Not topFile Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AU.ReadyState(AU.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch notHandledException As Exception
            Dim handledException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), notHandledException) With {.ErrorNumber = CInt(enuExceptionNumber.AU2x6602_Test_Error)}
            Trace.TraceError("Error : " & handledException.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw handledException
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AU.ReadyState(AU.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"

    Public Overrides Function TestComplete() As AU.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            ' CommonTasks decides the route. Ok runs the full cleanup in the Else branch, and any
            ' other state only restores the application settings, with the working folders closed
            ' first when the state is None.
            Dim testCompleteState As AU.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If testCompleteState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                If testCompleteState.ReadyState = AU.ReadyState.EnuReadyState.None Then
                    ' Only a Cancel state closes the files in the working folders. Any other
                    ' non-Ready state goes straight to restoring the application settings. If
                    ' closing fails, the method returns after that restore.
                    testCompleteState =
                        My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.SourceFilePath, Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If testCompleteState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return testCompleteState
                    End If
                End If

                ' When the None branch closed the files successfully, testCompleteState now holds
                ' that Ok result, so Ok is returned here without the base TestComplete. In every
                ' other case the original non-Ok state is returned.
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return testCompleteState
            Else
                ' Presentation settings are restored first, then files created since Init are
                ' closed by comparing against the before-list, then other files. Application
                ' settings are restored only after CloseOtherFiles succeeds.
                My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)
                My.Component.TestComplete.CloseNewFilesCreated(Me.listPresentationBeforePoint, Me.Paths.SourceFilePath)
                testCompleteState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
                If testCompleteState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                    Return testCompleteState
                End If

                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                ' The working folders are closed after the application settings are restored, and
                ' a failure here returns before QuitAppForHiddenPresentation runs.
                testCompleteState =
                    My.Component.TestComplete.CloseAllFilesInJalralorFolders(
                        Me.Paths.SourceFilePath, Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

                If testCompleteState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                    Return testCompleteState
                End If

                ' quitte application
                My.Component.TestComplete.QuitAppForHiddenPresentation()

                ' FinalTasks runs after QuitAppForHiddenPresentation; a non-Ok state skips the
                ' base call.
                testCompleteState = My.Component.TestComplete.FinalTasks(Resources, Paths)
                If testCompleteState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                    Return testCompleteState
                End If

            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch notHandledException As Exception
            Dim handledException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), notHandledException) With {.ErrorNumber = CInt(enuExceptionNumber.AU2x6602_TestComplete_Error)}
            Trace.TraceError("Error : " & handledException.ToString)

            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw handledException
        Finally
            ' Finally also runs on the early returns above, so the presentation reference is
            ' dropped on every exit, exceptions included.
            Me.presentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Private Enum"
    ''' <summary>
    ''' There is one consecutive number per phase, set as ErrorNumber on the wrapper exception that
    ''' phase throws for unexpected errors.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6602_PreInit_Error = 22493064
        AU2x6602_Init_Error = 22493065
        AU2x6602_InitComplete_Error = 22493066
        AU2x6602_PreTest_Error = 22493067
        AU2x6602_Test_Error = 22493068
        AU2x6602_TestComplete_Error = 22493069
    End Enum
#End Region

#Region "Private fields"
    ' page 2.6.6.02 xml
    Private listPresentationBeforePoint As New List(Of String)
    ''' <summary>
    ''' Set in Init to the new presentation and cleared in TestComplete's Finally, while the phases
    ''' between reach it through the active window instead. The list above is filled once in Init
    ''' and read by Test and by CloseNewFilesCreated.
    ''' </summary>
    Private presentation As MSO.Presentation = Nothing

#End Region

End Class
