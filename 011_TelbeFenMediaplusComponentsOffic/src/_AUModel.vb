' Drives one PowerPoint assigned unit through its phases. PreInit checks readiness and saves the
' user's settings, Init copies the exercise file and opens it, and InitComplete prepares and saves
' it. PreTest validates it, Test scores it, and TestComplete restores the settings and closes the
' files. Two fields carry state between phases: userParameters is set in PreInit and read by Init
' and TestComplete, and presentation is opened in Init, used by InitComplete and PreTest, and
' cleared by TestComplete. The phases therefore rely on that order, and each one brackets its work
' with DebutTrace and FinTrace.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit

Friend Class _AUModel
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit; Init passes it to SaveParamPresentation and
    ''' FinalTasks, and TestComplete restores the presentation and application settings from it.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Stays Nothing until Init opens the file, and TestComplete resets it to Nothing whether it
    ''' succeeds or fails.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base field pioPaths: the getter casts the stored value to this
    ''' component's Paths type, so a value of any other type makes the cast fail.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Dim oReadyState As ReadyState
        Try
            ' When the dialog check is not Ok, its ReadyState is returned as it is after the trace
            ' is closed; no settings are saved and the base PreInit is not called.
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)
            ' Must run before Init and TestComplete, since both of them read userParameters.
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            System.Diagnostics.Trace.TraceError("Error : " & newEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw newEx
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim oFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oOtherFolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try
            ' Copies the file named by the resource File_SourceName_1 into the folder that Paths
            ' yields for Resources, under the name File_DestinationName_1; the Open call below
            ' builds its path from that same folder and name.
            oFolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)
            oFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)
            ' The application is activated before the file is opened, and the maximize step below
            ' works on ActiveWindow rather than on the returned presentation.
            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copy by its full path, editable (ReadOnly msoFalse), under its own file
            ' name (Untitled msoFalse) and in a visible window (WithWindow msoTrue).
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If
            My.Component.Init.SaveParamPresentation(userParameters)
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            System.Diagnostics.Trace.TraceError("Error : " & newEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw newEx
        Finally
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oOtherFolderInfos = Nothing
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".Init")
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' When PowerPoint has no open presentation, nothing is prepared or saved, yet the base
            ' InitComplete result is still returned.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                My.Component.InitComplete.CommonTasks(presentation)
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)
                ' Runs PowerPoint's built-in Save command on the active presentation, which writes
                ' the prepared state back to the copied file.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            System.Diagnostics.Trace.TraceError("Error : " & newEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw newEx
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            ' The checks run in a fixed order, and the first result that is not Ok is returned at
            ' once; for example, if TagOk fails, SlidesOk (called with 3) never runs and the base
            ' PreTest is skipped.
            Dim oReadyState As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
            My.Component.ApplicationManager.Activate(False)
            oReadyState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
            oReadyState = My.Component.PreTest.TagOk(Resources, presentation)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
            oReadyState = My.Component.PreTest.SlidesOk(Resources, presentation, 3)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            System.Diagnostics.Trace.TraceError("Error : " & newEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw newEx
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' Result is assigned before the Try, so the caller's variable already holds a new Result
        ' if anything below throws.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Try
            ' The score is fixed at 100 and the message comes from Resources.HtmlWellDone; the
            ' presentation is not inspected, and the phase returns a new Ok state instead of the
            ' base Test result.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            System.Diagnostics.Trace.TraceError("Error : " & newEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw newEx
        Finally
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            ' The steps run in a set order: presentation settings are restored before the working
            ' file is closed, and application settings only after the other files closed Ok. Any
            ' step that is not Ok returns at once and skips the steps after it.
            Dim oReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
            My.Component.TestComplete.RestoreParamApplication(userParameters)
            ' Last step: the folder that Paths yields for Resources and the template folder both
            ' go to the close routine, and a result that is not Ok is returned as it is.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            System.Diagnostics.Trace.TraceError("Error : " & newEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw newEx
        Finally
            presentation = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

End Class
