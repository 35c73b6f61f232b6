' Test helper: part 003's component started as the example host starts it, with the registry key and
' resource tables an Excel 2013 exercise reads, and the stand-in Excel the learner works in.
Imports Microsoft.Win32
Imports Xl = Microsoft.Office.Interop.Excel
Imports ComponentManager = TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component.Manager

Public Class Excel2013Run
    Inherits ComponentRun
    Implements IDisposable

    Public Const ExerciseFolder As String = "JALRALOR Exercise"
    Public Const PracticeFile As String = "Subtract.xlsx"

    ''' <summary>The strings every Excel exercise reads from its table.</summary>
    Private Shared ReadOnly CommonStrings As String() = {
        "ApplicationProcessName", "EXCEL", "JalralorExercise_Folder", ExerciseFolder,
        "Templates_Folder", "Templates", "Custom_Office_Templates", "Custom Office Templates",
        "MessageBox_Title_Warning", "Warning", "General_Message_AL", "Excel is busy",
        "General_Message_E", "Excel 2013 is not installed", "General_Message_H", "Excel 2013 has never been started",
        "General_Message_C", "Open the exercise workbook", "General_Message_AM", "Excel was closed",
        "HtmlWellDone", "Well done", "Var_Wait_Title", "Wait", "Var_Wait_Caption", "Working",
        "Comment_General", "Exercise cell"}

    ''' <summary>The keys Excel 2013 writes on its first run: its own, and Office's template folders.</summary>
    Public Shared Sub SetFirstRunKey()
        Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\15.0\Excel").Close()
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\15.0\Common\General")
            key.SetValue("Templates", "Templates")
        End Using
    End Sub

    Private ReadOnly installedOffice As String = Environment.GetEnvironmentVariable("OFFICE_VERSION")

    ''' <summary>The machine has Excel 2013 installed (OFFICE_VERSION 15.0), run once already.</summary>
    Public Sub New()
        Environment.SetEnvironmentVariable("OFFICE_VERSION", "15.0")
        SetFirstRunKey()
        SetStrings("Component", CommonStrings)
    End Sub

    ''' <summary>Writes an assigned unit's table: the common strings and its own (key, value, …).</summary>
    Public Sub SetUnitStrings(ByVal unit As String, ParamArray keyValues As String())
        SetStrings(unit, CommonStrings.Concat(keyValues).ToArray())
    End Sub

    ''' <summary>AU4x6110's table: the learner subtracts C5 from B5 in D5 of the practice workbook.</summary>
    Public Sub SetSubtractStrings()
        SetUnitStrings("AU4x6110", "File_SourceName_1", PracticeFile, "File_DestinationName_1", PracticeFile,
                       "Html_Response_A", "D5 is empty", "Html_Response_B", "#1 is not a formula",
                       "Html_Response_C", "D5 gives an error", "Html_Response_D", "Subtract C5 from B5")
    End Sub

    ''' <summary>Writes the practice workbook: two sheets, the amounts to subtract in B5 and C5 of the first.</summary>
    Public Sub WritePracticeFile()
        Dim excel As New Xl.Application()
        Try
            Dim book As Xl.Workbook = excel.Workbooks.Add()
            Dim sales As Xl.Worksheet = CType(book.Sheets(1), Xl.Worksheet)
            sales.Name = "Sales"
            sales.Range("B5").Value = 1200.0
            sales.Range("C5").Value = 450.0
            CType(book.Sheets.Add(After:=book.Sheets(1)), Xl.Worksheet).Name = "Costs"
            book.SaveAs(Path.Combine(SourceFolder, PracticeFile))
        Finally
            excel.Quit()
        End Try
    End Sub

    ''' <summary>Starts the component on the assigned units, without the wait dialog.</summary>
    Public Function StartUnits(ParamArray ids As String()) As ComponentManager
        Return Start(GetType(TelbeFen.Mediaplus.Components.Office.V2013.Excel.Manager).Assembly, ids, "UseWait", "False")
    End Function

    ''' <summary>The Excel the component runs (the running object table's last entry).</summary>
    Public Shared ReadOnly Property Excel As Xl._Application
        Get
            Return Xl._Application.Running.Last()
        End Get
    End Property

    ''' <summary>Disposes the component as the host does, and quits any Excel a failed test left.</summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        If Manager IsNot Nothing Then Manager.Dispose()
        Manager = Nothing
        For Each running As Xl._Application In Xl._Application.Running.ToList()
            running.Quit()
        Next
        Environment.SetEnvironmentVariable("OFFICE_VERSION", installedOffice)
        MyBase.Dispose()
    End Sub

End Class
