' Stand-in for DAO as Access hands it out (Microsoft.Office.Interop.Access.Dao): Access can't run here.
' A database file is an SQLite file: its tables are the database's tables; as in Access, the system
' table MSysObjects lists the other objects (Type as AcObjectType: saved queries with their SQL, forms
' and reports with their XML definition, see Forms.vb) and when each table was created and changed;
' MSysProperties holds the database's, the tables' and the fields' properties. The queries and tables
' are run by SQLite (Mono.Data.Sqlite).
Imports System.Data
Imports System.Runtime.InteropServices
Imports Mono.Data.Sqlite

Namespace Global.Microsoft.Office.Interop.Access.Dao

    ''' <summary>A collection of DAO objects, by index or by name (case ignored).</summary>
    Public Class DaoCollection(Of T)
        Implements IEnumerable

        Private ReadOnly list As New List(Of T)
        Private ReadOnly nameOf_ As Func(Of T, String)

        Friend Sub New(ByVal nameOf_ As Func(Of T, String))
            Me.nameOf_ = nameOf_
        End Sub

        Friend Sub Add(ByVal item As T)
            list.Add(item)
        End Sub

        Friend ReadOnly Property Items As List(Of T)
            Get
                Return list
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As T
            Get
                If TypeOf index Is String Then
                    Dim found As T = list.FirstOrDefault(Function(i) String.Equals(nameOf_(i), CStr(index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New COMException("Item not found in this collection.", &H800A0CC1)
                    Return found
                End If
                ' A numeric index outside the list fails here with the list's own
                ' ArgumentOutOfRangeException, not the COMException above; DAO raises "Item not
                ' found in this collection." for a bad number too.
                Return list(CInt(index))
            End Get
        End Property

        ''' <summary>Nothing to bring up to date: a collection is read from the file each time it is asked for.</summary>
        Public Sub Refresh()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    Public Class DBEngine
        Private ReadOnly owner As Access._Application

        Friend Sub New(ByVal owner As Access._Application)
            Me.owner = owner
        End Sub

        ''' <summary>The one workspace, the default: its databases are the application's current one, if any.</summary>
        Public ReadOnly Property Workspaces As Workspaces
            Get
                Dim all As New Workspaces()
                ' Each call builds a fresh collection around a new workspace, so a workspace kept
                ' from one call is not the object a later call returns; DAO keeps one Workspaces
                ' collection for the engine.
                all.Add(New Workspace(owner))
                Return all
            End Get
        End Property
    End Class

    Public Class Workspaces
        Inherits DaoCollection(Of Workspace)
        Friend Sub New()
            MyBase.New(Function(w) "#Default Workspace#")
        End Sub
    End Class

    Public Class Workspace
        Private ReadOnly owner As Access._Application

        Friend Sub New(ByVal owner As Access._Application)
            Me.owner = owner
        End Sub

        Public ReadOnly Property Databases As Databases
            Get
                Dim all As New Databases()
                ' Only the application's current database is listed. Databases opened some other
                ' way never appear, whereas DAO lists every database opened in the workspace.
                If owner.CurrentDb IsNot Nothing Then all.Add(owner.CurrentDb)
                Return all
            End Get
        End Property
    End Class

    Public Class Databases
        Inherits DaoCollection(Of Database)
        Friend Sub New()
            MyBase.New(Function(d) d.Name)
        End Sub
    End Class

    ''' <summary>An open database: an SQLite file.</summary>
    Public Class Database
        Private connection As SqliteConnection

        Public ReadOnly Property Name As String

        ''' <summary>Opens the file (it must exist, unless create is True).</summary>
        Friend Sub New(ByVal fileName As String, Optional ByVal create As Boolean = False)
            If Not create AndAlso Not File.Exists(fileName) Then
                Throw New COMException("Could not find file '" & fileName & "'.", &H800A0BC4)
            End If
            Name = Path.GetFullPath(fileName)
            connection = New SqliteConnection("Data Source=" & Name & ";Version=3")
            connection.Open()
        End Sub

        ''' <summary>The database's properties, e.g. "Theme Resource Name".</summary>
        Public ReadOnly Property Properties As Properties
            Get
                ' Only the properties saved in MSysProperties are listed. DAO's
                ' Database.Properties also holds the built-in ones (Name, Version, Updatable and
                ' others).
                Dim all As New Properties()
                If HasTable("MSysProperties") Then
                    For Each row As Object() In Rows("SELECT Name, Value FROM MSysProperties WHERE Object = ''")
                        all.Add(New [Property] With {.Name = CStr(row(0)), .Value = row(1)})
                    Next
                End If
                Return all
            End Get
        End Property

        ''' <summary>When a table was created and its design last changed (MSysObjects), else when the file was.</summary>
        Friend Function TableDate(ByVal table As String, ByVal column As String) As Date
            If HasTable("MSysObjects") Then
                Dim value As Object = Scalar("SELECT " & column & " FROM MSysObjects WHERE Type = 0 AND Name = @p COLLATE NOCASE", table)
                If value IsNot Nothing Then Return Date.Parse(CStr(value), Globalization.CultureInfo.InvariantCulture)
            End If
            Return File.GetCreationTime(Name)
        End Function

        ''' <summary>
        ''' The version of the format the database was created in, kept in MSysProperties as the
        ''' password is (CreateCatalog): Jet 4.0 for the .mdb formats, ACE 12.0 for .accdb. A file
        ''' made elsewhere has the one its extension names.
        ''' </summary>
        Public ReadOnly Property Version As String
            Get
                Dim kept As Object = If(HasTable("MSysProperties"), Scalar("SELECT Value FROM MSysProperties WHERE Object = '*' AND Name = 'Version'"), Nothing)
                If kept IsNot Nothing Then Return CStr(kept)
                Return If(String.Equals(Path.GetExtension(Name), ".mdb", StringComparison.OrdinalIgnoreCase), "4.0", "12.0")
            End Get
        End Property

        Public ReadOnly Property TableDefs As TableDefs
            Get
                Dim all As New TableDefs(Me)
                For Each name As String In Names("SELECT name FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%' ORDER BY name")
                    all.Add(New TableDef(Me, name))
                Next
                Return all
            End Get
        End Property

        Public ReadOnly Property QueryDefs As QueryDefs
            Get
                Dim all As New QueryDefs()
                If HasTable("MSysObjects") Then
                    For Each row As Object() In Rows("SELECT Name, Definition, Flags FROM MSysObjects WHERE Type = 1 ORDER BY Name")
                        all.Add(New QueryDef(Me, CStr(row(0)), CStr(row(1)), CType(CInt(row(2)), QueryDefTypeEnum)))
                    Next
                End If
                Return all
            End Get
        End Property

        ''' <summary>The relations: the tables' foreign keys.</summary>
        Public ReadOnly Property Relations As Relations
            Get
                Dim all As New Relations()
                For Each t As TableDef In TableDefs
                    For Each row As Object() In Rows("PRAGMA foreign_key_list([" & t.Name & "])")
                        Dim foreignTable As String = t.Name, table As String = CStr(row(2))
                        Dim relation As Relation = all.Items.FirstOrDefault(Function(r) r.Table = table AndAlso r.ForeignTable = foreignTable AndAlso r.Id = CInt(row(0)))
                        If relation Is Nothing Then
                            relation = New Relation With {.Id = CInt(row(0)), .Table = table, .ForeignTable = foreignTable, .Name = table & foreignTable,
                                .Attributes = If(CStr(row(5)) = "CASCADE", RelationAttributeEnum.dbRelationUpdateCascade, 0) Or If(CStr(row(6)) = "CASCADE", RelationAttributeEnum.dbRelationDeleteCascade, 0)}
                            all.Add(relation)
                        End If
                        relation.Fields.Add(New Field With {.Name = CStr(row(4))})
                    Next
                Next
                Return all
            End Get
        End Property

        ''' <summary>The containers of the database's documents: "Forms", "Reports", "Tables".</summary>
        Public ReadOnly Property Containers As Containers
            Get
                ' Only Forms, Reports and Tables are built. DAO also has other containers, such as
                ' Databases, Modules, Relationships and Scripts.
                Dim all As New Containers()
                For Each kind As String In {"Forms", "Reports"}
                    Dim container As New Container With {.Name = kind}
                    Dim type As Access.AcObjectType = If(kind = "Forms", Access.AcObjectType.acForm, Access.AcObjectType.acReport)
                    For Each name As String In ObjectNames(type)
                        container.Documents.Add(New Document With {.Name = name})
                    Next
                    all.Add(container)
                Next
                Dim tables As New Container With {.Name = "Tables"}
                For Each t As TableDef In TableDefs
                    tables.Documents.Add(New Document With {.Name = t.Name})
                Next
                For Each q As QueryDef In QueryDefs
                    tables.Documents.Add(New Document With {.Name = q.Name})
                Next
                all.Add(tables)
                Return all
            End Get
        End Property

        ''' <summary>Opens a table, a saved query or an SQL statement.</summary>
        Public Function OpenRecordset(ByVal name As String, Optional ByVal type As Object = Nothing, Optional ByVal options As Object = Nothing, Optional ByVal lockEdit As Object = Nothing) As Recordset
            Dim table As String = Nothing
            Dim sql As String
            If HasTable(name) Then
                table = name
                sql = "SELECT * FROM [" & name & "]"
            Else
                Dim query As QueryDef = QueryDefs.Items.FirstOrDefault(Function(q) String.Equals(q.Name, name, StringComparison.OrdinalIgnoreCase))
                sql = If(query IsNot Nothing, WithParameters(query.SQL), name)
            End If
            ' The type, options and lockEdit arguments are ignored. Every recordset reads all its
            ' rows into memory when it opens, whatever DAO type (table, dynaset, snapshot) the
            ' caller asks for.
            Return New Recordset(Me, table, sql)
        End Function

        ''' <summary>Runs an action query or a data definition statement.</summary>
        Public Sub Execute(ByVal query As String, Optional ByVal options As Object = Nothing)
            ' The options argument is ignored, so dbFailOnError and the other DAO execute options
            ' have no effect. A failing statement throws whatever the SQLite command throws.
            Using command As New SqliteCommand(AccessSql(query), connection)
                command.ExecuteNonQuery()
            End Using
            ' Access dates a table's creation and its design changes in its catalog.
            Dim design As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(query, "^\s*(CREATE|ALTER)\s+TABLE\s+\[?([^\]\s(]+)", Text.RegularExpressions.RegexOptions.IgnoreCase)
            If design.Success AndAlso HasTable("MSysObjects") Then
                Dim table As String = design.Groups(2).Value
                Dim now As String = Date.Now.ToString("o", Globalization.CultureInfo.InvariantCulture)
                Dim created As String = If(design.Groups(1).Value.ToUpperInvariant() = "CREATE", now, TableDate(table, "DateCreate").ToString("o", Globalization.CultureInfo.InvariantCulture))
                Run("DELETE FROM MSysObjects WHERE Type = 0 AND Name = @p COLLATE NOCASE", table)
                Run("INSERT INTO MSysObjects (Type, Name, DateCreate, DateUpdate) VALUES (0, @p, @p1, @p2)", table, created, now)
            End If
        End Sub

        ''' <summary>The database password (kept in MSysProperties, apart from the database's properties), "" for none.</summary>
        Friend ReadOnly Property Password As String
            Get
                If Not HasTable("MSysProperties") Then Return ""
                Return If(CStr(Scalar("SELECT Value FROM MSysProperties WHERE Object = '*' AND Name = 'Password'")), "")
            End Get
        End Property

        ''' <summary>Changes the database password: the old one must match.</summary>
        Public Sub NewPassword(ByVal oldPassword As String, ByVal newPassword As String)
            If Password <> oldPassword Then Throw New COMException("Not a valid password.", &H800A0C2B)
            Run("CREATE TABLE IF NOT EXISTS MSysProperties (Object TEXT, Field TEXT, Name TEXT, Value)")
            Run("DELETE FROM MSysProperties WHERE Object = '*' AND Name = 'Password'")
            Run("INSERT INTO MSysProperties (Object, Field, Name, Value) VALUES ('*', '', 'Password', @p)", newPassword)
        End Sub

        ''' <summary>
        ''' The system table that lists the database's objects (Access creates it with the file). A new
        ''' file also keeps the version of the format it is created in (AcNewDatabaseFormat: 9 and 10,
        ''' the Access 2000 and 2002-2003 .mdb formats; 12, .accdb; 0, the default, leaves it to the
        ''' file's extension).
        ''' </summary>
        Friend Sub CreateCatalog(Optional ByVal format As Integer = 0)
            Run("CREATE TABLE IF NOT EXISTS MSysObjects (Type INTEGER, Name TEXT, DateCreate TEXT, DateUpdate TEXT, Definition TEXT, Flags INTEGER)")
            If format = 0 Then Return
            Run("CREATE TABLE IF NOT EXISTS MSysProperties (Object TEXT, Field TEXT, Name TEXT, Value)")
            Run("INSERT INTO MSysProperties (Object, Field, Name, Value) VALUES ('*', '', 'Version', @p)", If(format = 12, "12.0", "4.0"))
        End Sub

        ''' <summary>Closes the file (the application does, when it closes its database).</summary>
        Friend Sub Close()
            If connection IsNot Nothing Then
                connection.Close()
                connection.Dispose()
                connection = Nothing
            End If
        End Sub

        ' ---- SQLite access, for the DAO objects and the application's forms and reports ----

        ''' <summary>The values given to parameters (DoCmd.SetParameter) for the objects opened next.</summary>
        Friend ReadOnly ParameterValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>A saved query's SQL without its PARAMETERS declaration: each declared parameter takes the value given, else Null.</summary>
        Friend Function WithParameters(ByVal sql As String) As String
            Dim declared As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(sql, "^\s*PARAMETERS\s+([^;]*);", Text.RegularExpressions.RegexOptions.IgnoreCase)
            If Not declared.Success Then Return sql
            sql = sql.Substring(declared.Length)
            For Each parameter As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(declared.Groups(1).Value, "\[([^\]]+)\]")
                Dim value As String = Nothing
                sql = sql.Replace(parameter.Value, If(ParameterValues.TryGetValue(parameter.Groups(1).Value, value), value, "NULL"))
            Next
            Return sql
        End Function

        ''' <summary>Access SQL to SQLite: brackets are the same; a trailing ';' and # dates are not.</summary>
        Friend Shared Function AccessSql(ByVal sql As String) As String
            Return Text.RegularExpressions.Regex.Replace(sql.Trim().TrimEnd(";"c), "#([^#]+)#", "'$1'")
        End Function

        Friend Function HasTable(ByVal name As String) As Boolean
            Return CLng(Scalar("SELECT count(*) FROM sqlite_master WHERE type = 'table' AND name = @p COLLATE NOCASE", name)) > 0
        End Function

        Friend Function Scalar(ByVal sql As String, ParamArray values As Object()) As Object
            Using command As SqliteCommand = NewCommand(sql, values)
                Dim value As Object = command.ExecuteScalar()
                Return If(TypeOf value Is DBNull, Nothing, value)
            End Using
        End Function

        Friend Sub Run(ByVal sql As String, ParamArray values As Object())
            Using command As SqliteCommand = NewCommand(sql, values)
                command.ExecuteNonQuery()
            End Using
        End Sub

        Friend Function Rows(ByVal sql As String, ParamArray values As Object()) As List(Of Object())
            Return Query(sql, Nothing, values)
        End Function

        Friend Function Query(ByVal sql As String, ByVal columns As List(Of String), ParamArray values As Object()) As List(Of Object())
            Dim result As New List(Of Object())
            Using command As SqliteCommand = NewCommand(AccessSql(sql), values)
                Using reader As SqliteDataReader = command.ExecuteReader()
                    If columns IsNot Nothing Then
                        For i As Integer = 0 To reader.FieldCount - 1
                            columns.Add(reader.GetName(i))
                        Next
                    End If
                    While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        reader.GetValues(row)
                        For i As Integer = 0 To row.Length - 1
                            If TypeOf row(i) Is DBNull Then row(i) = Nothing
                        Next
                        result.Add(row)
                    End While
                End Using
            End Using
            Return result
        End Function

        Friend Function Names(ByVal sql As String, ParamArray values As Object()) As List(Of String)
            Return Rows(sql, values).Select(Function(r) CStr(r(0))).ToList()
        End Function

        Private Function NewCommand(ByVal sql As String, ByVal values As Object()) As SqliteCommand
            If connection Is Nothing Then Throw New COMException("Object invalid or no longer set.", &H800A0D5C)
            Dim command As New SqliteCommand(sql, connection)
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue(If(i = 0, "@p", "@p" & i), values(i))
            Next
            Return command
        End Function

        ''' <summary>The names of the saved forms or reports.</summary>
        Friend Function ObjectNames(ByVal type As Access.AcObjectType) As List(Of String)
            If Not HasTable("MSysObjects") Then Return New List(Of String)
            Return Names("SELECT Name FROM MSysObjects WHERE Type = @p ORDER BY Name", CInt(type))
        End Function

        Friend Function ObjectDefinition(ByVal type As Access.AcObjectType, ByVal name As String) As String
            If Not HasTable("MSysObjects") Then Return Nothing
            Return CStr(Scalar("SELECT Definition FROM MSysObjects WHERE Type = @p AND Name = @p1 COLLATE NOCASE", CInt(type), name))
        End Function

        Friend Sub SaveObject(ByVal type As Access.AcObjectType, ByVal name As String, ByVal definition As String)
            CreateCatalog()
            Run("DELETE FROM MSysObjects WHERE Type = @p AND Name = @p1 COLLATE NOCASE", CInt(type), name)
            Run("INSERT INTO MSysObjects (Type, Name, Definition) VALUES (@p, @p1, @p2)", CInt(type), name, definition)
        End Sub

        ''' <summary>A field's saved property (Caption, Format, …), Nothing when unset.</summary>
        Friend Function FieldProperty(ByVal table As String, ByVal field As String, ByVal name As String) As Object
            If Not HasTable("MSysProperties") Then Return Nothing
            Return Scalar("SELECT Value FROM MSysProperties WHERE Object = @p COLLATE NOCASE AND Field = @p1 COLLATE NOCASE AND Name = @p2 COLLATE NOCASE", table, field, name)
        End Function

        ''' <summary>Saves a table's property (field "") or a field's, as Access does when it saves a design or a layout.</summary>
        Friend Sub SetFieldProperty(ByVal table As String, ByVal field As String, ByVal name As String, ByVal value As Object)
            Run("CREATE TABLE IF NOT EXISTS MSysProperties (Object TEXT, Field TEXT, Name TEXT, Value)")
            Run("DELETE FROM MSysProperties WHERE Object = @p COLLATE NOCASE AND Field = @p1 COLLATE NOCASE AND Name = @p2 COLLATE NOCASE", table, field, name)
            Run("INSERT INTO MSysProperties (Object, Field, Name, Value) VALUES (@p, @p1, @p2, @p3)", table, field, name, value)
        End Sub

    End Class

    Public Class TableDefs
        Inherits DaoCollection(Of TableDef)
        Private ReadOnly database As Database

        Friend Sub New(ByVal database As Database)
            MyBase.New(Function(t) t.Name)
            Me.database = database
        End Sub
    End Class

    Public Class _TableDef
        Protected ReadOnly database As Database

        Public ReadOnly Property Name As String

        Friend Sub New(ByVal database As Database, ByVal name As String)
            Me.database = database
            Me.Name = name
        End Sub

        ''' <summary>The columns: type from the declared SQL type (TEXT(50), LONG, COUNTER, …).</summary>
        Public ReadOnly Property Fields As Fields
            Get
                Dim all As New Fields()
                For Each row As Object() In database.Rows("PRAGMA table_info([" & Name & "])")
                    all.Add(Field.FromDeclaration(database, Name, CStr(row(1)), If(CStr(row(2)), "")))
                Next
                Return all
            End Get
        End Property

        ''' <summary>The primary key (named PrimaryKey) and the other indexes.</summary>
        Public ReadOnly Property Indexes As Indexes
            Get
                Dim all As New Indexes()
                Dim keyColumns As List(Of Object()) = database.Rows("PRAGMA table_info([" & Name & "])").Where(Function(r) CLng(r(5)) > 0).OrderBy(Function(r) CLng(r(5))).ToList()
                If keyColumns.Count > 0 Then
                    Dim key As New Index With {.Name = "PrimaryKey", .Primary = True}
                    For Each column As Object() In keyColumns
                        key.Fields.Add(New Field With {.Name = CStr(column(1))})
                    Next
                    all.Add(key)
                End If
                For Each row As Object() In database.Rows("PRAGMA index_list([" & Name & "])")
                    If CStr(row(1)).StartsWith("sqlite_autoindex") Then Continue For
                    Dim index As New Index With {.Name = CStr(row(1))}
                    For Each column As Object() In database.Rows("PRAGMA index_info([" & index.Name & "])")
                        index.Fields.Add(New Field With {.Name = CStr(column(2))})
                    Next
                    all.Add(index)
                Next
                Return all
            End Get
        End Property

        Public ReadOnly Property DateCreated As Object
            Get
                Return database.TableDate(Name, "DateCreate")
            End Get
        End Property

        Public ReadOnly Property LastUpdated As Object
            Get
                Return database.TableDate(Name, "DateUpdate")
            End Get
        End Property

        Public ReadOnly Property RecordCount As Integer
            Get
                Return CInt(database.Scalar("SELECT count(*) FROM [" & Name & "]"))
            End Get
        End Property

        ''' <summary>Its name and its saved properties (TotalsRow, once its datasheet's layout is saved).</summary>
        Public ReadOnly Property Properties As Properties
            Get
                ' Only Name and the saved properties are listed. DAO's TableDef.Properties also
                ' carries the built-in ones (DateCreated, RecordCount, Updatable and others).
                Dim all As New Properties()
                all.Add(New [Property] With {.Name = "Name", .Value = Name})
                If database.HasTable("MSysProperties") Then
                    For Each row As Object() In database.Rows("SELECT Name, Value FROM MSysProperties WHERE Object = @p COLLATE NOCASE AND Field = ''", Name)
                        all.Add(New [Property] With {.Name = CStr(row(0)), .Value = row(1)})
                    Next
                End If
                Return all
            End Get
        End Property

    End Class

    Public Class TableDef
        Inherits _TableDef
        Friend Sub New(ByVal database As Database, ByVal name As String)
            MyBase.New(database, name)
        End Sub
    End Class

    Public Class Fields
        Inherits DaoCollection(Of Field)
        Friend Sub New()
            MyBase.New(Function(f) f.Name)
        End Sub
    End Class

    Public Class Field
        Inherits _Field
    End Class

    Public Class _Field
        Friend database As Database
        Friend table As String
        Private pioValue As Object

        Public Property Name As String
        Public Property Type As Short = DataTypeEnum.dbText
        Public Property Size As Integer
        Public Property Attributes As Integer

        ''' <summary>The value in the recordset's current row.</summary>
        Public Property Value As Object
            Get
                Return pioValue
            End Get
            Set(value As Object)
                ' Setting a value only changes the in-memory copy, and nothing is written back to
                ' the file. In DAO, assigning a field without Edit or AddNew raises an error, and
                ' the change is saved only by Update.
                pioValue = value
            End Set
        End Property

        ''' <summary>A field's properties: its saved ones (Caption, Format, DecimalPlaces, …).</summary>
        Public ReadOnly Property Properties As Properties
            Get
                ' Only properties saved in MSysProperties are listed. DAO's Field.Properties also
                ' holds the built-in ones (Type, Size, Attributes and others).
                Dim all As New Properties()
                If database IsNot Nothing AndAlso database.HasTable("MSysProperties") Then
                    For Each row As Object() In database.Rows("SELECT Name, Value FROM MSysProperties WHERE Object = @p COLLATE NOCASE AND Field = @p1 COLLATE NOCASE", table, Name)
                        all.Add(New [Property] With {.Name = CStr(row(0)), .Value = row(1)})
                    Next
                End If
                Return all
            End Get
        End Property

        ''' <summary>
        ''' DefaultValue, ValidationRule and ValidationText are read-only here. DAO lets a caller
        ''' set them on a field.
        ''' </summary>
        Public ReadOnly Property DefaultValue As Object
            Get
                Return PropertyValue("DefaultValue", "")
            End Get
        End Property

        Public ReadOnly Property ValidationRule As String
            Get
                Return CStr(PropertyValue("ValidationRule", ""))
            End Get
        End Property

        Public ReadOnly Property ValidationText As String
            Get
                Return CStr(PropertyValue("ValidationText", ""))
            End Get
        End Property

        Private Function PropertyValue(ByVal name As String, ByVal unset As Object) As Object
            If database Is Nothing Then Return unset
            Dim value As Object = database.FieldProperty(table, Me.Name, name)
            Return If(value, unset)
        End Function

        Friend Shared Function FromDeclaration(ByVal database As Database, ByVal table As String, ByVal name As String, ByVal declared As String) As Field
            Dim field As New Field With {.database = database, .table = table, .Name = name}
            Dim upper As String = declared.ToUpperInvariant()
            Dim size As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(upper, "\((\d+)")
            Select Case True
                Case upper.StartsWith("COUNTER") OrElse upper.StartsWith("AUTOINCREMENT")
                    field.Type = DataTypeEnum.dbLong : field.Size = 4 : field.Attributes = FieldAttributeEnum.dbAutoIncrField
                Case upper.StartsWith("LONG") OrElse upper = "INTEGER" OrElse upper = "INT"
                    field.Type = DataTypeEnum.dbLong : field.Size = 4
                Case upper.StartsWith("SHORT") OrElse upper.StartsWith("SMALLINT")
                    field.Type = DataTypeEnum.dbInteger : field.Size = 2
                Case upper.StartsWith("BYTE")
                    field.Type = DataTypeEnum.dbByte : field.Size = 1
                Case upper.StartsWith("BIT") OrElse upper.StartsWith("BOOL") OrElse upper.StartsWith("YESNO")
                    field.Type = DataTypeEnum.dbBoolean : field.Size = 1
                Case upper.StartsWith("CURRENCY") OrElse upper.StartsWith("MONEY")
                    field.Type = DataTypeEnum.dbCurrency : field.Size = 8
                Case upper.StartsWith("DOUBLE") OrElse upper.StartsWith("FLOAT") OrElse upper.StartsWith("REAL")
                    field.Type = DataTypeEnum.dbDouble : field.Size = 8
                Case upper.StartsWith("SINGLE")
                    field.Type = DataTypeEnum.dbSingle : field.Size = 4
                Case upper.StartsWith("DATE")
                    field.Type = DataTypeEnum.dbDate : field.Size = 8
                Case upper.StartsWith("MEMO") OrElse upper.StartsWith("LONGTEXT")
                    field.Type = DataTypeEnum.dbMemo
                Case upper.StartsWith("DECIMAL") OrElse upper.StartsWith("NUMERIC")
                    field.Type = DataTypeEnum.dbDecimal : field.Size = 16
                Case Else
                    field.Type = DataTypeEnum.dbText : field.Size = If(size.Success, CInt(size.Groups(1).Value), 255)
            End Select
            Return field
        End Function
    End Class

    Public Class Indexes
        Inherits DaoCollection(Of Index)
        Friend Sub New()
            MyBase.New(Function(i) i.Name)
        End Sub
    End Class

    Public Class Index
        Inherits _Index
    End Class

    Public Class _Index
        Public Property Name As String
        Public Property Primary As Boolean
        Public ReadOnly Property Fields As New IndexFields()
    End Class

    Public Class IndexFields
        Inherits Fields
    End Class

    Public Class Relations
        Inherits DaoCollection(Of Relation)
        Friend Sub New()
            MyBase.New(Function(r) r.Name)
        End Sub
    End Class

    Public Class Relation
        Friend Id As Integer
        Public Property Name As String
        ''' <summary>The primary table; ForeignTable holds the foreign key.</summary>
        Public Property Table As String
        Public Property ForeignTable As String
        Public Property Attributes As Integer
        Public ReadOnly Property Fields As New Fields()
    End Class

    Public Class QueryDefs
        Inherits DaoCollection(Of QueryDef)
        Friend Sub New()
            MyBase.New(Function(q) q.Name)
        End Sub
    End Class

    ''' <summary>A saved query: a row of MSysObjects.</summary>
    Public Class QueryDef
        Private ReadOnly database As Database
        Private pioSql As String

        Public ReadOnly Property Name As String
        Public ReadOnly Property Type As QueryDefTypeEnum

        Friend Sub New(ByVal database As Database, ByVal name As String, ByVal sql As String, ByVal type As QueryDefTypeEnum)
            Me.database = database
            Me.Name = name
            Me.pioSql = sql
            Me.Type = type
        End Sub

        ''' <summary>
        ''' Read-only here. DAO's QueryDef.SQL can be assigned to change the saved query.
        ''' </summary>
        Public ReadOnly Property SQL As String
            Get
                Return pioSql
            End Get
        End Property

        ''' <summary>The columns of the query's result.</summary>
        Public ReadOnly Property Fields As Fields
            Get
                Dim columns As New List(Of String)
                database.Query("SELECT * FROM (" & Database.AccessSql(database.WithParameters(pioSql)) & ") WHERE 0", columns)
                Dim all As New Fields()
                For Each column As String In columns
                    all.Add(New Field With {.Name = column})
                Next
                Return all
            End Get
        End Property
    End Class

    ''' <summary>The rows of a table or a query, read when opened.</summary>
    Public Class Recordset
        Private ReadOnly database As Database
        Private ReadOnly tableName As String
        Private ReadOnly sql As String
        Private ReadOnly columns As New List(Of String)
        Private ReadOnly data As List(Of Object())
        Private position As Integer
        Private ReadOnly pioFields As New Fields()

        Friend Sub New(ByVal database As Database, ByVal tableName As String, ByVal sql As String)
            Me.database = database
            Me.tableName = tableName
            Me.sql = sql
            data = database.Query(sql, columns)
            For Each column As String In columns
                ' Each recordset field keeps the default Type (dbText) and a Size of 0, whatever
                ' the column holds. In DAO, a recordset's fields carry the source column's type
                ' and size.
                pioFields.Add(New Field With {.Name = column})
            Next
            MoveTo(0)
        End Sub

        Public ReadOnly Property Fields As Fields
            Get
                Return pioFields
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Field
            Get
                Return pioFields(index)
            End Get
        End Property

        Public ReadOnly Property RecordCount As Integer
            Get
                ' The full row count is known at once because every row is read on opening. A DAO
                ' dynaset or snapshot counts only the rows visited until MoveLast.
                Return data.Count
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return position >= data.Count
            End Get
        End Property

        Public Property NoMatch As Boolean

        ''' <summary>The index Seek searches (a table-type recordset): "PrimaryKey" or an index's name.</summary>
        Public Property Index As String

        Public Sub MoveFirst()
            MoveTo(0)
        End Sub

        Public Sub MoveNext()
            ' Moving past the last row stops at EOF without an error. DAO raises "No current
            ' record" when MoveNext is called at EOF.
            MoveTo(position + 1)
        End Sub

        ''' <summary>Goes to the first row that meets the criteria (an SQL condition).</summary>
        Public Sub FindFirst(ByVal criteria As String)
            Dim matching As List(Of Object()) = database.Query("SELECT * FROM (" & Database.AccessSql(sql) & ") WHERE " & criteria, Nothing)
            Dim found As Integer = If(matching.Count = 0, -1, data.FindIndex(Function(r) r.SequenceEqual(matching(0))))
            NoMatch = found < 0
            If Not NoMatch Then MoveTo(found)
        End Sub

        ''' <summary>Goes to the next row, after the current one, that meets the criteria.</summary>
        Public Sub FindNext(ByVal criteria As String)
            Dim matching As List(Of Object()) = database.Query("SELECT * FROM (" & Database.AccessSql(sql) & ") WHERE " & criteria, Nothing)
            Dim found As Integer = -1
            For r As Integer = position + 1 To data.Count - 1
                If matching.Any(Function(m) m.SequenceEqual(data(r))) Then
                    found = r
                    Exit For
                End If
            Next
            NoMatch = found < 0
            If Not NoMatch Then MoveTo(found)
        End Sub

        ''' <summary>Moves by that many rows from the current one.</summary>
        Public Sub Move(ByVal Rows As Integer, Optional ByVal StartBookmark As Object = Nothing)
            ' StartBookmark is ignored, so the move always counts from the current row. A target
            ' beyond either end is clamped by MoveTo instead of raising an error as DAO does.
            MoveTo(position + Rows)
        End Sub

        ''' <summary>Goes to the row whose index fields equal the keys (comparison "=").</summary>
        Public Sub Seek(ByVal comparison As String, ParamArray keys As Object())
            Dim table As TableDef = database.TableDefs(tableName)
            Dim indexFields As List(Of String) = (From f As Field In table.Indexes(If(Index, "PrimaryKey")).Fields Select f.Name).ToList()
            ' The comparison argument is ignored, so only equality on the index's leading fields
            ' is tested, and values are compared as case-insensitive strings. DAO also accepts
            ' "<", "<=", ">=" and ">".
            Dim found As Integer = data.FindIndex(Function(r) Enumerable.Range(0, Math.Min(keys.Length, indexFields.Count)).All(
                Function(k) String.Equals(Convert.ToString(r(columns.FindIndex(Function(c) String.Equals(c, indexFields(k), StringComparison.OrdinalIgnoreCase)))), Convert.ToString(keys(k)), StringComparison.OrdinalIgnoreCase)))
            NoMatch = found < 0
            If Not NoMatch Then MoveTo(found)
        End Sub

        ''' <summary>A closed recordset holds no rows.</summary>
        Public Sub Close()
            ' Emptying the rows leaves the recordset usable, with EOF True and every field
            ' Nothing. DAO raises an error on any use of a closed recordset.
            data.Clear()
            MoveTo(0)
        End Sub

        Private Sub MoveTo(ByVal row As Integer)
            ' The position is clamped to the range -1 through the row count, so no move ever
            ' fails. For example, MoveTo(7) on 3 rows stops at 3, which is EOF.
            position = Math.Max(-1, Math.Min(row, data.Count))
            For i As Integer = 0 To columns.Count - 1
                pioFields(i).Value = If(position >= 0 AndAlso position < data.Count, data(position)(i), Nothing)
            Next
        End Sub
    End Class

    Public Class Properties
        Inherits DaoCollection(Of [Property])
        Friend Sub New()
            MyBase.New(Function(p) p.Name)
        End Sub
    End Class

    Public Class [Property]
        Public Property Name As String
        Public Property Value As Object
    End Class

    Public Class Containers
        Inherits DaoCollection(Of Container)
        Friend Sub New()
            MyBase.New(Function(c) c.Name)
        End Sub
    End Class

    Public Class Container
        Public Property Name As String
        Public ReadOnly Property Documents As New Documents()
    End Class

    Public Class Documents
        Inherits DaoCollection(Of Document)
        Friend Sub New()
            MyBase.New(Function(d) d.Name)
        End Sub
    End Class

    Public Class Document
        Public Property Name As String
    End Class

End Namespace
