' Drives one Excel exercise through the assigned-unit lifecycle. PreInit checks the application
' and saves the user's Excel settings. Init copies the exercise files and shows Excel with a
' maximised window at 100% zoom. Test scores the active workbook: 100 only when a workbook is
' open, has no saved folder path, and has a name starting with the default new-workbook name for
' the interface language; every other case scores 0 with its own message. TestComplete closes
' workbooks through the shared helpers and restores the settings that PreInit saved, so PreInit
' must run first on the same instance. Every phase wraps unexpected errors in a
' WindowsApplicationException with a phase-specific number and ends its trace on every exit path.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component

Imports XlInterop = Microsoft.Office.Interop.Excel

Friend Class AU4x8123
    Inherits AssignedUnitModel


#Region " Variables Locales "
    ''' <summary>
    ''' Excel settings captured by PreInit and handed back in TestComplete; stays Nothing if PreInit
    ''' returns or throws before SaveUserParameters runs.
    ''' </summary>
    Private userParameters As Tools.UserParameters
#End Region

#Region " Enumerations Privées "
    ''' <summary>
    ''' One error number per phase, set on the wrapping WindowsApplicationException so a logged
    ''' failure shows which phase raised it; the values run consecutively from PreInit to
    ''' isBasedOnTemplate.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8123_PreInit_Error = 64509784
        AU4x8123_Init_Error = 64509785
        AU4x8123_InitComplete_Error = 64509786
        AU4x8123_PreTest_Error = 64509787
        AU4x8123_Test_Error = 64509788
        AU4x8123_TestComplete_Error = 64509789
        AU4x8123_isBasedOnTemplate_Error = 64509790
    End Enum
#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Typed view of the inherited pioPaths value; the getter casts on every read, so a stored
    ''' value of any other type makes the cast throw.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the validation state as soon as it is not Ok, so the common tasks and the saving of
    ''' user parameters run only for a valid application; otherwise defers to the base result.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim state As ReadyState

            state = My.Component.PreInit.IsValidApplication(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            Call My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Nothing)

            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch oException As WindowsApplicationException
            ' Already wrapped exceptions are rethrown unchanged so their error number survives;
            ' any other exception is wrapped below with this phase's number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch oException As Exception
            Dim iException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oException)
            iException.ErrorNumber = CInt(enuExceptionNumber.AU4x8123_PreInit_Error)
            Trace.TraceError("Error : " & iException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw iException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
    ''' <summary>
    ''' Copies the exercise files from the source path to the destination path before Excel is
    ''' shown, then hands the same destination path to FinalTasks.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            Call Base.Component.FileSystem.FileCopy(New Base.Component.FolderInfos With _
                {.SourceFolder = Paths.SourceFilePath, _
                .DestinationFolder = Paths(Resources)})

            My.Component.ApplicationManager.Application.Visible = True

            Dim objWorkbook As XlInterop.Workbook

            ' A workbook is added because Excel has no ActiveWindow while no workbook is open; the
            ' zoom and maximise calls below need that window, and the workbook is closed once they
            ' are applied.
            objWorkbook = My.Component.ApplicationManager.Application.Workbooks.Add()

            ' Zoom is typed as Object in the interop, so the string form of 100 is accepted.
            My.Component.ApplicationManager.Application.ActiveWindow.Zoom = CStr(100)

            If Not objWorkbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlInterop.XlWindowState.xlMaximized
            End If

            objWorkbook.Close()


            My.Component.Init.FinalTasks(Paths(Resources))

        Catch oException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oException As Exception
            Dim iException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oException)
            iException.ErrorNumber = CInt(enuExceptionNumber.AU4x8123_Init_Error)
            Trace.TraceError("Error : " & iException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw iException
        Finally

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' Does no work of its own; the empty Try only keeps the shared trace and error-wrapping
    ''' pattern before the base result is returned.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

        Catch oException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch oException As Exception
            Dim iException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oException)
            iException.ErrorNumber = CInt(enuExceptionNumber.AU4x8123_InitComplete_Error)
            Trace.TraceError("Error : " & iException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw iException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    ''' <summary>
    ''' Runs three checks in order and returns the first state that is not Ok; Excel is activated
    ''' between the common tasks and the edit-mode check.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim result As ReadyState

            result = My.Component.PreTest.CommonTasks(Me.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            My.Component.ApplicationManager.Activate()

            result = My.Component.PreTest.IsInEditMode(Me.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsWorkBookHide(Me.Resources, "")
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

        Catch oException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch oException As Exception
            Dim iException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oException)
            iException.ErrorNumber = CInt(enuExceptionNumber.AU4x8123_PreTest_Error)
            Trace.TraceError("Error : " & iException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw iException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' result is replaced with a new Result first, so the caller sees only this run's score and
    ''' message; every path that does not throw returns Ok, and the outcome is carried in result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        result = New Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' The count check must come first: with no workbook open, ActiveWorkbook is Nothing
            ' and reading its Path would throw.
            If My.Component.ApplicationManager.Application.Workbooks.Count = 0 Then
                result.Score = 0

                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf My.Component.ApplicationManager.Application.ActiveWorkbook.Path <> String.Empty Then
                ' A non-empty Path means the active workbook has been saved to a folder, which
                ' scores 0.
                result.Score = 0

                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf isBasedOnTemplate(My.Component.ApplicationManager.Application.ActiveWorkbook) Then
                ' isBasedOnTemplate is True when the name does not start with the default
                ' new-workbook name, for example a workbook renamed Sales; such a workbook scores
                ' 0.
                result.Score = 0

                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else
                ' Reached only for an unsaved workbook whose name starts with the default
                ' new-workbook name; this branch falls through to the Ok return at the end instead
                ' of returning early.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch oException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch oException As Exception
            Dim iException As New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, oException)
            iException.ErrorNumber = CInt(enuExceptionNumber.AU4x8123_Test_Error)
            Trace.TraceError("Error : " & iException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw iException
        Finally

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
    ''' <summary>
    ''' Cleanup runs in a fixed order: common tasks, edit-mode check, closing new files, closing
    ''' other files, restoring the saved user parameters, then closing files in the unit and
    ''' template folders. The first state that is not Ok stops the sequence and is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim state As ReadyState

            'Mise En Commun

            state = My.Component.TestComplete.CommonTasks(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from the common tasks still closes the files in the unit and
                ' template folders before that state is returned; if that close is not Ok, its
                ' state is returned instead.
                If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            'End Mise En Commun

            state = My.Component.PreTest.IsInEditMode(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            Call My.Component.TestComplete.CloseNewFiles()

            state = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Restores what PreInit saved in userParameters, so it depends on PreInit having
            ' reached SaveUserParameters on this instance.
            Call My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

        Catch oException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch oException As Exception
            Dim iException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oException)
            iException.ErrorNumber = CInt(enuExceptionNumber.AU4x8123_TestComplete_Error)
            Trace.TraceError("Error : " & iException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw iException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Compares the workbook name, ignoring case, with the default new-workbook name for the
    ''' current UI language, and returns True when the name does not start with it. Example: with a
    ''' default name of Book, Book1 gives False and Sales gives True.
    ''' </summary>
    Private Function isBasedOnTemplate(ByVal workbook As XlInterop.Workbook) As Boolean
        Dim templateWorkbookName As String = String.Empty
        TraceHelp.DebutTrace(Me.GetType.ToString, "isBasedOnTemplate")
        Try

            templateWorkbookName = ResourceManager.GetNewWorkbookName(My.Component.ApplicationManager.GetUILanguage)

            ' The length test comes first and OrElse short-circuits, so Substring is never asked
            ' for more characters than the name has; a name shorter than the default name counts
            ' as True.
            If workbook.Name.Length < templateWorkbookName.Length OrElse workbook.Name.ToLower.Substring(0, templateWorkbookName.Length) <> templateWorkbookName.ToLower() Then
                TraceHelp.FinTrace(Me.GetType.ToString, "isBasedOnTemplate", "True")
                Return True
            End If
        Catch oException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isBasedOnTemplate")
            Throw
        Catch oException As Exception
            Dim iException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isTemplateWorkbook de la classe : " & Me.GetType.ToString, oException)
            iException.ErrorNumber = CInt(enuExceptionNumber.AU4x8123_isBasedOnTemplate_Error)
            Trace.TraceError("Error : " & iException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "isBasedOnTemplate")
            Throw iException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "isBasedOnTemplate", "False")
        Return False
    End Function
End Class
