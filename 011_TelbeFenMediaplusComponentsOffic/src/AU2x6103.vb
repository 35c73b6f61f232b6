' Runs one PowerPoint exercise through the lifecycle phases of AssignedUnitModel: PreInit checks
' the application and saves the user's settings, Init copies a presentation into the working
' folder and opens it, InitComplete sets the starting view and saves, PreTest checks the file is
' still usable, Test scores the user's work, and TestComplete restores settings and closes
' everything. Two fields carry state between phases: userParameters is filled in PreInit and read
' in Init and TestComplete, and presentation is opened in Init, read by the later phases and
' cleared at the end of TestComplete. The phases must therefore run in that order. Each phase
' rethrows a WindowsApplicationException unchanged and wraps any other exception in one that
' carries that phase's error number.
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
''' <summary>
''' The exercise passes when the working presentation is left in slide sorter view with no slide
''' show running.
''' </summary>
Friend Class AU2x6103
    Inherits AssignedUnitModel

#Region "Attributes"
    ''' <summary>
    ''' Set by PreInit with the user's PowerPoint settings. TestComplete restores them, including on
    ''' its early-exit path, so the user's configuration is put back.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' The working copy opened in Init. The phases after Init read this reference, and
    ''' TestComplete's Finally block sets it back to Nothing.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
    ''' <summary>
    ''' Shadows the base Paths so that callers here get the PowerPoint component's Paths type,
    ''' stored in the inherited pioPaths field.
    ''' </summary>
    Protected Shadows Property Paths() As Components.Office.V2013.Powerpoint.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Components.Office.V2013.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' Each value is set as ErrorNumber on the wrapped exception of one phase, so a logged error
    ''' can be traced back to the phase that raised it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6103_PreInit_Error = 22492416
        AU2x6103_Init_Error = 22492417
        AU2x6103_InitComplete_Error = 22492418
        AU2x6103_PreTest_Error = 22492419
        AU2x6103_Test_Error = 22492420
        AU2x6103_TestComplete_Error = 22492421
    End Enum


#End Region

#Region "Events"


#End Region

#Region "Constructors"
#End Region

#Region "Methods"

    ''' <summary>
    ''' Each check stops the phase as soon as it returns a state other than Ok, and that state is
    ''' handed back to the caller unchanged. MyBase.PreInit is reached only when every check passed.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim returnState As AssignedUnit.ReadyState
        Try
            returnState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' FinTrace is called before each early return so that every DebutTrace entry has a
            ' matching exit trace in the log.
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "PreInit") : Return returnState
            returnState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "PreInit") : Return returnState
            ' Runs the shared preparation for the process named in the resources. The last
            ' argument is passed as Nothing.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)
            ' Captured before anything is changed, so TestComplete can later restore the settings
            ' the user had.
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)
            returnState = My.Component.PreInit.FinalTasks(Resources)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "PreInit") : Return returnState
        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim newException As WindowsApplicationException
            newException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU2x6103_PreInit_Error
            Trace.TraceError("Error : " & newException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newException
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fslFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim fslFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Try
            Dim returnState As AssignedUnit.ReadyState
            returnState = My.Component.Init.CommonTasks(Resources, Paths)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "Init") : Return returnState
            ' Copies one file from the source folder into the working folder. The source and
            ' destination names come from the resource keys File_SourceName_1 and
            ' File_DestinationName_1.
            fslFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            fslFolderInfos.SourceFolder = Paths.SourceFilePath
            ' Paths indexed by Resources gives the working folder. TestComplete uses the same
            ' folder when it closes files.
            fslFolderInfos.DestinationFolder = Paths(Resources)
            fslFileInfos = New Client.Plugin.Base.Component.FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
            fslFolderInfos.FileInfosList.Add(fslFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(fslFolderInfos, False)
            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copied file, not the source, by the destination name. With the standard
            ' Open arguments this means read-write (ReadOnly false), keeping its own title
            ' (Untitled false) and shown in a window (WithWindow true), so the user can edit it.
            Me.presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' The window is maximized only when Open returned a presentation.
            If Not Me.presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            ' Called after the presentation is open, so presentation-level settings are saved next
            ' to the application-level ones taken in PreInit.
            My.Component.Init.SaveParamPresentation(userParameters)
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)
        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newException As WindowsApplicationException
            newException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU2x6103_Init_Error
            Trace.TraceError("Error : " & newException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newException
        Finally
            fslFolderInfos = Nothing
            fslFileInfos = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim returnState As AssignedUnit.ReadyState
            My.Component.InitComplete.CommonTasks(presentation)
            ' Puts the user on slide 1 in Normal view. Test passes only in slide sorter view, so
            ' the exercise starts in a state that does not already pass.
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, False)
            ' Runs the ribbon's FileSave command so the working copy on disk matches the starting
            ' state set just above.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            returnState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete") : Return returnState

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newException As WindowsApplicationException
            newException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU2x6103_InitComplete_Error
            Trace.TraceError("Error : " & newException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newException
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim returnState As AssignedUnit.ReadyState
        Try
#Region " Initialisation  "
            returnState = My.Component.PreTest.CommonTasks(Resources)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "PreTest") : Return returnState

#End Region
#Region " Tests  "
            ' Brings PowerPoint forward before the checks. The argument is passed as False.
            My.Component.ApplicationManager.Activate(False)
            ' Finds the working presentation by the same destination file name used in Init. The
            ' checks that follow run against the presentation field.
            returnState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, resources.GetStringValue("File_DestinationName_1"))
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "PreTest") : Return returnState
            returnState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "PreTest") : Return returnState
            returnState = My.Component.PreTest.TagOk(Resources, presentation)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "PreTest") : Return returnState
            ' Runs the slide check against the working presentation with the value 3.
            returnState = My.Component.PreTest.SlidesOk(Resources, presentation, 3)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "PreTest") : Return returnState


#End Region
#Region " Final tasks  "
            returnState = My.Component.PreTest.FinalTasks(Resources)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "PreTest") : Return returnState

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newException As WindowsApplicationException
            newException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU2x6103_PreTest_Error
            Trace.TraceError("Error : " & newException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newException
        End Try
#End Region

        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function
    ''' <summary>
    ''' The result is replaced on every call. It scores either 0 with the Html_Response_A message or
    ''' 100 with the well-done message, and the phase returns Ok in both cases.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim cmoHelp As New Tools.Common
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            ' OrElse short-circuits: if a slide show window is found, the view of Windows(1) is
            ' not read. For example, a user who leaves the file in Normal view with no show
            ' running gets score 0, because ViewType differs from ppViewSlideSorter.
            If cmoHelp.getSlideShowWindowPresentation(presentation) IsNot Nothing OrElse presentation.Windows(1).ViewType <> PpViewType.ppViewSlideSorter Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only when no slide show window was found and the first window is in slide
            ' sorter view.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newException As WindowsApplicationException
            newException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU2x6103_Test_Error
            Trace.TraceError("Error : " & newException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newException
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
#Region "Variables"
            Dim returnState As AssignedUnit.ReadyState
#End Region
#Region " Init "
            ' A state other than Ok ends the phase early. When that state is None, files in the
            ' working and template folders are closed first, and the application settings are
            ' restored on every early exit from this branch.
            returnState = My.Component.TestComplete.CommonTasks(Resources)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If returnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim returnStateCloseFiles As AssignedUnit.ReadyState
                    returnStateCloseFiles = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    ' If closing the files fails, the settings are still restored before the
                    ' close-files state is returned in place of the original one.
                    If returnStateCloseFiles.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then My.Component.TestComplete.RestoreParamApplication(userParameters) : Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return returnStateCloseFiles
                End If
                ' Restauration des paramètres utilisateur
                My.Component.TestComplete.RestoreParamApplication(userParameters)

                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return returnState
            End If
            ' Presentation settings are restored here, before CloseWorkingFile runs on the next
            ' step.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
#End Region
#Region " Close windows  "
            ' Closes the working file with the argument 1. Other open files are then handled by
            ' CloseOtherFiles, whose state can end the phase.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            returnState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return returnState
#End Region

#Region " Restore parameters "
            ' Restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreParamApplication(userParameters)
#End Region
#Region " Close files  "
            ' Runs after the application settings are restored. It closes anything still open from
            ' the working folder or the template folder.
            returnState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return returnState
            End If
#End Region
#Region " Exit Powerpoint if there is no other Presentation"
            ' Per its region, PowerPoint is quit if no other presentation remains open.
            My.Component.TestComplete.QuitAppForHiddenPresentation()
#End Region
#Region " Final tasks  "
            returnState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return returnState
#End Region
        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newException As WindowsApplicationException
            newException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU2x6103_TestComplete_Error
            Trace.TraceError("Error : " & newException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newException
        Finally
            presentation = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

End Class
