' Test helper: part 010's component started as the example host starts it, with the registry key and
' resource tables an Excel 2016 exercise reads, and the stand-in Excel the learner works in.
Imports Microsoft.Win32
Imports Xl = Microsoft.Office.Interop.Excel
Imports ComponentManager = TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component.Manager

Public Class ExcelRun
    Inherits ComponentRun
    Implements IDisposable

    Public Const ExerciseFolder As String = "JALRALOR Exercise"

    ''' <summary>The strings every Excel exercise reads from its table.</summary>
    Private Shared ReadOnly CommonStrings As String() = {
        "ApplicationProcessName", "EXCEL", "JalralorExercise_Folder", ExerciseFolder,
        "Templates_Folder", "Templates", "Custom_Office_Templates", "Custom Office Templates",
        "MessageBox_Title_Warning", "Warning", "General_Message_AL", "Excel is busy",
        "General_Message_E", "Excel is not installed", "General_Message_H", "Excel has never been started",
        "General_Message_D", "The exercise workbook is missing", "General_Message_AM", "Excel was closed",
        "HtmlWellDone", "Well done", "Var_Wait_Title", "Wait", "Var_Wait_Caption", "Working",
        "Comment_General", "Exercise cell"}

    ''' <summary>The keys Excel 2016 writes on its first run: its own, and Office's template folders.</summary>
    Public Shared Sub SetFirstRunKey()
        Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\16.0\Excel").Close()
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\16.0\Common\General")
            key.SetValue("Templates", "Templates")
        End Using
    End Sub

    Public Sub New()
        SetFirstRunKey()
        SetStrings("Component", CommonStrings)
    End Sub

    ''' <summary>Writes an assigned unit's table: the common strings and its own (key, value, …).</summary>
    Public Sub SetUnitStrings(ByVal unit As String, ParamArray keyValues As String())
        SetStrings(unit, CommonStrings.Concat(keyValues).ToArray())
    End Sub

    ''' <summary>Writes a practice workbook of these sheets in the source folder.</summary>
    Public Sub WritePracticeFile(ByVal name As String, ParamArray sheets As String())
        Dim excel As New Xl.ApplicationClass16()
        Try
            Dim book As Xl.Workbook = excel.Workbooks.Add()
            CType(book.Sheets(1), Xl.Worksheet).Name = sheets(0)
            For i As Integer = 1 To sheets.Length - 1
                CType(book.Sheets.Add(After:=book.Sheets(i)), Xl.Worksheet).Name = sheets(i)
            Next
            book.SaveAs(Path.Combine(SourceFolder, name))
        Finally
            excel.Quit()
        End Try
    End Sub

    ''' <summary>Starts the component on the assigned units, without the wait dialog.</summary>
    Public Function StartUnits(ParamArray ids As String()) As ComponentManager
        Return Start(GetType(TelbeFen.Mediaplus.Components.Office.V2016.Excel.Manager).Assembly, ids, "UseWait", "False")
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
        MyBase.Dispose()
    End Sub

End Class
