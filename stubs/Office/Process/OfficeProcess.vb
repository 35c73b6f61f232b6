' Stand-in for an Office program's process (EXCEL, WINWORD, POWERPNT, MSACCESS, OUTLOOK). Office
' itself can't run here: this process only stands where the parts look for Office's process. It runs
' under the Office executable's name (a copy of the Mono runtime so named), writes on start the HKCU
' keys that Office writes on its first run for its version, and stays until it is closed.
'   <copy of mono named WINWORD> OfficeProcess.exe Word 15.0
Imports Microsoft.Win32

Public Module OfficeProcess

    ''' <summary>Writes the first-run keys of the application and version, says "ready", and waits to be closed.</summary>
    Public Function Main(ByVal args As String()) As Integer
        If args.Length <> 2 Then
            Console.Error.WriteLine("usage: OfficeProcess.exe <Word|Excel|PowerPoint|Access|Outlook> <15.0|16.0>")
            Return 2
        End If
        WriteFirstRunKeys(args(0), args(1))
        Console.WriteLine("ready")
        Console.Out.Flush()
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Return 0
    End Function

    ''' <summary>
    ''' The keys Office writes for the user on its first run: the application's key (Word's WordName,
    ''' Outlook's DefaultProfile when it has none), the template folders, and the user's name when unset.
    ''' </summary>
    Private Sub WriteFirstRunKeys(ByVal application As String, ByVal version As String)
        Dim office As String = "Software\Microsoft\Office\" & version & "\"
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(office & application)
            If application = "Word" Then key.SetValue("WordName", "Microsoft Word")
            If application = "Outlook" AndAlso key.GetValue("DefaultProfile") Is Nothing Then key.SetValue("DefaultProfile", "Outlook")
        End Using
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\Common\UserInfo")
            If key.GetValue("UserName") Is Nothing Then key.SetValue("UserName", Environment.UserName)
        End Using
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(office & "Common\General")
            key.SetValue("Templates", "Templates")
            key.SetValue("Signatures", "Signatures")
        End Using
    End Sub

    ''' <summary>The ids of the processes that Start started from this process, oldest first.</summary>
    Public ReadOnly StartedIds As New List(Of Integer)

    ''' <summary>
    ''' Starts the stand-in process of an Office program under its executable's name (EXCEL,
    ''' WINWORD, …) and returns it once it has written its keys.
    ''' </summary>
    Public Function Start(ByVal executableName As String, ByVal application As String, ByVal version As String) As Process
        Dim runtime As String = Process.GetCurrentProcess().MainModule.FileName
        Dim folder As String = Path.Combine(Path.GetTempPath(), "office-stand-in")
        Dim named As String = Path.Combine(folder, executableName)
        If Not File.Exists(named) Then
            Directory.CreateDirectory(folder)
            Dim copy As String = named & "." & Process.GetCurrentProcess().Id
            File.Copy(runtime, copy, True)
            Try
                File.Move(copy, named)
            Catch ex As IOException
                File.Delete(copy)
            End Try
        End If
        ' Started in the background by a shell, so that it is not this process's own child: Mono names
        ' its own children after the file it started, not after the program that runs. The shell waits
        ' for it, so that it is reaped as soon as it ends.
        Dim info As New ProcessStartInfo("/bin/sh", "-c '""$0"" ""$@"" & echo $!; wait' """ & named & """ """ & GetType(OfficeProcess).Assembly.Location & """ " & application & " " & version) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using shell As Process = Process.Start(info)
            Dim id As Integer = CInt(shell.StandardOutput.ReadLine())
            shell.StandardOutput.ReadLine()
            SyncLock StartedIds
                StartedIds.Add(id)
            End SyncLock
            Return Process.GetProcessById(id)
        End Using
    End Function

End Module
