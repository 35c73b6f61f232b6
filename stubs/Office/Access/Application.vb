' Stand-in for Access's object model (Microsoft.Office.Interop.Access): Access can't run here.
' An application opens one database (an SQLite file, see Dao.vb), opens its tables, queries, forms and
' reports in views, and answers what is open, active and changed. ApplicationClass starts the stand-in
' Access process (MSACCESS) on creation and ends it on Quit; the running instances stay findable in
' ApplicationClass.Running, as in Windows' running object table.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Access.Dao

Namespace Global.Microsoft.Office.Interop.Access

    ''' <summary>The members of Access's Application.</summary>
    Public MustInherit Class _Application
        Implements Microsoft.Office.Core.ICommandBarsOwner

        Private database As Database
        Private bars As Microsoft.Office.Core.CommandBars
        Private ReadOnly pressed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly opened As New List(Of AccessObject)
        Private active As AccessObject
        Private ReadOnly pioDoCmd As DoCmd

        ''' <summary>The version of Access this instance is: "15.0" or "16.0".</summary>
        Public ReadOnly Property Version As String
        Public Property Visible As Boolean
        Public Property UserControl As Boolean

        Protected Sub New(ByVal version As String)
            Me.Version = version
            pioDoCmd = New DoCmd(Me)
        End Sub

        ''' <summary>The application itself.</summary>
        Public ReadOnly Property Application As Application
            Get
                Return CType(Me, Application)
            End Get
        End Property

        Public ReadOnly Property DoCmd As DoCmd
            Get
                Return pioDoCmd
            End Get
        End Property

        ''' <summary>The ribbon's commands; this application runs them (ICommandBarsOwner).</summary>
        Public ReadOnly Property CommandBars As Microsoft.Office.Core.CommandBars
            Get
                If bars Is Nothing Then bars = New Microsoft.Office.Core.CommandBars(Me)
                Return bars
            End Get
        End Property

        ''' <summary>The panes a ribbon command shows or hides: Group, Sort and Total; Object Dependencies.</summary>
        Private Shared ReadOnly toggles As String() = {"Grouping", "DatabaseObjectDependencies"}
        ''' <summary>The dialogs a ribbon command opens: Find and Replace.</summary>
        Private Shared ReadOnly dialogs As String() = {"FindDialog", "ReplaceDialog"}

        Private Sub ExecuteMso(ByVal idMso As String) Implements Microsoft.Office.Core.ICommandBarsOwner.ExecuteMso
            If toggles.Contains(idMso) Then
                If Not pressed.Remove(idMso) Then pressed.Add(idMso)
            ElseIf dialogs.Contains(idMso) Then
                ' Find and Replace only require an open database in this stub and show no dialog,
                ' unlike Access, where ExecuteMso opens the Find and Replace dialog.
                RequireDatabase()
            ElseIf idMso = "RecordsTotals" Then
                ' Totals: shows or hides the active datasheet's totals row.
                Dim sheet As Form = Screen.ActiveDatasheet
                sheet.TotalsRow = Not sheet.TotalsRow
            Else
                Throw New COMException("The control '" & idMso & "' is not available.", &H80004005)
            End If
        End Sub

        Private Function GetPressedMso(ByVal idMso As String) As Boolean Implements Microsoft.Office.Core.ICommandBarsOwner.GetPressedMso
            Return pressed.Contains(idMso)
        End Function

        Private Function GetEnabledMso(ByVal idMso As String) As Boolean Implements Microsoft.Office.Core.ICommandBarsOwner.GetEnabledMso
            ' Every idMso counts as enabled whenever a database is open in this stub, unlike
            ' Access, which judges each control by its own state.
            Return database IsNot Nothing
        End Function

        Private Sub ExecuteControl(ByVal control As Microsoft.Office.Core.CommandBarControl) Implements Microsoft.Office.Core.ICommandBarsOwner.ExecuteControl
        End Sub

        Public ReadOnly Property DBEngine As DBEngine
            Get
                Return New DBEngine(Me)
            End Get
        End Property

        Public Function CurrentDb() As Database
            Return database
        End Function

        Public ReadOnly Property CurrentProject As CurrentProject
            Get
                Return New CurrentProject(Me, False)
            End Get
        End Property

        Public ReadOnly Property CurrentData As CurrentProject
            Get
                Return New CurrentProject(Me, True)
            End Get
        End Property

        Public ReadOnly Property Screen As Screen
            Get
                Return New Screen(Me)
            End Get
        End Property

        ''' <summary>The open forms.</summary>
        Public ReadOnly Property Forms As Forms
            Get
                Return New Forms(opened.Where(Function(o) o.Type = AcObjectType.acForm).Select(Function(o) o.View))
            End Get
        End Property

        ''' <summary>The open reports.</summary>
        Public ReadOnly Property Reports As Reports
            Get
                Return New Reports(opened.Where(Function(o) o.Type = AcObjectType.acReport).Select(Function(o) CType(o.View, Report)))
            End Get
        End Property

        Public ReadOnly Property CurrentObjectType As AcObjectType
            Get
                Return If(active Is Nothing, AcObjectType.acDefault, active.Type)
            End Get
        End Property

        Public ReadOnly Property CurrentObjectName As String
            Get
                Return If(active Is Nothing, "", active.Name)
            End Get
        End Property

        ''' <summary>
        ''' The exclusive argument is ignored in this stub, unlike Access, which opens the file for
        ''' exclusive use when it is True.
        ''' </summary>
        Public Sub OpenCurrentDatabase(ByVal filepath As String, Optional ByVal exclusive As Boolean = False, Optional ByVal bstrPassword As String = "")
            If database IsNot Nothing Then Throw New COMException("You already have the database open.", &H800A1EBB)
            Dim opening As New Database(filepath)
            If opening.Password <> If(bstrPassword, "") Then
                opening.Close()
                Throw New COMException("Not a valid password.", &H800A0C2B)
            End If
            database = opening
        End Sub

        ''' <summary>
        ''' Template, SiteAddress and ListID are ignored in this stub, unlike Access, which builds
        ''' the new database from a template or a site's list when they are given.
        ''' </summary>
        Public Sub NewCurrentDatabase(ByVal filepath As String, Optional ByVal FileFormat As Object = Nothing, Optional ByVal Template As Object = Nothing, Optional ByVal SiteAddress As String = "", Optional ByVal ListID As String = "")
            If database IsNot Nothing Then Throw New COMException("You already have the database open.", &H800A1EBB)
            If File.Exists(filepath) Then Throw New COMException("The database already exists.", &H800A1EBC)
            database = New Database(filepath, True)
            database.CreateCatalog(If(FileFormat Is Nothing, 0, CInt(FileFormat)))
        End Sub

        Public Sub CloseCurrentDatabase()
            opened.Clear()
            active = Nothing
            If database IsNot Nothing Then database.Close()
            database = Nothing
        End Sub

        ''' <summary>acSysCmdGetObjectState: 0 when closed, else acObjStateOpen, with acObjStateDirty when changed.</summary>
        Public Function SysCmd(ByVal Action As AcSysCmdAction, Optional ByVal Argument2 As Object = Nothing, Optional ByVal Argument3 As Object = Nothing) As Object
            Select Case Action
                Case AcSysCmdAction.acSysCmdGetObjectState
                    Dim o As AccessObject = Find(CType(CInt(Argument2), AcObjectType), CStr(Argument3))
                    If o Is Nothing Then Return 0
                    Return AcObjState.acObjStateOpen Or If(o.View IsNot Nothing AndAlso o.View.Dirty, AcObjState.acObjStateDirty, 0)
                Case Else
                    ' Every other action gives Nothing in this stub, while Access answers them
                    ' too; acSysCmdAccessVer, for one, gives Access's version string.
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Option_ is ignored here and changed open objects are dropped unsaved, unlike Access,
        ''' whose default acQuitSaveAll saves them.
        ''' </summary>
        Public Sub Quit(Optional ByVal Option_ As Object = Nothing)
            CloseCurrentDatabase()
            OnQuit()
        End Sub

        Protected Overridable Sub OnQuit()
        End Sub

        ' ---- what DoCmd and Screen act on ----

        Friend ReadOnly Property OpenObjects As List(Of AccessObject)
            Get
                Return opened
            End Get
        End Property

        Friend Property ActiveObject As AccessObject
            Get
                Return active
            End Get
            Set(value As AccessObject)
                active = value
            End Set
        End Property

        Friend Function Find(ByVal type As AcObjectType, ByVal name As String) As AccessObject
            Return opened.FirstOrDefault(Function(o) (type = AcObjectType.acDefault OrElse o.Type = type) AndAlso String.Equals(o.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Function RequireDatabase() As Database
            If database Is Nothing Then Throw New COMException("There is no current database.", &H800A09C5)
            Return database
        End Function

        ''' <summary>Whether the database holds that object (a table, query, form or report).</summary>
        Friend Function Exists(ByVal type As AcObjectType, ByVal name As String) As Boolean
            Dim db As Database = RequireDatabase()
            Select Case type
                Case AcObjectType.acTable
                    Return db.HasTable(name)
                Case AcObjectType.acQuery
                    Return db.QueryDefs.Items.Any(Function(q) String.Equals(q.Name, name, StringComparison.OrdinalIgnoreCase))
                Case Else
                    Return db.ObjectDefinition(type, name) IsNot Nothing
            End Select
        End Function
    End Class

    Public MustInherit Class Application
        Inherits _Application

        Protected Sub New(ByVal version As String)
            MyBase.New(version)
        End Sub
    End Class

    ''' <summary>Access, the version that is installed here (OFFICE_VERSION, default 16.0).</summary>
    <ComVisible(True), ProgId("Access.Application")>
    Public Class ApplicationClass
        Inherits Application

        Private Const ExecutableName As String = "MSACCESS"
        Private Shared ReadOnly instances As New List(Of ApplicationClass)
        Private process As Diagnostics.Process

        Public Sub New()
            Me.New(If(Environment.GetEnvironmentVariable("OFFICE_VERSION"), "16.0"))
        End Sub

        Protected Sub New(ByVal version As String)
            MyBase.New(version)
            process = Global.Microsoft.Office.StandIn.OfficeProcess.Start(ExecutableName, "Access", version)
            SyncLock instances
                instances.Add(Me)
            End SyncLock
        End Sub

        ''' <summary>The running instances, newest last.</summary>
        Public Shared ReadOnly Property Running As ApplicationClass()
            Get
                SyncLock instances
                    Return instances.ToArray()
                End SyncLock
            End Get
        End Property

        Protected Overrides Sub OnQuit()
            SyncLock instances
                instances.Remove(Me)
            End SyncLock
            If process IsNot Nothing Then
                Dim id As Integer = process.Id
                Try
                    If Not process.HasExited Then process.Kill()
                Catch ex As InvalidOperationException
                End Try
                ' Gone once no longer listed (it is not this process's child: no WaitForExit).
                For i As Integer = 1 To 50
                    If Not Diagnostics.Process.GetProcessesByName(ExecutableName).Any(Function(p) p.Id = id) Then Exit For
                    Threading.Thread.Sleep(100)
                Next
                process = Nothing
            End If
        End Sub
    End Class

    ''' <summary>Access 2013.</summary>
    <ComVisible(True), ProgId("Access.Application.15")>
    Public Class ApplicationClass15
        Inherits ApplicationClass
        Public Sub New()
            MyBase.New("15.0")
        End Sub
    End Class

    ''' <summary>Access 2016.</summary>
    <ComVisible(True), ProgId("Access.Application.16")>
    Public Class ApplicationClass16
        Inherits ApplicationClass
        Public Sub New()
            MyBase.New("16.0")
        End Sub
    End Class

    ''' <summary>An object of the database, as AllForms/AllTables list it, and as it is open.</summary>
    Public Class AccessObject
        Public Property Name As String
        Public Property Type As AcObjectType
        ''' <summary>The open view: a Form (tables and queries show as a datasheet form), a Report.</summary>
        Friend Property View As Form
        Public Property CurrentView As AcCurrentView
    End Class

    Public Class AllObjects
        Implements IEnumerable
        Private ReadOnly items As List(Of AccessObject)

        Friend Sub New(ByVal items As List(Of AccessObject))
            Me.items = items
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As AccessObject
            Get
                If TypeOf index Is String Then
                    Dim found As AccessObject = items.FirstOrDefault(Function(o) String.Equals(o.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New COMException("Access can't find the object '" & CStr(index) & "'.", &H800A09D9)
                    Return found
                End If
                Return items(CInt(index))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    ''' <summary>CurrentProject (forms, reports) and CurrentData (tables, queries).</summary>
    Public Class CurrentProject
        Private ReadOnly owner As _Application
        Private ReadOnly data As Boolean

        Friend Sub New(ByVal owner As _Application, ByVal data As Boolean)
            Me.owner = owner
            Me.data = data
        End Sub

        Public ReadOnly Property AllForms As AllObjects
            Get
                Return List(AcObjectType.acForm, owner.RequireDatabase().ObjectNames(AcObjectType.acForm))
            End Get
        End Property

        Public ReadOnly Property AllReports As AllObjects
            Get
                Return List(AcObjectType.acReport, owner.RequireDatabase().ObjectNames(AcObjectType.acReport))
            End Get
        End Property

        Public ReadOnly Property AllTables As AllObjects
            Get
                Return List(AcObjectType.acTable, (From t As TableDef In owner.RequireDatabase().TableDefs Select t.Name).ToList())
            End Get
        End Property

        Public ReadOnly Property AllQueries As AllObjects
            Get
                Return List(AcObjectType.acQuery, owner.RequireDatabase().QueryDefs.Items.Select(Function(q) q.Name).ToList())
            End Get
        End Property

        Private Function List(ByVal type As AcObjectType, ByVal names As List(Of String)) As AllObjects
            Return New AllObjects(names.Select(Function(n)
                                                   Dim open As AccessObject = owner.Find(type, n)
                                                   Return New AccessObject With {.Name = n, .Type = type,
                                                       .CurrentView = If(open IsNot Nothing, open.CurrentView, AcCurrentView.acCurViewDesign)}
                                               End Function).ToList())
        End Function
    End Class

    ''' <summary>The object that has the focus.</summary>
    Public Class Screen
        Private ReadOnly owner As _Application

        Friend Sub New(ByVal owner As _Application)
            Me.owner = owner
        End Sub

        Public ReadOnly Property ActiveForm As Form
            Get
                Dim o As AccessObject = owner.ActiveObject
                If o Is Nothing OrElse o.Type <> AcObjectType.acForm Then Throw New COMException("The expression you entered requires the control to be in the active window.", &H800A09C2)
                Return o.View
            End Get
        End Property

        ''' <summary>The active table or query in datasheet view.</summary>
        Public ReadOnly Property ActiveDatasheet As Form
            Get
                Dim o As AccessObject = owner.ActiveObject
                If o Is Nothing OrElse o.View Is Nothing OrElse o.CurrentView <> AcCurrentView.acCurViewDatasheet Then Throw New COMException("The expression you entered requires the datasheet to be the active window.", &H800A09C3)
                Return o.View
            End Get
        End Property

    End Class

    ''' <summary>Access's actions: open, select, save and close the database's objects.</summary>
    Public Class DoCmd
        Private ReadOnly owner As _Application

        Friend Sub New(ByVal owner As _Application)
            Me.owner = owner
        End Sub

        ''' <summary>
        ''' DataMode is ignored in this stub, so acReadOnly or acAdd don't limit the datasheet as
        ''' they do in Access.
        ''' </summary>
        Public Sub OpenTable(ByVal TableName As Object, Optional ByVal View As AcView = AcView.acViewNormal, Optional ByVal DataMode As AcOpenDataMode = AcOpenDataMode.acEdit)
            Open(AcObjectType.acTable, CStr(TableName), View)
        End Sub

        Public Sub OpenQuery(ByVal QueryName As Object, Optional ByVal View As AcView = AcView.acViewNormal, Optional ByVal DataMode As AcOpenDataMode = AcOpenDataMode.acEdit)
            Open(AcObjectType.acQuery, CStr(QueryName), View)
        End Sub

        ''' <summary>
        ''' FilterName, WhereCondition, DataMode and OpenArgs are ignored in this stub, unlike
        ''' Access, which filters the form's records by them and hands OpenArgs to the form.
        ''' </summary>
        Public Sub OpenForm(ByVal FormName As Object, Optional ByVal View As AcFormView = AcFormView.acNormal, Optional ByVal FilterName As Object = Nothing, Optional ByVal WhereCondition As Object = Nothing, Optional ByVal DataMode As AcFormOpenDataMode = AcFormOpenDataMode.acFormPropertySettings, Optional ByVal WindowMode As AcWindowMode = AcWindowMode.acWindowNormal, Optional ByVal OpenArgs As Object = Nothing)
            Dim o As AccessObject = Open(AcObjectType.acForm, CStr(FormName), If(View = AcFormView.acDesign, AcView.acViewDesign, If(View = AcFormView.acFormDS, AcView.acViewNormal, AcView.acViewReport)))
            If View = AcFormView.acFormDS Then o.CurrentView = AcCurrentView.acCurViewDatasheet
            If View = AcFormView.acNormal Then o.CurrentView = AcCurrentView.acCurViewFormBrowse
            o.View.Modal = (WindowMode = AcWindowMode.acDialog)
        End Sub

        Public Sub OpenReport(ByVal ReportName As Object, Optional ByVal View As AcView = AcView.acViewNormal, Optional ByVal FilterName As Object = Nothing, Optional ByVal WhereCondition As Object = Nothing, Optional ByVal WindowMode As AcWindowMode = AcWindowMode.acWindowNormal, Optional ByVal OpenArgs As Object = Nothing)
            Open(AcObjectType.acReport, CStr(ReportName), View)
        End Sub

        ''' <summary>Gives the focus to an object: an open one, or (inDatabaseWindow) one of the database.</summary>
        Public Sub SelectObject(ByVal ObjectType As AcObjectType, Optional ByVal ObjectName As Object = Nothing, Optional ByVal InDatabaseWindow As Object = False)
            Dim name As String = CStr(ObjectName)
            Dim o As AccessObject = owner.Find(ObjectType, name)
            If o Is Nothing Then
                If Not CBool(InDatabaseWindow) OrElse Not owner.Exists(ObjectType, name) Then
                    Throw New COMException("The object '" & name & "' isn't open.", &H800A09F4)
                End If
                o = New AccessObject With {.Name = name, .Type = ObjectType}
                owner.ActiveObject = o
                Return
            End If
            owner.ActiveObject = o
        End Sub

        ''' <summary>Closes an object (acDefault: the active one), saving a form or report when asked.</summary>
        Public Sub Close(Optional ByVal ObjectType As AcObjectType = AcObjectType.acDefault, Optional ByVal ObjectName As Object = Nothing, Optional ByVal Save As AcCloseSave = AcCloseSave.acSavePrompt)
            Dim o As AccessObject = If(ObjectType = AcObjectType.acDefault AndAlso String.IsNullOrEmpty(CStr(ObjectName)), owner.ActiveObject, owner.Find(ObjectType, CStr(ObjectName)))
            If o Is Nothing OrElse Not owner.OpenObjects.Contains(o) Then
                owner.ActiveObject = owner.OpenObjects.LastOrDefault()
                Return
            End If
            ' With acSavePrompt, the default, nothing is saved and nothing is asked in this stub,
            ' unlike Access, which asks whether to save a changed object.
            If Save = AcCloseSave.acSaveYes AndAlso o.View IsNot Nothing Then o.View.SaveDefinition()
            owner.OpenObjects.Remove(o)
            If owner.ActiveObject Is o Then owner.ActiveObject = owner.OpenObjects.LastOrDefault()
        End Sub

        Public Sub Save(Optional ByVal ObjectType As AcObjectType = AcObjectType.acDefault, Optional ByVal ObjectName As Object = Nothing)
            Dim o As AccessObject = If(ObjectType = AcObjectType.acDefault AndAlso ObjectName Is Nothing, owner.ActiveObject, owner.Find(ObjectType, CStr(ObjectName)))
            If o IsNot Nothing AndAlso o.View IsNot Nothing Then o.View.SaveDefinition()
        End Sub

        Public Sub CloseDatabase()
            owner.CloseCurrentDatabase()
        End Sub

        ''' <summary>Answers a parameter's prompt (an expression: 'text', a number) for the objects opened next.</summary>
        Public Sub SetParameter(ByVal Name As String, ByVal Expression As Object)
            owner.RequireDatabase().ParameterValues(Name) = CStr(Expression)
        End Sub

        ''' <summary>Finds a value in the active datasheet's rows and makes its row the current record.</summary>
        Public Sub FindRecord(ByVal FindWhat As Object, Optional ByVal Match As AcFindMatch = AcFindMatch.acEntire, Optional ByVal MatchCase As Boolean = False, Optional ByVal Search As AcSearchDirection = AcSearchDirection.acSearchAll, Optional ByVal SearchAsFormatted As Object = False, Optional ByVal OnlyCurrentField As AcFindField = AcFindField.acCurrent, Optional ByVal FindFirst As Object = True)
            ' Search, SearchAsFormatted, OnlyCurrentField and FindFirst are ignored in this stub,
            ' unlike Access, which by default searches only the current field.
            Dim sheet As Form = owner.Screen.ActiveDatasheet
            sheet.FindRow(CStr(FindWhat), Match, MatchCase)
        End Sub

        Private Function Open(ByVal type As AcObjectType, ByVal name As String, ByVal view As AcView) As AccessObject
            If Not owner.Exists(type, name) Then Throw New COMException("The object '" & name & "' doesn't exist.", &H800A1D87)
            Dim o As AccessObject = owner.Find(type, name)
            If o Is Nothing Then
                o = New AccessObject With {.Name = name, .Type = type}
                Select Case type
                    Case AcObjectType.acForm
                        o.View = Form.LoadForm(owner, name)
                    Case AcObjectType.acReport
                        o.View = Report.LoadReport(owner, name)
                    Case Else
                        o.View = Form.Datasheet(owner, type, name)
                End Select
                owner.OpenObjects.Add(o)
            End If
            ' A report opened with acViewNormal only shows in preview in this stub, while Access
            ' prints it at once without showing it.
            o.CurrentView = If(view = AcView.acViewDesign, AcCurrentView.acCurViewDesign,
                            If(type = AcObjectType.acReport, If(view = AcView.acViewNormal OrElse view = AcView.acViewPreview, AcCurrentView.acCurViewPreview, AcCurrentView.acCurViewReportBrowse),
                            If(view = AcView.acViewLayout, AcCurrentView.acCurViewLayout,
                            If(view = AcView.acViewPivotTable, AcCurrentView.acCurViewPivotTable,
                            If(type = AcObjectType.acForm, AcCurrentView.acCurViewFormBrowse, AcCurrentView.acCurViewDatasheet)))))
            o.View.CurrentView = o.CurrentView
            owner.ActiveObject = o
            Return o
        End Function
    End Class

End Namespace
