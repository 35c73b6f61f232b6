' Part 006 (Word 2016) started as the example host starts it, on the stand-in Word: the resource
' tables the AUs read, the practice file, and the learner's Word (the application the component
' created, found among the running instances as Windows' running object table finds it).
Imports Microsoft.Office.Interop.Word
Imports Microsoft.Win32

Public Class WordRun
    Inherits ComponentRun
    Implements IDisposable

    Public Shared ReadOnly Component As Reflection.Assembly = GetType(TelbeFen.Mediaplus.Components.Office.V2016.Word.Manager).Assembly

    Public Sub New()
        QuitWord()
        ' Word 2016's first run, as the stand-in process writes it, and the user's name.
        Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\16.0\Word").Close()
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\Common\UserInfo")
            key.SetValue("UserName", "Learner")
        End Using
        SetStrings("Component", "ApplicationProcessName", "WINWORD", "JalralorExercise_Folder", "JALRALOR Exercise",
                   "Custom_Office_Templates", "Custom Office Templates", "Templates_Folder", "JALRALOR", "HtmlWellDone", "Well done")
    End Sub

    ''' <summary>An AU's table: the keys and messages every Word AU reads, and its own.</summary>
    Public Sub SetAUStrings(ByVal auClass As String, ParamArray keyValues As String())
        SetStrings(auClass, {"var_registryPath_Word_Options", "Software\Microsoft\Office\16.0\Word\Options",
                             "var_registryPath_UserInfo", "Software\Microsoft\Office\Common\UserInfo",
                             "MessageBox_Title_Warning", "Warning", "General_Message_AL", "Word is busy",
                             "General_Message_E", "Word is missing", "General_Message_H", "Word was never started"}.Concat(keyValues).ToArray())
    End Sub

    ''' <summary>The Word that the component drives.</summary>
    Public ReadOnly Property Word As Application
        Get
            Return Application.Running.Last()
        End Get
    End Property

    ''' <summary>A practice file (any file opens as an empty document in the stand-in).</summary>
    Public Sub WritePracticeFile(ByVal name As String)
        File.WriteAllText(Path.Combine(SourceFolder, name), "")
    End Sub

    ''' <summary>Disposes the component, then quits any Word it left running (one it found already running).</summary>
    Public Shadows Sub Dispose() Implements IDisposable.Dispose
        MyBase.Dispose()
        QuitWord()
    End Sub

    Private Shared Sub QuitWord()
        For Each running As Application In Application.Running
            running.Quit()
        Next
    End Sub

End Class
