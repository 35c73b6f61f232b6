' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel): workbooks, sheets and windows.
' A workbook is opened from a file that exists; SaveAs writes the workbook's state as plain XML
' (sheets, cells, comments, names), which Open restores. A file in another format opens as an
' empty workbook of one sheet, named after the file.
Imports System.Runtime.InteropServices
Imports System.Xml.Linq

Namespace Global.Microsoft.Office.Interop.Excel

    Public Class Workbooks
        Inherits Collection(Of Workbook)

        Private ReadOnly pioApplication As _Application
        Friend Active As Workbook

        Friend Sub New(ByVal application As _Application)
            pioApplication = application
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return pioApplication.Application
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(ByVal index As Object) As Workbook
            Get
                Return MyBase.Item(index)
            End Get
        End Property

        ''' <summary>A new workbook (from a template file when one is given).</summary>
        Public Function Add(Optional ByVal template As Object = Nothing) As Workbook
            Dim book As Workbook
            If template IsNot Nothing AndAlso TypeOf template Is String Then
                book = Workbook.Load(pioApplication, CStr(template))
                book.pioFullName = Nothing
            Else
                book = New Workbook(pioApplication, Nothing)
                book.AddSheet("Feuil1")
            End If
            ' The number is the count of open workbooks plus one, so a name can come back after a
            ' workbook closes, whereas Excel keeps counting new workbooks up through the session.
            book.pioName = "Classeur" & (Count + 1)
            Register(book)
            Return book
        End Function

        ''' <summary>Opens a workbook file; a workbook already open under that name is activated.</summary>
        Public Function Open(ByVal Filename As String, Optional ByVal UpdateLinks As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal Format As Object = Nothing, Optional ByVal Password As Object = Nothing, Optional ByVal WriteResPassword As Object = Nothing, Optional ByVal IgnoreReadOnlyRecommended As Object = Nothing, Optional ByVal Origin As Object = Nothing, Optional ByVal Delimiter As Object = Nothing, Optional ByVal Editable As Object = Nothing, Optional ByVal Notify As Object = Nothing, Optional ByVal Converter As Object = Nothing, Optional ByVal AddToMru As Object = Nothing, Optional ByVal Local As Object = Nothing, Optional ByVal CorruptLoad As Object = Nothing) As Workbook
            ' Every argument but Filename is ignored in this stub, whereas Excel uses them, for
            ' example ReadOnly to open the file read-only and Password to open a protected file.
            Dim full As String = IO.Path.GetFullPath(Filename)
            Dim book As Workbook = Items.FirstOrDefault(Function(b) String.Equals(b.FullName, full, StringComparison.OrdinalIgnoreCase))
            If book Is Nothing Then
                If Not File.Exists(full) Then Throw New COMException("'" & Filename & "' could not be found.")
                book = Workbook.Load(pioApplication, full)
                Register(book)
            End If
            book.Activate()
            Return book
        End Function

        Private Sub Register(ByVal book As Workbook)
            Items.Add(book)
            Active = book
        End Sub

        Friend Sub Remove(ByVal book As Workbook)
            Items.Remove(book)
            If Active Is book Then Active = Items.LastOrDefault()
        End Sub

        Public Sub Close()
            For Each book As Workbook In ToList()
                ' Each workbook closes unsaved and without a prompt in this stub, whereas Excel
                ' asks about unsaved changes before closing a workbook.
                book.Close(False)
            Next
        End Sub
    End Class

    ''' <summary>The workbook's members (the interop's _Workbook interface).</summary>
    Public Class _Workbook
        Friend ReadOnly pioApplication As _Application
        Friend pioFullName As String
        Friend pioName As String
        Private ReadOnly pioSheets As Sheets
        Private ReadOnly pioWindows As New Windows()
        Private ReadOnly pioNames As Names

        Friend Sub New(ByVal application As _Application, ByVal fullName As String)
            pioApplication = application
            pioFullName = fullName
            pioName = If(fullName Is Nothing, Nothing, IO.Path.GetFileName(fullName))
            pioSheets = New Sheets(Me)
            pioNames = New Names(Me)
            pioWindows.Add(New Window(Me))
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return pioApplication.Application
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return pioName
            End Get
        End Property

        Public ReadOnly Property FullName As String
            Get
                Return If(pioFullName, pioName)
            End Get
        End Property

        Public ReadOnly Property Path As String
            Get
                Return If(pioFullName Is Nothing, "", IO.Path.GetDirectoryName(pioFullName))
            End Get
        End Property

        Public Property Saved As Boolean = True
        Public Property HasPassword As Boolean
        Public Property MultiUserEditing As Boolean
        Public ReadOnly Property Theme As New Microsoft.Office.Core.OfficeTheme()
        Public Property FileFormat As XlFileFormat = XlFileFormat.xlOpenXMLWorkbook
        Private pioCustomViews As CustomViews

        Public ReadOnly Property CustomViews As CustomViews
            Get
                If pioCustomViews Is Nothing Then pioCustomViews = New CustomViews(CType(Me, Workbook))
                Return pioCustomViews
            End Get
        End Property
        Public ReadOnly Property BuiltinDocumentProperties As New Microsoft.Office.Core.DocumentProperties(True)
        Public ReadOnly Property CustomDocumentProperties As New Microsoft.Office.Core.DocumentProperties()

        Public ReadOnly Property [ReadOnly] As Boolean
            Get
                ' This is always False in this stub, even when Open was given ReadOnly, whereas
                ' Excel returns True for a workbook opened read-only.
                Return False
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return pioSheets
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return pioSheets
            End Get
        End Property

        Public ReadOnly Property Names As Names
            Get
                Return pioNames
            End Get
        End Property

        Public ReadOnly Property Windows As Windows
            Get
                Return pioWindows
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return pioSheets.Active
            End Get
        End Property

        Friend Function AddSheet(ByVal sheetName As String) As Worksheet
            Return pioSheets.Append(sheetName)
        End Function

        Public Sub Activate()
            pioApplication.Workbooks.Active = CType(Me, Workbook)
        End Sub

        Public Sub Save()
            If pioFullName Is Nothing Then pioFullName = IO.Path.Combine(pioApplication.DefaultFilePath, pioName & ".xlsx")
            Write(pioFullName)
        End Sub

        Public Sub SaveAs(Optional ByVal Filename As Object = Nothing, Optional ByVal FileFormat As Object = Nothing, Optional ByVal Password As Object = Nothing, Optional ByVal WriteResPassword As Object = Nothing, Optional ByVal ReadOnlyRecommended As Object = Nothing, Optional ByVal CreateBackup As Object = Nothing, Optional ByVal AccessMode As Object = Nothing, Optional ByVal ConflictResolution As Object = Nothing, Optional ByVal AddToMru As Object = Nothing, Optional ByVal TextCodepage As Object = Nothing, Optional ByVal TextVisualLayout As Object = Nothing, Optional ByVal Local As Object = Nothing)
            Dim full As String = IO.Path.GetFullPath(CStr(Filename))
            If FileFormat IsNot Nothing AndAlso Not TypeOf FileFormat Is System.Reflection.Missing Then Me.FileFormat = CType(FileFormat, XlFileFormat)
            ' The file always holds the stub's plain XML, whatever FileFormat or extension is
            ' given, whereas Excel writes the file in the requested format; Password and the other
            ' options are ignored.
            Write(full)
            pioFullName = full
            pioName = IO.Path.GetFileName(full)
        End Sub

        ''' <summary>Closes the workbook, saving it first when SaveChanges is True.</summary>
        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal Filename As Object = Nothing, Optional ByVal RouteWorkbook As Object = Nothing)
            ' With SaveChanges left out, the workbook closes without saving in this stub, whereas
            ' Excel asks the user when there are unsaved changes.
            If SaveChanges IsNot Nothing AndAlso Not TypeOf SaveChanges Is System.Reflection.Missing AndAlso CBool(SaveChanges) Then
                If Filename IsNot Nothing AndAlso Not TypeOf Filename Is System.Reflection.Missing Then SaveAs(Filename) Else Save()
            End If
            pioApplication.Workbooks.Remove(CType(Me, Workbook))
        End Sub

        ''' <summary>Applies a theme file's colours and fonts to the workbook.</summary>
        Public Sub ApplyTheme(ByVal Filename As String)
            If Not File.Exists(Filename) Then Throw New COMException("'" & Filename & "' could not be found.")
            Theme.ThemeColorScheme.Load(Filename)
            Theme.ThemeFontScheme.Load(Filename)
            Saved = False
        End Sub

#Region " File "

        Private Sub Write(ByVal file As String)
            Dim root As New XElement("Workbook", New XAttribute("FileFormat", CInt(FileFormat)))
            For Each sheet As Worksheet In pioSheets
                root.Add(sheet.ToXml())
            Next
            For Each item As Name In pioNames
                root.Add(New XElement("Name", New XAttribute("Name", item.Name), New XAttribute("RefersTo", If(item.RefersTo, ""))))
            Next
            ' The theme: its twelve colours, then the major and minor fonts of each script.
            Dim fonts = {Theme.ThemeFontScheme.MajorFont, Theme.ThemeFontScheme.MinorFont}.SelectMany(Function(f) f.Cast(Of Microsoft.Office.Core.ThemeFont)())
            root.Add(New XElement("Theme", Theme.ThemeColorScheme.Cast(Of Microsoft.Office.Core.ThemeColor)().Select(Function(c) New XElement("Color", c.RGB)),
                                  fonts.Select(Function(f) New XElement("Font", If(f.Name, "")))))
            root.Save(file)
            Saved = True
        End Sub

        Friend Shared Function Load(ByVal application As _Application, ByVal file As String) As Workbook
            Dim book As New Workbook(application, file)
            Dim root As XElement = Nothing
            Try
                root = XElement.Load(file)
            Catch ex As Exception
            End Try
            If root Is Nothing OrElse root.Name.LocalName <> "Workbook" Then
                book.AddSheet("Feuil1")
                Return book
            End If
            book.FileFormat = CType(CInt(If(root.Attribute("FileFormat")?.Value, "51")), XlFileFormat)
            For Each sheetXml As XElement In root.Elements("Worksheet")
                book.AddSheet(sheetXml.Attribute("Name").Value).FromXml(sheetXml)
            Next
            For Each nameXml As XElement In root.Elements("Name")
                book.Names.Add(nameXml.Attribute("Name").Value, nameXml.Attribute("RefersTo").Value)
            Next
            If root.Element("Theme") IsNot Nothing Then
                Dim colors = root.Element("Theme").Elements("Color").ToList()
                For i As Integer = 0 To colors.Count - 1
                    book.Theme.ThemeColorScheme.Colors(CType(i + 1, Microsoft.Office.Core.MsoThemeColorSchemeIndex)).RGB = CInt(colors(i).Value)
                Next
                Dim fonts = {book.Theme.ThemeFontScheme.MajorFont, book.Theme.ThemeFontScheme.MinorFont}.SelectMany(Function(f) f.Cast(Of Microsoft.Office.Core.ThemeFont)()).ToList()
                Dim names = root.Element("Theme").Elements("Font").ToList()
                For i As Integer = 0 To Math.Min(fonts.Count, names.Count) - 1
                    fonts(i).Name = names(i).Value
                Next
            End If
            If book.Sheets.Count = 0 Then book.AddSheet("Feuil1")
            book.Saved = True
            Return book
        End Function

#End Region
    End Class

    Public Class Workbook
        Inherits _Workbook

        Friend Sub New(ByVal application As _Application, ByVal fullName As String)
            MyBase.New(application, fullName)
        End Sub
    End Class

    Public Class Sheets
        Inherits Collection(Of Worksheet)

        Private ReadOnly pioParent As _Workbook
        Friend Active As Worksheet

        Friend Sub New(ByVal parent As _Workbook)
            pioParent = parent
        End Sub

        Default Public Overrides ReadOnly Property Item(ByVal index As Object) As Worksheet
            Get
                Return MyBase.Item(index)
            End Get
        End Property

        Friend Function Append(ByVal sheetName As String) As Worksheet
            Dim sheet As New Worksheet(CType(pioParent, Workbook), sheetName)
            Items.Add(sheet)
            If Active Is Nothing Then Active = sheet
            Return sheet
        End Function

        ''' <summary>A new sheet, before or after another (before the active one by default).</summary>
        Public Function Add(Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing, Optional ByVal Count As Object = Nothing, Optional ByVal Type As Object = Nothing) As Worksheet
            ' Count and Type are ignored in this stub, so exactly one worksheet is added, whereas
            ' Excel adds Count sheets of the given Type.
            Dim n As Integer = 1
            Do While Items.Any(Function(s) String.Equals(s.Name, "Feuil" & n, StringComparison.OrdinalIgnoreCase))
                n += 1
            Loop
            Dim sheet As New Worksheet(CType(pioParent, Workbook), "Feuil" & n)
            Dim position As Integer = If(Active Is Nothing, 0, Items.IndexOf(Active))
            If TypeOf Before Is Worksheet Then position = Items.IndexOf(CType(Before, Worksheet))
            If TypeOf After Is Worksheet Then position = Items.IndexOf(CType(After, Worksheet)) + 1
            Items.Insert(position, sheet)
            Active = sheet
            pioParent.Saved = False
            Return sheet
        End Function

        Friend Sub Delete(ByVal sheet As Worksheet)
            ' The last sheet can be removed here, leaving the workbook with no sheet, whereas
            ' Excel refuses to delete a workbook's only visible sheet.
            Items.Remove(sheet)
            If Active Is sheet Then Active = Items.FirstOrDefault()
            pioParent.Saved = False
        End Sub

        Friend Function IndexOf(ByVal sheet As Worksheet) As Integer
            Return Items.IndexOf(sheet) + 1
        End Function
    End Class

    Public Class Name
        Public Property Name As String
        Public Property RefersTo As String
        Public Property Visible As Boolean = True
        Friend Parent As Names

        Public ReadOnly Property RefersToRange As Range
            Get
                Dim target As String = If(RefersTo, "").TrimStart("="c)
                Dim parts As String() = target.Split("!"c)
                Dim sheet As Worksheet = Parent.pioParent.Sheets(parts(0).Trim("'"c))
                Return sheet.Range(parts(1).Replace("$", ""))
            End Get
        End Property

        Public Sub Delete()
            Parent.Remove(Me)
        End Sub
    End Class

    Public Class Names
        Inherits Collection(Of Name)

        Friend ReadOnly pioParent As _Workbook

        Friend Sub New(ByVal parent As _Workbook)
            pioParent = parent
        End Sub

        Public Function Add(Optional ByVal Name As Object = Nothing, Optional ByVal RefersTo As Object = Nothing, Optional ByVal Visible As Object = Nothing, Optional ByVal MacroType As Object = Nothing, Optional ByVal ShortcutKey As Object = Nothing, Optional ByVal Category As Object = Nothing, Optional ByVal NameLocal As Object = Nothing, Optional ByVal RefersToLocal As Object = Nothing, Optional ByVal CategoryLocal As Object = Nothing, Optional ByVal RefersToR1C1 As Object = Nothing, Optional ByVal RefersToR1C1Local As Object = Nothing) As Name
            ' Visible is ignored in this stub, so the name always stays visible, whereas Excel
            ' hides the name when Visible is False.
            If RefersTo Is Nothing Then RefersTo = RefersToLocal
            Dim reference As String = If(TypeOf RefersTo Is Range, CType(RefersTo, Range).Reference(), CStr(RefersTo))
            Dim item As New Name With {.Name = CStr(Name), .RefersTo = reference, .Parent = Me}
            ' A name that already exists is added a second time in this stub, whereas Excel
            ' redefines the existing name.
            Items.Add(item)
            pioParent.Saved = False
            Return item
        End Function

        Friend Sub Remove(ByVal item As Name)
            Items.Remove(item)
        End Sub

        ''' <summary>A name by its number or its name (Index), or by its local name (IndexLocal).</summary>
        Default Public Overloads ReadOnly Property Item(ByVal Index As Object, ByVal IndexLocal As Object, Optional ByVal RefersTo As Object = Nothing) As Name
            Get
                ' RefersTo is ignored in this stub, whereas Excel can find a name by what it
                ' refers to.
                If Index Is Nothing OrElse TypeOf Index Is System.Reflection.Missing Then Return MyBase.Item(IndexLocal)
                Return MyBase.Item(Index)
            End Get
        End Property
    End Class

    Public Class Window
        Private ReadOnly pioBook As _Workbook

        Friend Sub New(ByVal book As _Workbook)
            pioBook = book
        End Sub

        Public Property WindowState As XlWindowState = XlWindowState.xlMaximized
        Public Property Zoom As Object = 100
        Public Property ScrollRow As Integer = 1
        Public Property ScrollColumn As Integer = 1
        Public Property SplitRow As Integer
        Public Property SplitColumn As Integer
        Private pioFreezePanes As Boolean

        ''' <summary>Whether the panes are frozen; True freezes them at the split, or at the active cell when the window is not split.</summary>
        Public Property FreezePanes As Boolean
            Get
                Return pioFreezePanes
            End Get
            Set(ByVal value As Boolean)
                If value Then Split = True
                pioFreezePanes = value
            End Set
        End Property

        ''' <summary>True when the window is split, not frozen, at a row or a column; True splits it at the active cell, False removes the split.</summary>
        Public Property Split As Boolean
            Get
                Return Not FreezePanes AndAlso (SplitRow <> 0 OrElse SplitColumn <> 0)
            End Get
            Set(ByVal value As Boolean)
                If value AndAlso SplitRow = 0 AndAlso SplitColumn = 0 Then
                    SplitRow = ActiveCell.Row - 1
                    SplitColumn = ActiveCell.Column - 1
                ElseIf Not value Then
                    SplitRow = 0
                    SplitColumn = 0
                    FreezePanes = False
                End If
            End Set
        End Property
        Public Property DisplayFormulas As Boolean
        Public Property View As XlWindowView = XlWindowView.xlNormalView
        Public Property Visible As Boolean = True
        Friend pioActiveCell As Range
        Friend pioSelection As Object

        Public Property Caption As Object
            Get
                Return If(pioCaption, pioBook.Name)
            End Get
            Set(ByVal value As Object)
                pioCaption = CStr(value)
            End Set
        End Property
        Private pioCaption As String

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return pioBook.ActiveSheet
            End Get
        End Property

        Public ReadOnly Property ActiveCell As Range
            Get
                If pioActiveCell Is Nothing OrElse pioActiveCell.Worksheet IsNot pioBook.ActiveSheet Then
                    pioActiveCell = CType(pioBook.ActiveSheet, Worksheet).Range("A1")
                End If
                Return pioActiveCell
            End Get
        End Property

        Public ReadOnly Property Selection As Object
            Get
                If pioSelection Is Nothing OrElse (TypeOf pioSelection Is Range AndAlso CType(pioSelection, Range).Worksheet IsNot pioBook.ActiveSheet) Then Return ActiveCell
                Return pioSelection
            End Get
        End Property

        Public Sub SmallScroll(Optional ByVal Down As Object = Nothing, Optional ByVal Up As Object = Nothing, Optional ByVal ToRight As Object = Nothing, Optional ByVal ToLeft As Object = Nothing)
            If Down IsNot Nothing Then ScrollRow += CInt(Down)
            ' ToRight and ToLeft are ignored in this stub, so only rows scroll, whereas Excel also
            ' scrolls the window by columns.
            If Up IsNot Nothing Then ScrollRow = Math.Max(1, ScrollRow - CInt(Up))
        End Sub

        Public Sub Activate()
            pioBook.Activate()
        End Sub

        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            pioBook.Close(SaveChanges)
        End Sub
    End Class

    Public Class Windows
        Inherits Collection(Of Window)

        Friend Sub Add(ByVal item As Window)
            Items.Add(item)
        End Sub
    End Class

End Namespace
