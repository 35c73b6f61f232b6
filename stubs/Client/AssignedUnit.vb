' Stand-in for the client SDK's TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit: the base of
' an assigned unit (one exercise), its factory and the factory's markers.
Imports System.Reflection
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Namespace Global.TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit

    ''' <summary>
    ''' An assigned unit: the client gives it its resources (SetResource) and paths, then runs its
    ''' phases in order: PreInit, Init, InitComplete, (the learner works), PreTest, Test, TestComplete.
    ''' Each phase of the base succeeds; the base Test gives the result of a success, for the units
    ''' that check the learner's work in PreTest.
    ''' </summary>
    Public MustInherit Class Manager

        Protected pioResources As ResourceManager
        Protected pioPaths As V1.Component.Paths
        Private pioId As String

        Public Sub New()
        End Sub

        ''' <summary>The unit's id: its class name without "AU", unless the client named it otherwise.</summary>
        Public ReadOnly Property Id As String
            Get
                If pioId IsNot Nothing Then Return pioId
                Dim name As String = Me.GetType().Name
                If name.StartsWith("AU", StringComparison.OrdinalIgnoreCase) Then name = name.Substring(2)
                Return name
            End Get
        End Property

        Public Overridable ReadOnly Property Guid As Guid
            Get
                Return Guid.Empty
            End Get
        End Property

        Public ReadOnly Property Resources As ResourceManager
            Get
                Return pioResources
            End Get
        End Property

        Protected Property Paths As V1.Component.Paths
            Get
                Return pioPaths
            End Get
            Set(ByVal value As V1.Component.Paths)
                pioPaths = value
            End Set
        End Property

        ''' <summary>Gives the unit the strings of its table (named after its class).</summary>
        Public Overridable Sub SetResource(ByVal resourceAssembly As Assembly)
            pioResources = New ResourceManager(Me.GetType().Name, resourceAssembly)
        End Sub

        ''' <summary>Called by the component manager: the id it asked for and the component's paths.</summary>
        Friend Sub Attach(ByVal id As String, ByVal paths As V1.Component.Paths)
            pioId = id
            pioPaths = paths
        End Sub

        Public Overridable Function PreInit() As ReadyState
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        End Function

        Public Overridable Function Init() As ReadyState
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        End Function

        Public Overridable Function InitComplete() As ReadyState
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        End Function

        Public Overridable Function PreTest() As ReadyState
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        End Function

        ''' <summary>The learner's work passed PreTest's checks: the result of a success.</summary>
        Public Overridable Function Test(ByRef result As Result) As ReadyState
            result = New Result With {.Score = 100, .Message = pioResources.HtmlWellDone}
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        End Function

        Public Overridable Function TestComplete() As ReadyState
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        End Function

        Public Overridable Sub ShowApplication()
        End Sub

        Public Overridable Sub HideApplication()
        End Sub

    End Class

    ''' <summary>
    ''' A component's own way of creating an assigned unit; the client finds its lifecycle methods
    ''' by their attributes.
    ''' </summary>
    Public MustInherit Class Factory

        Public MustOverride Function CreateAssignedUnit() As Manager

        Public Overridable Sub PreInit()
        End Sub

        Public Overridable Sub Init()
        End Sub

        Protected Overridable Sub Dispose()
            Dispose(True)
        End Sub

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        End Sub

        ''' <summary>Runs the method of the factory that carries the attribute, if there is one.</summary>
        Friend Function Invoke(ByVal marker As Type) As Object
            For Each m As MethodInfo In Me.GetType().GetMethods(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                If m.GetParameters().Length = 0 AndAlso m.IsDefined(marker, True) Then Return m.Invoke(Me, Nothing)
            Next
            Return Nothing
        End Function

    End Class

    <AttributeUsage(AttributeTargets.Method)>
    Public Class CreateAssignedUnitAttribute
        Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Method)>
    Public Class InitializeAttribute
        Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Method)>
    Public Class PreInitializeAttribute
        Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Method)>
    Public Class DisposeAttribute
        Inherits Attribute
    End Class

End Namespace
