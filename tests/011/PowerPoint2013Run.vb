' Test helper: part 011's component started as the example host starts it, on a machine whose Office
' is PowerPoint 2013, with the registry key and resource tables a PowerPoint 2013 exercise reads, a
' practice presentation, and the stand-in PowerPoint the learner works in.
Imports Microsoft.Win32
Imports Ppt = Microsoft.Office.Interop.PowerPoint
Imports ComponentManager = TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component.Manager

Public Class PowerPoint2013Run
    Inherits ComponentRun
    Implements IDisposable

    Public Const ExerciseFolder As String = "JALRALOR Exercise"
    Public Const FirstRunKey As String = "Software\Microsoft\Office\15.0\PowerPoint"

    ''' <summary>The strings every PowerPoint exercise reads from its table.</summary>
    Private Shared ReadOnly CommonStrings As String() = {
        "ApplicationProcessName", "POWERPNT", "JalralorExercise_Folder", ExerciseFolder,
        "Custom_Office_Templates", "Custom Office Templates", "Templates_Folder", "JALRALOR", "AppExt", ".pptx",
        "MessageBox_Title_Warning", "Warning", "General_Message_AL", "PowerPoint is busy",
        "General_Message_H", "PowerPoint is not installed", "General_Message_J", "PowerPoint was never started",
        "General_Message_I", "Close PowerPoint's dialog box", "General_Message_AM", "PowerPoint was closed",
        "General_Message_A", "Activate the exercise", "General_Message_B", "Slides were added or deleted", "General_Message_D", "The exercise tags are missing", "General_Message_E", "Slides were moved", "HtmlWellDone", "Well done",
        "File_SourceName_1", "Practice.pptx", "File_DestinationName_1", "Exercise.pptx"}

    ''' <summary>The key PowerPoint 2013 writes on its first run.</summary>
    Public Shared Sub SetFirstRunKey()
        Registry.CurrentUser.CreateSubKey(FirstRunKey).Close()
    End Sub

    Public Sub New()
        Environment.SetEnvironmentVariable("OFFICE_VERSION", "15.0")
        SetFirstRunKey()
        SetStrings("Component", CommonStrings)
    End Sub

    ''' <summary>Writes an assigned unit's table: the common strings and its own (key, value, …).</summary>
    Public Sub SetUnitStrings(ByVal unit As String, ParamArray keyValues As String())
        SetStrings(unit, CommonStrings.Concat(keyValues).ToArray())
    End Sub

    ''' <summary>Writes the practice presentation: slides titled "Slide 1", "Slide 2", ….</summary>
    Public Sub WritePractice(ByVal slides As Integer)
        Dim p As New Ppt.Presentation()
        p.Designs.Add("Office Theme")
        For i As Integer = 1 To slides
            p.Slides.Add(i, Ppt.PpSlideLayout.ppLayoutTitle).Shapes(1).TextFrame.TextRange.Text = "Slide " & i
        Next
        p.SaveAs(Path.Combine(SourceFolder, "Practice.pptx"))
    End Sub

    ''' <summary>Starts the component on the assigned units, without the wait dialog.</summary>
    Public Function StartUnits(ParamArray ids As String()) As ComponentManager
        Return Start(GetType(TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Manager).Assembly, ids, "UseWait", "False")
    End Function

    ''' <summary>The PowerPoint the component started (as the running object table finds it).</summary>
    Public Shared ReadOnly Property PowerPoint As Ppt.Application
        Get
            Return Ppt.Application.Running.Last()
        End Get
    End Property

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        MyBase.Dispose()
        For Each app As Ppt.Application In Ppt.Application.Running.ToArray()
            app.Quit()
        Next
    End Sub

End Class
