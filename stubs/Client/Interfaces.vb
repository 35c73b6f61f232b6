' Stand-in for the client SDK's TelbeFen.Mediaplus.Client.Plugin.Interfaces: the result of a test,
' the component's configuration and custom options, the context initializer contract and the paths
' contract.
Imports System.Xml.Linq

Namespace Global.TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

    ''' <summary>What an assigned unit's Test gives: a score (0 to 100) and an HTML message.</summary>
    Public Class Result
        Public Property Score As Integer
        Public Property Message As String
    End Class

End Namespace

Namespace Global.TelbeFen.Mediaplus.Client.Plugin.Interfaces.Component.XmlConfig

    ''' <summary>One key/value option of a component or context initializer.</summary>
    Public Class CustomOption
        Public Property Key As String
        Public Property Value As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal key As String, ByVal value As String)
            Me.Key = key
            Me.Value = value
        End Sub
    End Class

    ''' <summary>
    ''' A component's configuration, as the client reads it from its XML element:
    ''' &lt;Component Assembly="…" SourceFilePath="…" ResourceFolder="…" AnimatedAusFolder="…"&gt;
    ''' &lt;CustomOption Key="…" Value="…"/&gt; &lt;AssignedUnit Id="…"/&gt; &lt;/Component&gt;.
    ''' Relative paths are taken from the configuration file's folder.
    ''' </summary>
    Public Class ComponentConfiguration
        Public Property Assembly As String
        Public Property SourceFilePath As String
        Public Property ResourceFolder As String
        Public Property BaseAnimatedAusUri As String
        Public ReadOnly Property CustomOptions As New List(Of CustomOption)
        Public ReadOnly Property AssignedUnits As New List(Of String)

        Public Shared Function FromXml(ByVal element As XElement, ByVal baseFolder As String) As ComponentConfiguration
            Dim full = Function(name As String) As String
                           Dim value As String = CStr(element.Attribute(name))
                           Return If(String.IsNullOrEmpty(value), value, Path.GetFullPath(Path.Combine(baseFolder, value)))
                       End Function
            Dim config As New ComponentConfiguration With {
                .Assembly = full("Assembly"),
                .SourceFilePath = full("SourceFilePath"),
                .ResourceFolder = full("ResourceFolder")}
            If full("AnimatedAusFolder") IsNot Nothing Then config.BaseAnimatedAusUri = New Uri(full("AnimatedAusFolder") & Path.DirectorySeparatorChar).AbsoluteUri
            For Each e As XElement In element.Elements("CustomOption")
                config.CustomOptions.Add(New CustomOption(CStr(e.Attribute("Key")), CStr(e.Attribute("Value"))))
            Next
            For Each e As XElement In element.Elements("AssignedUnit")
                config.AssignedUnits.Add(CStr(e.Attribute("Id")))
            Next
            Return config
        End Function

        ''' <summary>The value of the first option with that key (case ignored), or Nothing.</summary>
        Public Function GetCustomOptionValue(ByVal key As String) As String
            For Each co As CustomOption In CustomOptions
                If String.Equals(co.Key, key, StringComparison.OrdinalIgnoreCase) Then Return co.Value
            Next
            Return Nothing
        End Function
    End Class

End Namespace

Namespace Global.TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1.Component

    ''' <summary>Prepares the user's context before a session (the client calls MustInitialize, then InitializeContext when it answers True).</summary>
    Public Interface IContextInitializer
        Function MustInitialize(ByVal Parameters As List(Of Interfaces.Component.XmlConfig.CustomOption)) As Boolean
        Sub InitializeContext(ByVal Parameters As List(Of Interfaces.Component.XmlConfig.CustomOption))
    End Interface

    ''' <summary>The paths the client gives a component.</summary>
    Public Interface Paths
        ReadOnly Property BaseAnimatedAusUri As String
    End Interface

End Namespace
