' Part 009 (Word 2013) started as the example host starts it, on the stand-in Word: the resource
' tables the AUs read, the practice file, and the learner's Word (the application the component
' created, found among the running instances as Windows' running object table finds it).
Imports System.Xml.Linq
Imports Microsoft.Office.Interop.Word
Imports Microsoft.Win32

Public Class WordRun
    Inherits ComponentRun
    Implements IDisposable

    Public Shared ReadOnly Component As Reflection.Assembly = GetType(TelbeFen.Mediaplus.Components.Office.V2013.Word.Manager).Assembly

    Public Sub New()
        ' This machine's Office is 2013: the Word that New Word.Application gives.
        Environment.SetEnvironmentVariable("OFFICE_VERSION", "15.0")
        QuitWord()
        ' Word 2013's first run, as the stand-in process writes it, and the user's name.
        Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\15.0\Word").Close()
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\Common\UserInfo")
            key.SetValue("UserName", "Learner")
        End Using
        SetStrings("Component", "ApplicationProcessName", "WINWORD", "JalralorExercise_Folder", "JALRALOR Exercise",
                   "Custom_Office_Templates", "Custom Office Templates", "Templates_Folder", "JALRALOR", "HtmlWellDone", "Well done",
                   "General_Message_AL", "Close the dialog box first", "MessageBox_Title_Warning", "Warning", "var_bookmarkInfo_Name", "Info")
    End Sub

    ''' <summary>An AU's table: the keys and messages every Word AU reads, and its own.</summary>
    Public Sub SetAUStrings(ByVal auClass As String, ParamArray keyValues As String())
        SetStrings(auClass, {"var_registryPath_Word_Options", "Software\Microsoft\Office\15.0\Word\Options",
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

    ''' <summary>A practice file holding one paragraph and the named bookmarks (the stand-in's file format).</summary>
    Public Sub WritePracticeFile(ByVal name As String, ParamArray bookmarks As String())
        Dim root As New XElement("Document", New XElement("Paragraph", New XElement("Font"), New XElement("Text", "Exercise" & vbCr)))
        For Each bookmark As String In bookmarks
            root.Add(New XElement("Bookmark", New XAttribute("Name", bookmark), New XAttribute("Start", 0), New XAttribute("End", 8)))
        Next
        root.Save(Path.Combine(SourceFolder, name))
    End Sub

    ''' <summary>Disposes the component, then quits any Word it left running.</summary>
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
