' Grades a PowerPoint exercise through a fixed sequence of phase overrides. PreInit checks the
' application and captures its settings. Init copies a source file into the working folder and
' opens it, InitComplete shows and saves it, PreTest re-checks it through helper gates, and Test
' scores it. TestComplete restores settings and closes files. Each phase calls its helper group
' under My.Component, returns the first non-Ok ReadyState a helper reports, and otherwise returns
' the base class result. The two fields carry state between phases, so PreInit must run before
' Init, and Init before any phase that reads presentation.
Imports office = Microsoft.Office.Core
Imports System
Imports System.Runtime.InteropServices.Marshal
Imports System.Resources
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.PowerPoint
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component

''' <summary>
''' Each override opens and closes a Tracehelp trace on every return path, including early returns
''' and both catch branches, so start and end traces stay paired.
''' </summary>
Friend Class AU2x8107
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Holds one error number per phase, consecutive from preinit to testcomplete. Only the
    ''' catch-all branch of the matching phase assigns it, so an inner WindowsApplicationException
    ''' keeps whatever number it already carried.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Une erreur est survenue durant la phase de préinit 
        ''' </summary>
        AU2x8107_preinit_error = 74531466

        ''' <summary>
        ''' Une erreur est survenue durant la phase d'init 
        ''' </summary>
        AU2x8107_init_error = 74531467

        ''' <summary>
        ''' Une erreur est survenue durant la phase d'intitilaisation complète
        ''' </summary>
        AU2x8107_initcomplete_error = 74531468

        ''' <summary>
        ''' Une erreur est survenue durant la phase de pretest 
        ''' </summary>
        AU2x8107_pretest_error = 74531469

        ''' <summary>
        ''' Une erreur est survenue durant la phase de test 
        ''' </summary>
        AU2x8107_test_error = 74531470

        ''' <summary>
        ''' Une erreur est survenue durant la phase de test complet 
        ''' </summary>
        AU2x8107_testcomplete_error = 74531471

    End Enum
    ''' <summary>
    ''' Created by SaveParamApplication in PreInit. Init then hands the same object to
    ''' SaveParamPresentation and FinalTasks, and TestComplete passes it to the restore calls. It
    ''' stays Nothing if PreInit never reached that step.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set by openFile in Init and may stay Nothing if no file was opened. Test reads Slides from
    ''' it directly, so a Nothing value there surfaces as the wrapped test error.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base property with a typed view of the same pioPaths field. CType throws
    ''' InvalidCastException if pioPaths holds an object that is not a Component.Paths, while
    ''' Nothing passes through unchanged.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

    Public Overrides Function PreInit() As Global.TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' The gates run in order: first the installed application, then no open dialog box.
            ' The first non-Ok state returns before any setup work or settings capture happens.
            Dim BaseReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If BaseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return BaseReadyState
            End If

            BaseReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If BaseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return BaseReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            ' Saved before FinalTasks runs, so userParameters is already set even when PreInit
            ' later returns a non-Ok state from FinalTasks.
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            BaseReadyState = My.Component.PreInit.FinalTasks(Resources)
            If BaseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return BaseReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            ' Any other exception is wrapped with the preinit number and logged through
            ' Trace.TraceError before being thrown, with the original kept as the inner exception.
            ' The later phases follow the same pattern with their own numbers.
            Dim objDetailedException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            objDetailedException.ErrorNumber = AU2x8107.enuExceptionNumber.AU2x8107_preinit_error
            Trace.TraceError("Error : " & objDetailedException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objDetailedException
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every gate returned Ok, so the caller receives the base class state
        ' rather than one produced by the helpers.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Global.TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Dim BaseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If BaseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return BaseReadyState
            End If

            Dim FoldersInfo As New Client.Plugin.Base.Component.FolderInfos
            ' The file named by the File_SourceName_1 resource is copied from Paths.SourceFilePath
            ' into the working folder under the File_DestinationName_1 name. The exercise then
            ' runs on that copy.
            FoldersInfo.SourceFolder = Paths.SourceFilePath
            FoldersInfo.DestinationFolder = Paths.WorkingFolder(Resources)
            Dim FileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
            Try
                FileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
                FoldersInfo.FileInfosList.Add(FileInfos)
                Client.Plugin.Base.Component.FileSystem.FileCopy(FoldersInfo, False)
            Finally
                FileInfos = Nothing
            End Try

            ' PowerPoint is brought to the foreground before the working copy is opened.
            Dim appPpt As Microsoft.Office.Interop.PowerPoint.Application = My.Component.ApplicationManager.Application
            appPpt.Activate()

            ' The window is maximized only when openFile returned a presentation. A Nothing result
            ' does not stop Init, and later phases then see the field as Nothing.
            Me.presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)
            If Not presentation Is Nothing Then
                appPpt.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            ' Presentation-level settings are recorded into the userParameters object from
            ' PreInit. TestComplete later hands that same object to RestoreParamPresentation.
            My.Component.Init.SaveParamPresentation(userParameters)

            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim objDetailedException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            objDetailedException.ErrorNumber = AU2x8107.enuExceptionNumber.AU2x8107_init_error
            Trace.TraceError("Error : " & objDetailedException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objDetailedException
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Global.TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Works on the presentation opened in Init, and switches to normal view on slide 1
            ' before the Save command runs.
            My.Component.InitComplete.CommonTasks(presentation)
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)
            ' ExecuteMso runs PowerPoint's built-in FileSave ribbon command, which saves the
            ' active presentation as the Save button would. This happens before FinalTasks decides
            ' the phase state.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            Dim BaseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If BaseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return BaseReadyState
            End If
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim objDetailedException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            objDetailedException.ErrorNumber = AU2x8107.enuExceptionNumber.AU2x8107_initcomplete_error
            Trace.TraceError("Error : " & objDetailedException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objDetailedException
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Global.TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' The gates run in fixed order, and the first non-Ok state ends PreTest.
            Dim BaseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If BaseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return BaseReadyState
            End If

            My.Component.ApplicationManager.Activate(False)

            ' GetPresentation receives the field together with the resolved File_DestinationName_1
            ' value, and the following gates check that same field.
            BaseReadyState = My.Component.PreTest.GetPresentation(Resources, Paths, Me.presentation, Resources.GetStringValue("File_DestinationName_1"))
            If BaseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return BaseReadyState
            End If

            BaseReadyState = My.Component.PreTest.IsPresentationActive(Resources, Me.presentation)
            If BaseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return BaseReadyState
            End If

            BaseReadyState = My.Component.PreTest.TagOk(Resources, Me.presentation)
            If BaseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return BaseReadyState
            End If


            BaseReadyState = My.Component.PreTest.FinalTasks(Resources)
            If BaseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return BaseReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim objDetailedException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            objDetailedException.ErrorNumber = AU2x8107.enuExceptionNumber.AU2x8107_pretest_error
            Trace.TraceError("Error : " & objDetailedException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objDetailedException
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The order of the checks decides the message. Fewer than 3 slides, then fewer than 3 tags,
    ''' gives Html_Response_C; exactly 4 slides gives Html_Response_SRF; more than 4 gives
    ''' Html_Response_A. For example, 4 slides with 2 tags gets C rather than SRF because the tag
    ''' check runs first, and 6 slides with 5 tags gets A. Every graded outcome returns an Ok
    ''' ReadyState, so the grade travels only in result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oTagTools As New Tools.Tag
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is replaced before the Try, so the caller's reference always points to a new
        ' Result, even if scoring throws.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Try
            ' presentation must be non-Nothing here. Reading Slides on Nothing throws
            ' NullReferenceException, which the catch-all turns into the test error.
            If presentation.Slides.Count < 3 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' CountTag runs only once the slide count is known to be at least 3.
            If oTagTools.CountTag(presentation) < 3 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If presentation.Slides.Count = 4 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If presentation.Slides.Count > 4 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reaching this point means the deck has exactly 3 slides and at least 3 tagged
            ' slides, because every other count has already returned. The outcome then depends
            ' only on whether a slide tagged "JALRALOR4" is still present. For example, 3
            ' slides with 3 tags and none of them "JALRALOR4" scores 100.
            Dim slide2delete As Slide = oTagTools.getSlideByTagName(presentation.Slides, "JALRALOR4")
            If Not slide2delete Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            ' The success message comes from the HtmlWellDone resource property, not from a
            ' GetStringValue key.
            result.Message = Resources.HtmlWellDone
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim objDetailedException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            objDetailedException.ErrorNumber = AU2x8107.enuExceptionNumber.AU2x8107_test_error
            Trace.TraceError("Error : " & objDetailedException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objDetailedException
        Finally
            oTagTools = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Global.TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim BaseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If BaseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A Retry state skips closing the files in the working and template folders,
                ' but application parameters are still restored. Any other non-OK state closes
                ' those files first. If that close fails, the application parameters are restored
                ' and its state is returned.
                If BaseReadyState.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    ' This close step runs for every non-Ok CommonTasks state except
                    ' ShowDialogAndWaitForManualAction. It covers both the working folder and the
                    ' template folder.
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                ' On this early-return path only application settings are restored;
                ' RestoreParamPresentation is not called.
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return BaseReadyState
            End If

            ' On the normal path presentation settings are restored first, while the working file
            ' is still open. The working file with index 1 is closed next, and then any other
            ' files.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' A failure from CloseOtherFiles returns before RestoreParamApplication, so
            ' application settings stay unrestored on that path.
            BaseReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If BaseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return BaseReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' Once application settings are restored, the remaining files in the working and
            ' template folders are closed. This second close can also stop the phase.
            BaseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If BaseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return BaseReadyState
            End If

            ' Runs only after every close step succeeded and before FinalTasks.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            BaseReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If BaseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return BaseReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim objDetailedException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            objDetailedException.ErrorNumber = AU2x8107.enuExceptionNumber.AU2x8107_testcomplete_error
            Trace.TraceError("Error : " & objDetailedException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objDetailedException
        Finally
            ' Runs on every exit, including early returns and thrown exceptions. After
            ' TestComplete the field is Nothing, and Test would fail until Init sets it again.
            presentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
End Class
