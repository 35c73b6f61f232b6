' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel): Excel can't run here. A plain
' object model holding its state in memory, serving Excel 2013 (15.0) and 2016 (16.0): creating an
' application starts the stand-in Excel process (EXCEL) of its version, Quit ends it; workbooks are
' opened from files that exist and saved as plain XML of their state (Workbook.vb).
Imports System.Runtime.InteropServices
Imports Microsoft.Office.StandIn

Namespace Global.Microsoft.Office.Interop.Excel

    ''' <summary>The application's members (the interop's _Application interface).</summary>
    Public Class _Application
        Implements Microsoft.Office.Core.ICommandBarsOwner

        ''' <summary>The running applications, as Windows' running object table holds them.</summary>
        Public Shared ReadOnly Running As New List(Of _Application)

        Private ReadOnly pioVersion As String
        Private pioProcess As Diagnostics.Process
        Private ReadOnly pioWorkbooks As Workbooks
        Private ReadOnly pioWindows As New Windows()

        Protected Sub New(ByVal version As String)
            pioVersion = version
            pioWorkbooks = New Workbooks(Me)
            CommandBars = New Microsoft.Office.Core.CommandBars(Me)
            pioProcess = OfficeProcess.Start("EXCEL", "Excel", version)
            SyncLock Running
                Running.Add(Me)
            End SyncLock
        End Sub

        ''' <summary>"15.0" or "16.0".</summary>
        Public ReadOnly Property Version As String
            Get
                Return pioVersion
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return CType(Me, Application)
            End Get
        End Property

        Public ReadOnly Property Name As String = "Microsoft Excel"
        Public Property Visible As Boolean
        Public Property ScreenUpdating As Boolean = True
        Public Property DisplayAlerts As Boolean = True
        Public Property Interactive As Boolean = True
        ''' <summary>False while Excel is busy (a cell in edit mode, a dialog open).</summary>
        Public Property Ready As Boolean = True
        Public Property WindowState As XlWindowState = XlWindowState.xlNormal
        Public Property Caption As String = "Excel"
        Public Property DefaultFilePath As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        Public Property DisplayCommentIndicator As XlCommentDisplayMode = XlCommentDisplayMode.xlCommentIndicatorOnly
        Public Property MeasurementUnit As Integer
        Public Property ReferenceStyle As XlReferenceStyle = XlReferenceStyle.xlA1
        Public Property StatusBar As Object = False
        Public Property TemplatesPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Templates") & Path.DirectorySeparatorChar
        Public Property PivotTableSelection As Boolean
        Public ReadOnly Property AutoRecover As New AutoRecover()
        Public ReadOnly Property SpellingOptions As New SpellingOptions()
        ''' <summary>The add-ins Excel comes with (the Solver among them), installed or not.</summary>
        Public ReadOnly Property AddIns As New AddIns() From {New AddIn With {.Name = "SOLVER.XLAM", .Title = "Solver Add-in"}}

        ''' <summary>The add-ins, open ones included (the same list here).</summary>
        Public ReadOnly Property AddIns2 As AddIns
            Get
                Return AddIns
            End Get
        End Property
        Public ReadOnly Property Watches As New Watches()
        ''' <summary>
        ''' Never assigned, so this always reads 0, whereas Excel returns the handle of its main
        ''' window.
        ''' </summary>
        Public ReadOnly Property Hwnd As Integer

        ''' <summary>The application's command bars (Microsoft.Office.Core); the application runs their commands.</summary>
        Public ReadOnly Property CommandBars As Microsoft.Office.Core.CommandBars
        ''' <summary>The application's language settings (Microsoft.Office.Core).</summary>
        Public ReadOnly Property LanguageSettings As New Microsoft.Office.Core.LanguageSettings()

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Return pioWorkbooks
            End Get
        End Property

        Public ReadOnly Property Windows As Windows
            Get
                Return pioWindows
            End Get
        End Property

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return pioWorkbooks.Active
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return If(ActiveWorkbook Is Nothing, Nothing, ActiveWorkbook.Windows(1))
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return If(ActiveWorkbook Is Nothing, Nothing, ActiveWorkbook.ActiveSheet)
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return If(ActiveWorkbook Is Nothing, Nothing, ActiveWorkbook.Sheets)
            End Get
        End Property

        ''' <summary>
        ''' Returns the very collection Sheets returns, chart sheets included, whereas Excel's
        ''' Worksheets holds worksheets alone.
        ''' </summary>
        Public ReadOnly Property Worksheets As Sheets
            Get
                Return Sheets
            End Get
        End Property

        Public ReadOnly Property ActiveCell As Range
            Get
                Return If(ActiveWindow Is Nothing, Nothing, ActiveWindow.ActiveCell)
            End Get
        End Property

        Public ReadOnly Property Selection As Object
            Get
                Return If(ActiveWindow Is Nothing, Nothing, ActiveWindow.Selection)
            End Get
        End Property

        Public Function Range(ByVal cell1 As Object, Optional ByVal cell2 As Object = Nothing) As Range
            Return CType(ActiveSheet, Worksheet).Range(cell1, cell2)
        End Function

        Public ReadOnly Property Cells As Range
            Get
                Return CType(ActiveSheet, Worksheet).Cells
            End Get
        End Property

#Region " Custom lists "
        ''' <summary>
        ''' Starts empty, so CustomListCount begins at 0 and GetCustomListNum never finds a built-in
        ''' day or month list, unlike Excel, whose lists start with its built-in ones.
        ''' </summary>
        Private ReadOnly pioCustomLists As New List(Of String())

        Public ReadOnly Property CustomListCount As Integer
            Get
                Return pioCustomLists.Count
            End Get
        End Property

        ''' <summary>The number (1-based) of the custom list with these items, 0 when there is none.</summary>
        Public Function GetCustomListNum(ByVal listArray As Object) As Integer
            Dim items As String() = CType(listArray, IEnumerable).Cast(Of Object)().Select(Function(o) CStr(o)).ToArray()
            Return pioCustomLists.FindIndex(Function(l) l.SequenceEqual(items)) + 1
        End Function

        Public Sub DeleteCustomList(ByVal listNum As Integer)
            pioCustomLists.RemoveAt(listNum - 1)
        End Sub
#End Region

        ''' <summary>Runs a macro: here, no macro can run.</summary>
        Public Function Run(ByVal macro As Object, ParamArray args As Object()) As Object
            Throw New COMException("The macro '" & CStr(macro) & "' cannot be run.")
        End Function

#Region " Commands (ICommandBarsOwner) "
        ''' <summary>Runs a ribbon command on the active workbook: save, close, clear the selection; a dialog command opens nothing here.</summary>
        Public Sub ExecuteMso(ByVal idMso As String) Implements Microsoft.Office.Core.ICommandBarsOwner.ExecuteMso
            ' An idMso not named below does nothing here, whereas Excel carries out the built-in
            ' command it names.
            Select Case idMso
                Case "FileSave"
                    ActiveWorkbook.Save()
                Case "FileClose"
                    ActiveWorkbook.Close()
                Case "ClearAll"
                    CType(Selection, Range).Clear()
            End Select
        End Sub

        ''' <summary>
        ''' Always False here, whereas Excel reports whether a toggle control, such as Bold for the
        ''' current selection, is pressed.
        ''' </summary>
        Public Function GetPressedMso(ByVal idMso As String) As Boolean Implements Microsoft.Office.Core.ICommandBarsOwner.GetPressedMso
            Return False
        End Function

        ''' <summary>Undo is enabled once the active workbook has changes; the other commands while a workbook is open.</summary>
        Public Function GetEnabledMso(ByVal idMso As String) As Boolean Implements Microsoft.Office.Core.ICommandBarsOwner.GetEnabledMso
            If ActiveWorkbook Is Nothing Then Return False
            If idMso = "Undo" Then Return Not ActiveWorkbook.Saved
            Return True
        End Function

        ''' <summary>
        ''' Empty body, so a control passed here has no effect, whereas executing a control in
        ''' Office runs its action.
        ''' </summary>
        Public Sub ExecuteControl(ByVal control As Microsoft.Office.Core.CommandBarControl) Implements Microsoft.Office.Core.ICommandBarsOwner.ExecuteControl
        End Sub
#End Region

        ''' <summary>Ends the application and its process.</summary>
        Public Sub Quit()
            ' Every workbook closes unsaved and without a prompt, whatever DisplayAlerts holds,
            ' whereas Excel asks about changed workbooks while alerts are on.
            For Each book As Workbook In pioWorkbooks.ToList()
                book.Close(False)
            Next
            SyncLock Running
                Running.Remove(Me)
            End SyncLock
            If pioProcess IsNot Nothing Then
                Try
                    If Not pioProcess.HasExited Then pioProcess.Kill()
                Catch ex As InvalidOperationException
                End Try
                pioProcess = Nothing
            End If
        End Sub
    End Class

    ''' <summary>Excel's application (the coclass): version from OFFICE_VERSION, 16.0 by default.</summary>
    Public Class Application
        Inherits _Application

        Public Sub New()
            MyBase.New(If(Environment.GetEnvironmentVariable("OFFICE_VERSION"), "16.0"))
        End Sub

        Protected Sub New(ByVal version As String)
            MyBase.New(version)
        End Sub
    End Class

    <ProgId("Excel.Application")>
    Public Class ApplicationClass
        Inherits Application
    End Class

    ''' <summary>Excel 2013.</summary>
    <ProgId("Excel.Application.15")>
    Public Class ApplicationClass15
        Inherits Application

        Public Sub New()
            MyBase.New("15.0")
        End Sub
    End Class

    ''' <summary>Excel 2016.</summary>
    <ProgId("Excel.Application.16")>
    Public Class ApplicationClass16
        Inherits Application

        Public Sub New()
            MyBase.New("16.0")
        End Sub
    End Class

    Public Class AutoRecover
        Public Property Enabled As Boolean = True
        Public Property Path As String = ""
        Public Property Time As Integer = 10
    End Class

    Public Class SpellingOptions
    End Class

    Public Class AddIn
        Public Property Name As String
        Public Property Title As String
        Public Property Installed As Boolean

        ''' <summary>An installed add-in is loaded.</summary>
        Public ReadOnly Property IsOpen As Boolean
            Get
                Return Installed
            End Get
        End Property
    End Class

    Public Class AddIns
        Inherits Collection(Of AddIn)
        Implements IEnumerable(Of AddIn)

        Public Sub Add(ByVal item As AddIn)
            Items.Add(item)
        End Sub

        Private Function GetTypedEnumerator() As IEnumerator(Of AddIn) Implements IEnumerable(Of AddIn).GetEnumerator
            Return Items.GetEnumerator()
        End Function

        ''' <summary>
        ''' copyFile is ignored and the file is neither checked nor read, whereas Excel fails on an
        ''' add-in file it cannot find.
        ''' </summary>
        Public Function Add(ByVal filename As String, Optional ByVal copyFile As Object = Nothing) As AddIn
            Dim item As New AddIn With {.Name = IO.Path.GetFileName(filename), .Title = IO.Path.GetFileNameWithoutExtension(filename)}
            Items.Add(item)
            Return item
        End Function
    End Class

    Public Class Watch
        Public Property Source As Object
    End Class

    Public Class Watches
        Inherits Collection(Of Watch)

        Public Function Add(ByVal source As Object) As Watch
            Dim item As New Watch With {.Source = source}
            Items.Add(item)
            Return item
        End Function

        Public Sub Delete()
            Items.Clear()
        End Sub
    End Class

    ''' <summary>A 1-based collection, enumerable, indexed by number or by name.</summary>
    Public Class Collection(Of T)
        Implements IEnumerable

        Protected ReadOnly Items As New List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public Overridable ReadOnly Property Item(ByVal index As Object) As T
            Get
                If TypeOf index Is String Then
                    Dim found As T = Items.FirstOrDefault(Function(i) String.Equals(CStr(CallByName(i, "Name", CallType.Get)), CStr(index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New COMException("No item named '" & CStr(index) & "'.")
                    Return found
                End If
                Dim n As Integer = CInt(index)
                If n < 1 OrElse n > Items.Count Then Throw New COMException("Index " & n & " out of range.")
                Return Items(n - 1)
            End Get
        End Property

        Friend Sub Remove(ByVal item As T)
            Items.Remove(item)
        End Sub

        Public Function ToList() As List(Of T)
            Return New List(Of T)(Items)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New List(Of T)(Items).GetEnumerator()
        End Function
    End Class

End Namespace
