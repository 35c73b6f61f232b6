' Stand-in for the client SDK's TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component: the paths the
' client gives a component, and the component manager that takes the assigned units through their
' phases (the client's part in running a component).
Imports System.Reflection
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.Component.XmlConfig

Namespace Global.TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component

    ''' <summary>The folders the client gives a component; the component manager fills them.</summary>
    Public Class Paths
        Implements Interfaces.V1.Component.Paths

        ''' <summary>The folder of the exercise's practice files.</summary>
        Public ReadOnly Property SourceFilePath As String
            Get
                Return pioSourceFilePath
            End Get
        End Property

        ''' <summary>The user's documents folder.</summary>
        Public ReadOnly Property PersonalFolder As String
            Get
                Return Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            End Get
        End Property

        ''' <summary>The base URI of the animated assigned units' pages.</summary>
        Public ReadOnly Property BaseAnimatedAusUri As String Implements Interfaces.V1.Component.Paths.BaseAnimatedAusUri
            Get
                Return pioBaseAnimatedAusUri
            End Get
        End Property

        Friend pioSourceFilePath As String
        Friend pioBaseAnimatedAusUri As String
    End Class

    ''' <summary>
    ''' Runs a component: reads its configuration, sets its paths and takes its assigned units, one
    ''' at a time, through their phases. The client calls Start, then TestCurrentAU, GoToNextAU,
    ''' StartAgain and Quit as the learner asks; they run the overridable Manage* steps.
    ''' </summary>
    Public Class Manager
        Implements IDisposable

        Protected pioPaths As Paths
        Private pioConfig As ComponentConfiguration
        Private pioResources As V1.ResourceManager
        Private pioCurrentAU As V1.AssignedUnit.Manager
        Private pioFactory As V1.AssignedUnit.Factory
        Private pioIndex As Integer
        Private pioStarted As Boolean
        Private pioCompleted As Boolean = True
        Private pioQuitted As Boolean

        ''' <summary>A phase of the current assigned unit has ended with this state.</summary>
        Public Event PhaseEnded(ByVal phase As String, ByVal state As ReadyState)
        ''' <summary>A message is shown to the learner (between MessageBoxOnShown and MessageBoxOnClosed).</summary>
        Public Event MessageShown(ByVal content As MessageBoxContent)
        ''' <summary>The current assigned unit has been tested.</summary>
        Public Event Tested(ByVal result As Result)
        ''' <summary>A phase has thrown: the exception as text.</summary>
        Public Event ExceptionThrown(ByVal SerializedException As String)

        Public Sub New()
        End Sub

        Protected Property Paths As Paths
            Get
                Return pioPaths
            End Get
            Set(ByVal value As Paths)
                pioPaths = value
            End Set
        End Property

        Protected ReadOnly Property Config As ComponentConfiguration
            Get
                Return pioConfig
            End Get
        End Property

        ''' <summary>The component's shared strings.</summary>
        Protected ReadOnly Property Resources As V1.ResourceManager
            Get
                Return pioResources
            End Get
        End Property

        ''' <summary>The assigned unit being run (Nothing before the first, or when it could not be created).</summary>
        Public ReadOnly Property CurrentAU As V1.AssignedUnit.Manager
            Get
                Return pioCurrentAU
            End Get
        End Property

        ''' <summary>True once the component has ended: the learner quit, or a phase's state ended it.</summary>
        Public ReadOnly Property Quitted As Boolean
            Get
                Return pioQuitted
            End Get
        End Property

#Region " The client's calls "

        ''' <summary>Reads the configuration, sets the paths and starts the first assigned unit.</summary>
        Public Sub Start(ByVal configuration As ComponentConfiguration)
            pioConfig = configuration
            GetConfiguration()
            SetPaths()
            pioIndex = 0
            StartCurrentAU()
        End Sub

        ''' <summary>Tests the current assigned unit, then completes it; True when it was tested. Only an assigned unit that started and has not completed is tested.</summary>
        Public Function TestCurrentAU() As Boolean
            If pioCurrentAU Is Nothing OrElse Not pioStarted OrElse pioCompleted Then Return False
            If Not ManageTestCurrentAU() Then Return False
            ManageTestCompleteCurrentAU()
            Return True
        End Function

        Public Sub GoToNextAU()
            ManageGoToNextAU()
        End Sub

        Public Sub StartAgain()
            FormsManagerOnStartAgain()
        End Sub

        ''' <summary>Asks to quit; True when the component has quit.</summary>
        Public Function Quit() As Boolean
            RunHook(AddressOf FormsManagerOnQuit)
            Return pioQuitted
        End Function

#End Region

#Region " Overridable steps "

        ''' <summary>Loads the configuration the client was started with.</summary>
        Protected Overridable Sub GetConfiguration()
            If pioConfig Is Nothing Then pioConfig = New ComponentConfiguration()
            V1.ResourceManager.ResourceFolder = If(pioConfig.ResourceFolder, "")
            pioResources = New V1.ResourceManager(V1.ResourceManager.BaseTableName, Me.GetType().Assembly)
        End Sub

        ''' <summary>Fills the paths object (a new one unless the component has set its own).</summary>
        Protected Overridable Sub SetPaths()
            If pioPaths Is Nothing Then pioPaths = New Paths()
            pioPaths.pioSourceFilePath = pioConfig.SourceFilePath
            pioPaths.pioBaseAnimatedAusUri = pioConfig.BaseAnimatedAusUri
        End Sub

        ''' <summary>Completes the current assigned unit and starts the next; after the last one, the last stays current.</summary>
        Protected Overridable Sub ManageGoToNextAU()
            CompleteCurrentAU()
            If pioIndex + 1 >= pioConfig.AssignedUnits.Count Then Return
            pioIndex += 1
            StartCurrentAU()
        End Sub

        ''' <summary>PreTest then Test; True when the assigned unit was tested.</summary>
        Protected Overridable Function ManageTestCurrentAU() As Boolean
            If RunPhase("PreTest", Function() pioCurrentAU.PreTest()) <> ReadyState.EnuReadyState.Ok Then Return False
            Dim result As Result = Nothing
            If RunPhase("Test", Function() pioCurrentAU.Test(result)) <> ReadyState.EnuReadyState.Ok Then Return False
            RaiseEvent Tested(If(result, New Result()))
            Return True
        End Function

        Protected Overridable Function ManageTestCompleteCurrentAU() As Boolean
            pioCompleted = RunPhase("TestComplete", Function() pioCurrentAU.TestComplete()) = ReadyState.EnuReadyState.Ok
            Return pioCompleted
        End Function

        ''' <summary>Starts the current assigned unit again, from a new instance.</summary>
        Protected Overridable Sub FormsManagerOnStartAgain()
            CompleteCurrentAU()
            StartCurrentAU()
        End Sub

        ''' <summary>
        ''' Quits when BeforeQuit allows it (the assigned unit completed, its application hidden), else shows
        ''' its message. With no current assigned unit, or when BeforeQuit throws (reported), it quits.
        ''' </summary>
        Protected Overridable Sub FormsManagerOnQuit()
            Dim content As MessageBoxContent = Nothing
            Dim allowed As Boolean = True
            If pioCurrentAU IsNot Nothing Then RunHook(Sub() allowed = BeforeQuit(content))
            If allowed Then
                CompleteCurrentAU()
                If pioCurrentAU IsNot Nothing Then RunHook(AddressOf HideApplication)
                pioQuitted = True
            ElseIf content IsNot Nothing Then
                ShowMessage(content)
            End If
        End Sub

        Protected Overridable Function BeforeQuit(ByRef msgboxContent As MessageBoxContent) As Boolean
            Return True
        End Function

        Protected Overridable Sub MessageBoxOnShown(ByVal sender As Object, ByVal e As EventArgs)
        End Sub

        Protected Overridable Sub MessageBoxOnClosed(ByVal sender As Object, ByVal e As EventArgs)
        End Sub

        Protected Overridable Sub ShowApplication()
        End Sub

        Protected Overridable Sub HideApplication()
        End Sub

        Protected Overridable Sub SetFocusApplication()
        End Sub

        Protected Overridable Sub SuspendApplicationLayout()
        End Sub

        Protected Overridable Sub ResumeApplicationLayout()
        End Sub

#End Region

        ''' <summary>
        ''' Creates the current assigned unit and runs PreInit, Init and InitComplete; shows the application
        ''' when all succeed. A phase that answers ShowDialogAndImmediateExit ends the component at once,
        ''' ShowDialogAndExit after TestComplete; ShowDialogAndGoToNextAU goes to the next assigned unit;
        ''' another state leaves the assigned unit current.
        ''' </summary>
        Private Sub StartCurrentAU()
            pioCurrentAU = Nothing
            pioStarted = False
            pioCompleted = True
            If pioIndex >= pioConfig.AssignedUnits.Count Then Return
            Dim id As String = pioConfig.AssignedUnits(pioIndex)
            Try
                pioCurrentAU = CreateAssignedUnit(id)
                pioCurrentAU.Attach(id, pioPaths)
                pioCurrentAU.SetResource(Me.GetType().Assembly)
            Catch ex As Exception
                pioCurrentAU = Nothing
                RaiseEvent ExceptionThrown(ex.ToString())
                Return
            End Try
            pioCompleted = False
            RunHook(AddressOf SuspendApplicationLayout)
            Dim state As ReadyState.EnuReadyState = RunPhase("PreInit", Function() pioCurrentAU.PreInit())
            If state = ReadyState.EnuReadyState.Ok Then state = RunPhase("Init", Function() pioCurrentAU.Init())
            If state = ReadyState.EnuReadyState.Ok Then state = RunPhase("InitComplete", Function() pioCurrentAU.InitComplete())
            RunHook(AddressOf ResumeApplicationLayout)
            Select Case state
                Case ReadyState.EnuReadyState.Ok
                    pioStarted = True
                    RunHook(AddressOf ShowApplication)
                    RunHook(AddressOf SetFocusApplication)
                Case ReadyState.EnuReadyState.ShowDialogAndImmediateExit
                    pioCompleted = True
                    pioQuitted = True
                Case ReadyState.EnuReadyState.ShowDialogAndExit
                    CompleteCurrentAU()
                    pioQuitted = True
                Case ReadyState.EnuReadyState.ShowDialogAndGoToNextAU
                    ManageGoToNextAU()
            End Select
        End Sub

        ''' <summary>Runs a notification of the component; an exception is reported through ExceptionThrown.</summary>
        Private Sub RunHook(ByVal hook As Action)
            Try
                hook()
            Catch ex As Exception
                RaiseEvent ExceptionThrown(ex.ToString())
            End Try
        End Sub

        ''' <summary>The class AU&lt;id&gt; of the component's assembly, else what the component's factory creates.</summary>
        Private Function CreateAssignedUnit(ByVal id As String) As V1.AssignedUnit.Manager
            Dim component As Assembly = Me.GetType().Assembly
            Dim types As Type() = component.GetTypes()
            For Each t As Type In types
                If String.Equals(t.Name, "AU" & id, StringComparison.OrdinalIgnoreCase) AndAlso GetType(V1.AssignedUnit.Manager).IsAssignableFrom(t) AndAlso Not t.IsAbstract Then
                    Return CType(Activator.CreateInstance(t, True), V1.AssignedUnit.Manager)
                End If
            Next
            If pioFactory Is Nothing Then
                Dim factoryType As Type = types.FirstOrDefault(Function(t) GetType(V1.AssignedUnit.Factory).IsAssignableFrom(t) AndAlso Not t.IsAbstract)
                If factoryType Is Nothing Then Throw New TypeLoadException("No assigned unit AU" & id & " in " & component.GetName().Name & ".")
                pioFactory = CType(Activator.CreateInstance(factoryType, True), V1.AssignedUnit.Factory)
                pioFactory.Invoke(GetType(V1.AssignedUnit.PreInitializeAttribute))
                pioFactory.Invoke(GetType(V1.AssignedUnit.InitializeAttribute))
            End If
            Return CType(pioFactory.Invoke(GetType(V1.AssignedUnit.CreateAssignedUnitAttribute)), V1.AssignedUnit.Manager)
        End Function

        ''' <summary>Runs TestComplete on a started assigned unit that has not had it, so the user's settings come back.</summary>
        Private Sub CompleteCurrentAU()
            If pioCurrentAU IsNot Nothing AndAlso Not pioCompleted Then ManageTestCompleteCurrentAU()
        End Sub

        ''' <summary>
        ''' Runs a phase: its state is reported and its message shown; an exception is reported through
        ''' ExceptionThrown (the phase failed: Ko). Answers the phase's state.
        ''' </summary>
        Private Function RunPhase(ByVal phase As String, ByVal run As Func(Of ReadyState)) As ReadyState.EnuReadyState
            Dim state As ReadyState
            Try
                state = run()
            Catch ex As Exception
                RaiseEvent ExceptionThrown(ex.ToString())
                Return ReadyState.EnuReadyState.Ko
            End Try
            If state Is Nothing Then state = New ReadyState(ReadyState.EnuReadyState.Ko)
            RaiseEvent PhaseEnded(phase, state)
            If state.MessageBoxContent IsNot Nothing Then ShowMessage(state.MessageBoxContent)
            Return state.ReadyState
        End Function

        Private Sub ShowMessage(ByVal content As MessageBoxContent)
            MessageBoxOnShown(Me, EventArgs.Empty)
            RaiseEvent MessageShown(content)
            MessageBoxOnClosed(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso pioFactory IsNot Nothing Then
                pioFactory.Invoke(GetType(V1.AssignedUnit.DisposeAttribute))
                pioFactory = Nothing
            End If
        End Sub

        ''' <summary>Releases the component; an exception of the component's Dispose is reported through ExceptionThrown.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            RunHook(Sub() Dispose(True))
            GC.SuppressFinalize(Me)
        End Sub

    End Class

End Namespace
