' Prepares a fresh Word 2013 profile by launching Word once until it writes its user settings.
' MustInitialize asks IsWordReady whether the WordName value is under the HKCU Office 15.0 Word
' key. When it is absent, InitializeContext runs InitWord with the "WordPath" option. InitWord
' waits for a WINWORD process in this session, polls the registry until the value appears, asks
' that instance to close and waits until none remain. Each process snapshot is disposed before the
' next one is taken.
Imports System.IO.Path
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.Component.XmlConfig

Public Class Word2013Context
  Implements TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1.Component.IContextInitializer

  ''' <summary>
  ''' Lowercases both key strings for a case-insensitive match, returning the first match or "" when
  ''' absent.
  ''' </summary>
  Private Function GetCustomOptionValue(ByVal KeyName As String, ByVal List As List(Of CustomOption)) As String
    For Each CO As CustomOption In List
      If CO.Key.ToLower = KeyName.ToLower Then
        Return CO.Value
      End If
    Next
    Return ""
  End Function

  ''' <summary>
  ''' Starts the command without a window and blocks, polling every second until it exits.
  ''' </summary>
  Private Sub StartCmd(ByVal siCmd As String, ByVal siArg As String)
    Dim p As New System.Diagnostics.Process()
    p.StartInfo.FileName = siCmd
    p.StartInfo.Arguments = siArg
    p.StartInfo.CreateNoWindow = True
    p.Start()
    Do Until p.HasExited
      System.Threading.Thread.Sleep(1000)
    Loop
    p.Close()
  End Sub

  ''' <summary>
  ''' Counts only processes in the current session, so Word instances of other logged-on users do
  ''' not count.
  ''' </summary>
  Private Function CountProcess(ByVal ProcList As Process()) As Integer
    Dim toReturn As Integer = 0
    For Each proc As Process In ProcList
      If proc.SessionId = System.Diagnostics.Process.GetCurrentProcess.SessionId Then
        toReturn += 1
      End If
    Next
    Return toReturn
  End Function

  Private Sub DisposeProcesses(ByVal ProcList As Process())
    ' Needed because the first pass of InitWord's polling loop hands over a list that is still
    ' Nothing.
    If ProcList Is Nothing Then Return
    For Each proc As Process In ProcList
      proc.Dispose()
    Next
  End Sub

  ''' <summary>
  ''' Pre-run Microsoft Word until it has written its user settings in HKCU
  ''' </summary>
  Private Sub InitWord(ByVal WordPath As String)
    Dim nbProc As Integer
    Dim wordReady As Boolean

    Dim p As New System.Diagnostics.Process()
    Trace.TraceInformation("Ouverture de Word")

    p.StartInfo.FileName = WordPath
    p.Start()

    Dim plist As Process()

    ' Polls every 500 ms, disposing the previous snapshot, until at least one WINWORD runs in this
    ' session.
    Do
      System.Threading.Thread.Sleep(500)
      DisposeProcesses(plist)
      plist = System.Diagnostics.Process.GetProcessesByName("WINWORD", ".")
      nbProc = CountProcess(plist)
    Loop While nbProc <= 0

    wordReady = False
    Do
      ' Checks the registry every 100 ms, with no upper bound on the wait.
      System.Threading.Thread.Sleep(100)
      wordReady = IsWordReady()
    Loop While Not wordReady

    ' Uses the last snapshot from the first loop, and sends a close request only to the first
    ' same-session instance found.
    For Each proc As Process In plist
      If proc.SessionId = System.Diagnostics.Process.GetCurrentProcess.SessionId Then
        proc.CloseMainWindow()
        Exit For
      End If
    Next

    ' InitWord only returns once no WINWORD remains in this session, so the settings are complete
    ' when the host continues.
    Do
      System.Threading.Thread.Sleep(500)
      DisposeProcesses(plist)
      plist = System.Diagnostics.Process.GetProcessesByName("WINWORD", ".")
      nbProc = CountProcess(plist)
    Loop While nbProc <> 0
    DisposeProcesses(plist)
    p.Dispose()
  End Sub

  ''' <summary>
  ''' Check if Word 2013 has written its WordName value in HKCU
  ''' </summary>
  Private Function IsWordReady() As Boolean
    IsWordReady = False
    ' Opens the key read-only; Nothing means Word 15.0 has never written its Word settings for
    ' this user.
    Dim officeKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Word")
    If (officeKey IsNot Nothing) Then
      Dim wordProductId = CType(officeKey.GetValue("WordName"), String)
      IsWordReady = (wordProductId IsNot Nothing)
      officeKey.Close()
    End If
  End Function

  Public Sub InitializeContext(ByVal Parameters As System.Collections.Generic.List(Of TelbeFen.Mediaplus.Client.Plugin.Interfaces.Component.XmlConfig.CustomOption)) Implements TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1.Component.IContextInitializer.InitializeContext
    InitWord(GetCustomOptionValue("WordPath", Parameters))
  End Sub

  Public Function MustInitialize(ByVal Parameters As System.Collections.Generic.List(Of TelbeFen.Mediaplus.Client.Plugin.Interfaces.Component.XmlConfig.CustomOption)) As Boolean Implements TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1.Component.IContextInitializer.MustInitialize
    ' True only while WordName is missing, so Word is launched once per profile.
    Return Not IsWordReady()
  End Function
End Class
