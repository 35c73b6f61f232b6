' Test helper: starts a part's component as the example host does (MediaplusClient's StartComponent),
' in a temporary folder that holds the practice files (Source), the client's resource files
' (Resources) and the animations' pages (Animations), and keeps what the host prints.
Imports System.Reflection
Imports System.Xml.Linq
Imports Microsoft.Office.StandIn
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.Component.XmlConfig
Imports ComponentManager = TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component.Manager

Public Class ComponentRun
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "component-run-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Output As New StringWriter()
    Public Manager As ComponentManager
    Public LastResult As Result
    ''' <summary>How many stand-in Office processes this test process had started before this run.</summary>
    Private ReadOnly startedBefore As Integer = OfficeProcess.StartedIds.Count

    Public Sub New()
        Directory.CreateDirectory(SourceFolder)
        Directory.CreateDirectory(ResourceFolder)
        Directory.CreateDirectory(AnimationFolder)
    End Sub

    Public ReadOnly Property SourceFolder As String
        Get
            Return Path.Combine(Folder, "Source")
        End Get
    End Property

    Public ReadOnly Property ResourceFolder As String
        Get
            Return Path.Combine(Folder, "Resources")
        End Get
    End Property

    Public ReadOnly Property AnimationFolder As String
        Get
            Return Path.Combine(Folder, "Animations")
        End Get
    End Property

    ''' <summary>Writes a resource table (an AU's class name, or "Component"): key, value, key, value, …</summary>
    Public Sub SetStrings(ByVal table As String, ParamArray keyValues As String())
        Dim root As New XElement("Resources")
        For i As Integer = 0 To keyValues.Length - 1 Step 2
            root.Add(New XElement("String", New XAttribute("Key", keyValues(i)), keyValues(i + 1)))
        Next
        root.Save(Path.Combine(ResourceFolder, table & ".xml"))
    End Sub

    ''' <summary>Starts the component of that assembly with the options (key, value, …) on the assigned units.</summary>
    Public Function Start(ByVal component As Assembly, ByVal ids As String(), ParamArray options As String()) As ComponentManager
        Dim config As New ComponentConfiguration With {
            .Assembly = component.Location, .SourceFilePath = SourceFolder, .ResourceFolder = ResourceFolder,
            .BaseAnimatedAusUri = New Uri(AnimationFolder & Path.DirectorySeparatorChar).AbsoluteUri}
        config.AssignedUnits.AddRange(ids)
        For i As Integer = 0 To options.Length - 1 Step 2
            config.CustomOptions.Add(New CustomOption(options(i), options(i + 1)))
        Next
        Manager = MediaplusClient.Program.StartComponent(config, Output)
        AddHandler Manager.Tested, Sub(r As Result) LastResult = r
        Return Manager
    End Function

    ''' <summary>Disposes the component, then ends by its id each stand-in Office process started during this run that still runs (a failed test's).</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Manager IsNot Nothing Then Manager.Dispose()
        For Each id As Integer In OfficeProcess.StartedIds.Skip(startedBefore).ToArray()
            Try
                Process.GetProcessById(id).Kill()
            Catch ex As ArgumentException
            Catch ex As InvalidOperationException
            End Try
        Next
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub

End Class
