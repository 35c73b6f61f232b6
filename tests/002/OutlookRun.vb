' Test helper: part 002's component started as the example host starts it, with the registry keys and
' resource tables an Outlook 2016 exercise reads, and the stand-in Outlook the learner works in.
Imports Microsoft.Win32
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports ComponentManager = TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component.Manager

Public Class OutlookRun
    Inherits ComponentRun
    Implements IDisposable

    Public Const ExerciseFolder As String = "JALRALOR Exercise"

    ''' <summary>The strings every Outlook exercise reads from its table.</summary>
    Private Shared ReadOnly CommonStrings As String() = {
        "ApplicationProcessName", "OUTLOOK", "JalralorExercise_Folder", ExerciseFolder,
        "Templates_Folder", "Templates", "MessageBox_Title_Warning", "Warning", "General_Message_AL", "Outlook is busy",
        "General_Message_E", "Outlook 2016 is not installed", "General_Message_H", "No Outlook profile",
        "General_Message_AM", "No Outlook window", "var_dialogboxnames", "null",
        "HtmlWellDone", "Well done", "Var_Wait_Title", "Wait", "Var_Wait_Caption", "Working"}

    ''' <summary>The key Outlook 2016 writes on its first run (its default profile).</summary>
    Public Shared Sub SetFirstRunKey()
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\16.0\Outlook")
            key.SetValue("DefaultProfile", "Outlook")
        End Using
    End Sub

    Private ReadOnly installedOffice As String = Environment.GetEnvironmentVariable("OFFICE_VERSION")

    ''' <summary>The machine has Outlook 2016 installed (OFFICE_VERSION 16.0), run once already.</summary>
    Public Sub New()
        Environment.SetEnvironmentVariable("OFFICE_VERSION", "16.0")
        SetFirstRunKey()
        SetStrings("Component", CommonStrings)
    End Sub

    ''' <summary>Writes an assigned unit's table: the common strings and its own (key, value, …).</summary>
    Public Sub SetUnitStrings(ByVal unit As String, ParamArray keyValues As String())
        SetStrings(unit, CommonStrings.Concat(keyValues).ToArray())
    End Sub

    ''' <summary>Starts the component on the assigned units, without the wait dialog.</summary>
    Public Function StartUnits(ParamArray ids As String()) As ComponentManager
        Return Start(GetType(TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Manager).Assembly, ids, "UseWait", "False")
    End Function

    ''' <summary>The Outlook the component runs (the running object table's last entry), Nothing when none runs.</summary>
    Public Shared ReadOnly Property Outlook As Outlook._Application
        Get
            Return Global.Microsoft.Office.Interop.Outlook.Application.RunningInstances.LastOrDefault()
        End Get
    End Property

    ''' <summary>
    ''' Disposes the component as the host does. Its ApplicationManager quits Outlook, then ends with
    ''' Marshal.FinalReleaseComObject, which throws on a stand-in object here (README; the client reports it), before it
    ''' clears its Shared Outlook field: the helper clears that field as the next line would, so that
    ''' the next test's component starts its own Outlook.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        If Manager IsNot Nothing Then Manager.Dispose()
        Manager = Nothing
        Dim applicationManager As Type = GetType(TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Manager).Assembly.GetType("TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.My.Component.ApplicationManager")
        applicationManager.GetField("outlookApp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        For Each running In Global.Microsoft.Office.Interop.Outlook.Application.RunningInstances.ToList()
            running.Quit()
        Next
        Environment.SetEnvironmentVariable("OFFICE_VERSION", installedOffice)
        MyBase.Dispose()
    End Sub

End Class
