' The example host (stand-in for the training client's part in starting a plug-in): it runs a
' context initializer, or starts a component and drives its assigned units by typed commands.
'   mono MediaplusClient.exe host-config.xml
' See README.md for the host configuration.
Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.Component.XmlConfig
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports ComponentManager = TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component.Manager

Public Module Program

    Function Main(ByVal args As String()) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: MediaplusClient.exe host-config.xml")
            Return 2
        End If
        Dim file As String = Path.GetFullPath(args(0))
        Dim root As XElement = XDocument.Load(file).Root
        Dim folder As String = Path.GetDirectoryName(file)
        Dim context As XElement = root.Element("ContextInitializer")
        If context IsNot Nothing Then Return RunContextInitializer(context, folder)
        Return RunComponent(ComponentConfiguration.FromXml(root.Element("Component"), folder))
    End Function

    ''' <summary>MustInitialize, then InitializeContext when it answers True.</summary>
    Private Function RunContextInitializer(ByVal element As XElement, ByVal folder As String) As Integer
        Dim config As ComponentConfiguration = ComponentConfiguration.FromXml(element, folder)
        Dim initializer As IContextInitializer = CType(Assembly.LoadFrom(config.Assembly).CreateInstance(CStr(element.Attribute("Class")), True), IContextInitializer)
        If initializer Is Nothing Then
            Console.Error.WriteLine("No class " & CStr(element.Attribute("Class")))
            Return 1
        End If
        Dim must As Boolean = initializer.MustInitialize(config.CustomOptions)
        Console.WriteLine("MustInitialize: " & must)
        If must Then
            initializer.InitializeContext(config.CustomOptions)
            Console.WriteLine("InitializeContext: done")
            Console.WriteLine("MustInitialize: " & initializer.MustInitialize(config.CustomOptions))
        End If
        Return 0
    End Function

    ''' <summary>Starts the component, then reads the commands test, next, again, quit, until the component ends.</summary>
    Private Function RunComponent(ByVal config As ComponentConfiguration) As Integer
        Using manager As ComponentManager = StartComponent(config, Console.Out)
            Do Until manager.Quitted
                System.Windows.Forms.Application.DoEvents()
                Console.WriteLine(If(manager.CurrentAU Is Nothing, "(no assigned unit)", "AU " & manager.CurrentAU.Id) & " - test, next, again or quit?")
                Dim command As String = Console.ReadLine()
                Select Case If(command, "quit").Trim().ToLowerInvariant()
                    Case "test" : If Not manager.TestCurrentAU() Then Console.WriteLine("Not tested.")
                    Case "next" : manager.GoToNextAU()
                    Case "again" : manager.StartAgain()
                    Case "quit"
                        If Not manager.Quit() AndAlso command Is Nothing Then Exit Do
                    Case Else : Console.WriteLine("Unknown command.")
                End Select
            Loop
            If manager.Quitted Then Console.WriteLine("Quit.")
        End Using
        Return 0
    End Function

    ''' <summary>
    ''' Loads the component's assembly, creates its Manager (the subclass of the SDK's component
    ''' Manager), prints what it reports to output, and starts it: its first assigned unit is ready.
    ''' </summary>
    Public Function StartComponent(ByVal config As ComponentConfiguration, ByVal output As TextWriter) As ComponentManager
        Dim component As Assembly = Assembly.LoadFrom(config.Assembly)
        Dim managerType As Type = component.GetTypes().First(Function(t) GetType(ComponentManager).IsAssignableFrom(t) AndAlso Not t.IsAbstract)
        Dim manager As ComponentManager = CType(Activator.CreateInstance(managerType, True), ComponentManager)
        AddHandler manager.PhaseEnded, Sub(phase As String, state As ReadyState) output.WriteLine("AU " & manager.CurrentAU.Id & " " & phase & ": " & state.ReadyState.ToString())
        AddHandler manager.MessageShown, Sub(content As MessageBoxContent) output.WriteLine("Message [" & content.Title & "] " & content.Message)
        AddHandler manager.Tested, Sub(result As Result) output.WriteLine("Score: " & result.Score & Environment.NewLine & "Message: " & result.Message)
        AddHandler manager.ExceptionThrown, Sub(text As String) output.WriteLine("Exception: " & text)
        manager.Start(config)
        Return manager
    End Function

End Module
