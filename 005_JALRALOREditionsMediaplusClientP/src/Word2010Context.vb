' Checks for an exercise folder named after the configured language in the user's Personal folder,
' and creates it when it is absent. The host first calls MustInitialize, which looks up the
' "Language" option, maps it to a folder name and stores that name in jalralorExcerciceFolder
' before testing existence. InitializeContext then creates the folder from that stored name. If
' MustInitialize has not been called first, the default French name is used.
Imports System.IO.Path
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.Component.XmlConfig

Public Class Word2010Context
  Implements TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1.Component.IContextInitializer

  ''' <summary>
  ''' Filled in by the constructor with the folder of the executing assembly.
  ''' </summary>
  Private assemblyPath As String = ""
  ''' <summary>
  ''' Default name, used by CreateJalralorExercice unless IsJalralorExerciceExist has picked
  ''' another one first.
  ''' </summary>
  Private jalralorExcerciceFolder As String = "JALRALOR Exercice"

  Public Sub New()
    assemblyPath = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
  End Sub

  ''' <summary>
  ''' Case-insensitive key lookup by lowercasing both sides. On duplicate keys the earliest entry is
  ''' returned, and "" comes back when nothing matches.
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
  ''' Launches the command windowless, then sleeps in one-second steps until the process has exited.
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
  ''' Counts only entries whose session matches the current process, ignoring other users' sessions.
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

  Public Function IsJalralorExerciceExist(ByVal ComponentName As String) As Boolean
    Try
      ' For example, "De" becomes "de" and selects "JALRALOR Übungen". Both "en" and "nl" map to
      ' the English name, and unknown codes keep the last stored name.
      Select Case ComponentName.ToLower
        Case "fr", "ff"
          jalralorExcerciceFolder = "JALRALOR Exercice"
        Case "en", "ee", "fe", "ne"
          jalralorExcerciceFolder = "JALRALOR Exercise"
        Case "nl", "nn"
          jalralorExcerciceFolder = "JALRALOR Exercise"
        Case "es", "ss"
          jalralorExcerciceFolder = "JALRALOR ejercicio"
        Case "de", "dd"
          jalralorExcerciceFolder = "JALRALOR Übungen"
      End Select
      Return System.IO.Directory.Exists(IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal), jalralorExcerciceFolder))
    Catch ex As Exception
      ' On any exception the folder is treated as existing, which turns MustInitialize into False.
      Return True
    End Try
  End Function

  Public Sub CreateJalralorExercice()
    Try
      ' Creating an existing directory does nothing; failures are caught and ignored.
      System.IO.Directory.CreateDirectory(IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal), jalralorExcerciceFolder))
    Catch ex As Exception
    End Try
  End Sub

  Public Sub InitializeContext(ByVal Parameters As System.Collections.Generic.List(Of TelbeFen.Mediaplus.Client.Plugin.Interfaces.Component.XmlConfig.CustomOption)) Implements TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1.Component.IContextInitializer.InitializeContext
    CreateJalralorExercice()
  End Sub

  Public Function MustInitialize(ByVal Parameters As System.Collections.Generic.List(Of TelbeFen.Mediaplus.Client.Plugin.Interfaces.Component.XmlConfig.CustomOption)) As Boolean Implements TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1.Component.IContextInitializer.MustInitialize
    Return Not IsJalralorExerciceExist(GetCustomOptionValue("Language", Parameters))
  End Function

  Private ReadOnly Property TmpProfileDirectory() As String
    Get
      ' Joins LocalApplicationData with "Editions JALRALOR".
      Return IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData), "Editions JALRALOR")
    End Get
  End Property

End Class
