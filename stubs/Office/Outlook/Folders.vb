' Stand-in for Outlook's object model (Microsoft.Office.Interop.Outlook): folders, their items and views,
' in memory. Restrict understands the filters the parts write: [Field] = 'value' joined by AND/OR, and
' @SQL="<property schema>" = | like '<value>'.
Imports System.Text.RegularExpressions

Namespace Global.Microsoft.Office.Interop.Outlook

    Public Class MAPIFolder
        Friend ReadOnly ItemList As New List(Of OutlookItem)
        Private ReadOnly pioSession As _NameSpace
        Private ReadOnly pioParent As Object
        Private ReadOnly pioFolders As Folders
        Private ReadOnly pioViews As Views
        Private ReadOnly pioEntryId As String = Guid.NewGuid().ToString("N")

        Friend Sub New(ByVal session As _NameSpace, ByVal parent As Object, ByVal name As String, ByVal itemType As OlItemType)
            pioSession = session
            pioParent = parent
            Me.Name = name
            DefaultItemType = itemType
            pioFolders = New Folders(Me)
            pioViews = New Views(Me)
        End Sub

        ''' <summary>The application running the session.</summary>
        Friend ReadOnly Property Application As _Application
            Get
                Return pioSession.Application
            End Get
        End Property

        Friend ReadOnly Property Session As _NameSpace
            Get
                Return pioSession
            End Get
        End Property

        Public Property Name As String
        Public ReadOnly Property DefaultItemType As OlItemType
        Public Property ShowAsOutlookAB As Boolean

        Public ReadOnly Property EntryID As String
            Get
                Return pioEntryId
            End Get
        End Property

        Public ReadOnly Property StoreID As String
            Get
                Return Store.StoreID
            End Get
        End Property

        Public ReadOnly Property Store As Store
            Get
                Return pioSession.DefaultStore
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return pioParent
            End Get
        End Property

        Public ReadOnly Property FolderPath As String
            Get
                If TypeOf pioParent Is MAPIFolder Then Return DirectCast(pioParent, MAPIFolder).FolderPath & "\" & Name
                Return "\\" & Name
            End Get
        End Property

        Public ReadOnly Property Folders As Folders
            Get
                Return pioFolders
            End Get
        End Property

        Public ReadOnly Property Items As Items
            Get
                Return New Items(Me, ItemList)
            End Get
        End Property

        Public ReadOnly Property Views As Views
            Get
                Return pioViews
            End Get
        End Property

        ''' <summary>The view the folder shows (the first one when none was applied).</summary>
        Public ReadOnly Property CurrentView As Object
            Get
                Return pioViews.Current
            End Get
        End Property

        Public ReadOnly Property DefaultMessageClass As String
            Get
                Return _Application.NewItem(DefaultItemType).MessageClass
            End Get
        End Property

        Friend Function IsUnder(ByVal folder As MAPIFolder) As Boolean
            Dim current As Object = Me
            While TypeOf current Is MAPIFolder
                If current Is folder Then Return True
                current = DirectCast(current, MAPIFolder).Parent
            End While
            Return False
        End Function

        Friend Sub AddItem(ByVal item As OutlookItem)
            item.Folder = Me
            ItemList.Add(item)
        End Sub

        Friend Sub RemoveItem(ByVal item As OutlookItem)
            ItemList.Remove(item)
            item.Folder = Nothing
        End Sub

        ''' <summary>Moves the folder to Deleted Items; in Deleted Items, removes it for good.</summary>
        Public Sub Delete()
            Dim parentFolder As MAPIFolder = TryCast(pioParent, MAPIFolder)
            If parentFolder Is Nothing Then Return
            Dim deleted As MAPIFolder = Application.Session.GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems)
            parentFolder.Folders.List.Remove(Me)
            If Not parentFolder.IsUnder(deleted) Then deleted.Folders.List.Add(New MAPIFolder(Me, deleted))
        End Sub

        ''' <summary>The same folder under a new parent (items and subfolders kept).</summary>
        Private Sub New(ByVal moved As MAPIFolder, ByVal parent As MAPIFolder)
            Me.New(moved.pioSession, parent, moved.Name, moved.DefaultItemType)
            For Each item In moved.ItemList.ToList()
                AddItem(item)
            Next
            For Each subFolder In moved.Folders.List
                pioFolders.List.Add(New MAPIFolder(subFolder, Me))
            Next
        End Sub

        Public Sub MoveTo(ByVal destination As MAPIFolder)
            Dim parentFolder As MAPIFolder = TryCast(pioParent, MAPIFolder)
            If parentFolder IsNot Nothing Then parentFolder.Folders.List.Remove(Me)
            destination.Folders.List.Add(New MAPIFolder(Me, destination))
        End Sub

        Public Sub Display()
            Application.Explorers.Add(Me, OlFolderDisplayMode.olFolderDisplayNormal).Display()
        End Sub

    End Class

    Public Class Folder
        Inherits MAPIFolder

        Friend Sub New(ByVal session As _NameSpace, ByVal parent As Object, ByVal name As String, ByVal itemType As OlItemType)
            MyBase.New(session, parent, name, itemType)
        End Sub
    End Class

    Public Class Folders
        Implements IEnumerable

        Private ReadOnly pioParent As MAPIFolder
        Friend ReadOnly List As New List(Of MAPIFolder)

        Friend Sub New(ByVal parent As MAPIFolder)
            pioParent = parent
        End Sub

        Public ReadOnly Property Parent As Object
            Get
                Return pioParent
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>A subfolder by its position (from 1) or its name; an unknown name throws, as Outlook does.</summary>
        Default Public ReadOnly Property Item(ByVal index As Object) As MAPIFolder
            Get
                If TypeOf index Is String Then
                    Dim found = List.FirstOrDefault(Function(f) String.Equals(f.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New Global.System.Runtime.InteropServices.COMException("The attempted operation failed. An object could not be found.")
                    Return found
                End If
                Return List(CInt(index) - 1)
            End Get
        End Property

        ''' <summary>Adds a subfolder; its items are of the given default folder's type (the parent's by default).</summary>
        Public Function Add(ByVal name As String, Optional ByVal type As Object = Nothing) As MAPIFolder
            If List.Any(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase)) Then Throw New Global.System.Runtime.InteropServices.COMException("Cannot create the folder.")
            Dim itemType As OlItemType = pioParent.DefaultItemType
            If type IsNot Nothing Then itemType = [NameSpace].ItemTypeOf(CType(type, OlDefaultFolders))
            Dim created As New Folder(pioParent.Session, pioParent, name, itemType)
            List.Add(created)
            Return created
        End Function

        Public Sub Remove(ByVal index As Integer)
            List.RemoveAt(index - 1)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    Public Class _Items
        Implements IEnumerable

        Private ReadOnly pioFolder As MAPIFolder
        Private ReadOnly pioSource As List(Of OutlookItem)
        Private pioList As List(Of OutlookItem)

        Friend Sub New(ByVal folder As MAPIFolder, ByVal source As List(Of OutlookItem))
            pioFolder = folder
            pioSource = source
            ' This takes a snapshot of the folder's list when it is made, so items later added
            ' through another Items object never appear here. Outlook's Items, by contrast, has a
            ' Count that follows the folder.
            pioList = source.ToList()
        End Sub

        Public ReadOnly Property Parent As Object
            Get
                Return pioFolder
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return pioList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Object
            Get
                If TypeOf index Is String Then Return pioList.FirstOrDefault(Function(i) String.Equals(i.Subject, CStr(index), StringComparison.OrdinalIgnoreCase))
                Return pioList(CInt(index) - 1)
            End Get
        End Property

        ''' <summary>
        ''' The flag is stored but never read. Restrict and enumeration here don't expand recurring
        ''' appointments into their occurrences, as Outlook does when this is set and the items are
        ''' sorted by Start.
        ''' </summary>
        Public Property IncludeRecurrences As Boolean

        ''' <summary>Creates an item of the type (an OlItemType or a message class) in the folder.</summary>
        Public Function Add(Optional ByVal type As Object = Nothing) As Object
            Dim itemType As OlItemType = pioFolder.DefaultItemType
            If TypeOf type Is String Then
                itemType = _Application.ItemTypeOfClass(CStr(type))
            ElseIf type IsNot Nothing Then
                itemType = CType(type, OlItemType)
            End If
            Dim created As OutlookItem = _Application.NewItem(itemType)
            pioFolder.AddItem(created)
            pioList.Add(created)
            Return created
        End Function

        Public Sub Remove(ByVal index As Integer)
            Dim removed As OutlookItem = pioList(index - 1)
            pioFolder.RemoveItem(removed)
            pioList.Remove(removed)
        End Sub

        Public Function Restrict(ByVal filter As String) As Items
            Dim restricted As New Items(pioFolder, pioSource)
            restricted.pioList = pioList.Where(Function(i) Matches(i, filter)).ToList()
            Return restricted
        End Function

        ''' <summary>
        ''' Gives the first match only; there is no FindNext here to carry on from it, as there is
        ''' in Outlook.
        ''' </summary>
        Public Function Find(ByVal filter As String) As Object
            Return pioList.FirstOrDefault(Function(i) Matches(i, filter))
        End Function

        ''' <summary>Sorts by a field ("[Start]").</summary>
        Public Sub Sort(ByVal [property] As String, Optional ByVal descending As Object = Nothing)
            Dim name As String = [property].Trim("["c, "]"c)
            pioList = pioList.OrderBy(Function(i) i.FilterValue(name)).ToList()
            If descending IsNot Nothing AndAlso CBool(descending) Then pioList.Reverse()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            ' Enumerates a copy of the list, so removing items inside a For Each still visits each
            ' one, whereas deleting items while looping over Outlook's live Items skips some of
            ' them.
            Return pioList.ToList().GetEnumerator()
        End Function

        ''' <summary>Whether an item meets a filter: conditions joined by OR, each of conditions joined by AND.</summary>
        Friend Shared Function Matches(ByVal item As OutlookItem, ByVal filter As String) As Boolean
            ' An @SQL filter here takes one condition, with = or like, on a property stored
            ' through PropertyAccessor. Outlook also reads built-in properties by their schema
            ' names and accepts AND, OR and other operators; here those filters fail to match or
            ' throw.
            If filter.StartsWith("@SQL=", StringComparison.OrdinalIgnoreCase) Then
                Dim sql = Regex.Match(filter.Substring(5), "^\s*""(?<name>[^""]+)""\s*(?<op>=|like)\s*'(?<value>(?:[^']|'')*)'\s*$", RegexOptions.IgnoreCase)
                If Not sql.Success Then Throw New Global.System.Runtime.InteropServices.COMException("Cannot parse condition: " & filter)
                Dim value As Object = Nothing
                If Not item.PropertyAccessor.Values.TryGetValue(sql.Groups("name").Value, value) Then Return False
                Dim expected As String = sql.Groups("value").Value.Replace("''", "'")
                If sql.Groups("op").Value.ToLower() = "like" Then
                    Return Regex.IsMatch(CStr(value), "^" & Regex.Escape(expected).Replace("%", ".*") & "$", RegexOptions.IgnoreCase)
                End If
                Return String.Equals(CStr(value), expected, StringComparison.OrdinalIgnoreCase)
            End If
            ' Splitting on OR before AND ignores parentheses and quotes. For example, "(A OR B)
            ' AND C" splits into "(A" and "B) AND C", each condition loses its outer parentheses,
            ' and the filter is read as A OR (B AND C), whereas Outlook honours the grouping.
            Return Regex.Split(filter, "\s+OR\s+", RegexOptions.IgnoreCase).Any(
                Function(part) Regex.Split(part, "\s+AND\s+", RegexOptions.IgnoreCase).All(Function(condition) MatchesCondition(item, condition)))
        End Function

        Private Shared Function MatchesCondition(ByVal item As OutlookItem, ByVal condition As String) As Boolean
            Dim jet = Regex.Match(condition.Trim().Trim("("c, ")"c), "^\[(?<name>[^\]]+)\]\s*(?<op><>|>=|<=|=|>|<)\s*(?:'(?<value>(?:[^']|'')*)'|""(?<value>[^""]*)""|(?<value>\S+))$")
            If Not jet.Success Then Throw New Global.System.Runtime.InteropServices.COMException("Cannot parse condition: " & condition)
            Dim actual As Object = item.FilterValue(jet.Groups("name").Value)
            Dim expected As String = jet.Groups("value").Value.Replace("''", "'")
            Dim comparison As Integer
            If TypeOf actual Is Date Then
                Dim expectedDate As Date
                If Not Date.TryParse(expected, expectedDate) Then Return False
                comparison = DirectCast(actual, Date).CompareTo(expectedDate)
            Else
                ' Values that are not dates compare as text, ignoring case, so numbers order by
                ' their digits. [Size] > '9' is false for 10, because "10" sorts before "9",
                ' whereas Outlook compares numeric fields as numbers.
                comparison = String.Compare(Convert.ToString(actual), expected, StringComparison.OrdinalIgnoreCase)
            End If
            Select Case jet.Groups("op").Value
                Case "=" : Return comparison = 0
                Case "<>" : Return comparison <> 0
                Case ">" : Return comparison > 0
                Case "<" : Return comparison < 0
                Case ">=" : Return comparison >= 0
                Case Else : Return comparison <= 0
            End Select
        End Function
    End Class

    Public Class Items
        Inherits _Items

        Friend Sub New(ByVal folder As MAPIFolder, ByVal source As List(Of OutlookItem))
            MyBase.New(folder, source)
        End Sub
    End Class

    ''' <summary>A folder's view; the kinds below add what they show.</summary>
    Public Class View
        Friend Sub New(ByVal folder As MAPIFolder, ByVal name As String, ByVal type As OlViewType, ByVal saveOption As OlViewSaveOption)
            Me.Folder = folder
            Me.Name = name
            ViewType = type
            Me.SaveOption = saveOption
        End Sub

        Friend ReadOnly Folder As MAPIFolder
        Public Property Name As String
        Public ReadOnly Property ViewType As OlViewType
        Public ReadOnly Property SaveOption As OlViewSaveOption
        ''' <summary>
        ''' The XML starts empty and is not kept in step with SortFields, ViewFields or the other
        ''' settings, unlike Outlook, where a view's XML describes those settings.
        ''' </summary>
        Public Property XML As String = ""

        ''' <summary>Shows the view in its folder.</summary>
        Public Sub Apply()
            Folder.Views.Current = Me
        End Sub

        Public Sub Save()
        End Sub

        Public Sub Delete()
            Folder.Views.List.Remove(Me)
            If Folder.Views.Current Is Me Then Folder.Views.Current = Nothing
        End Sub

        ''' <summary>Resets a built-in view to Outlook's settings; the views here are the parts' own, which it leaves as they are.</summary>
        Public Sub Reset()
        End Sub
    End Class

    Public Class OrderFields
        Implements IEnumerable

        Friend ReadOnly List As New List(Of OrderField)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As OrderField
            Get
                Return List(CInt(index) - 1)
            End Get
        End Property

        Public Function Add(ByVal propertyName As String, Optional ByVal isDescending As Boolean = False) As OrderField
            Dim created As New OrderField With {.ViewXMLSchemaName = propertyName, .IsDescending = isDescending}
            List.Add(created)
            Return created
        End Function

        Public Sub RemoveAll()
            List.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    Public Class OrderField
        Public Property ViewXMLSchemaName As String
        Public Property IsDescending As Boolean
    End Class

    Public Class ViewFields
        Implements IEnumerable

        Friend ReadOnly List As New List(Of String)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function Add(ByVal propertyName As String) As Object
            List.Add(propertyName)
            Return propertyName
        End Function

        Public Sub Remove(ByVal index As Object)
            If TypeOf index Is String Then List.Remove(CStr(index)) Else List.RemoveAt(CInt(index) - 1)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    Public Class TableView
        Inherits View

        Friend Sub New(ByVal folder As MAPIFolder, ByVal name As String, ByVal saveOption As OlViewSaveOption)
            MyBase.New(folder, name, OlViewType.olTableView, saveOption)
        End Sub

        Public ReadOnly Property SortFields As New OrderFields()
        Public ReadOnly Property GroupByFields As New OrderFields()
        Public ReadOnly Property ViewFields As New ViewFields()
        Public Property ShowItemsInGroups As Boolean
        Public Property ShowReadingPane As Boolean
    End Class

    Public Class CalendarView
        Inherits View

        Friend Sub New(ByVal folder As MAPIFolder, ByVal name As String, ByVal saveOption As OlViewSaveOption)
            MyBase.New(folder, name, OlViewType.olCalendarView, saveOption)
        End Sub

        Public Property CalendarViewMode As OlCalendarViewMode = OlCalendarViewMode.olCalendarViewMonth
        Public Property DisplayedDate As Date = Date.Today
        Public Property SelectedStartTime As Date = Date.Today.AddHours(8)
        Public Property SelectedEndTime As Date = Date.Today.AddHours(8.5)

        ''' <summary>The days the view shows around its displayed date.</summary>
        Public ReadOnly Property DisplayedDates As Object
            Get
                ' Month mode gives 35 days starting from the Sunday of the displayed date's own
                ' week; for a Wednesday, the first day is that date minus 3 days. The 5-day-week
                ' mode gives 7 days from Sunday. Outlook's month view starts at the week holding
                ' the month's first day, and its work week shows only work days.
                Dim count As Integer = If(CalendarViewMode = OlCalendarViewMode.olCalendarViewDay, 1, If(CalendarViewMode = OlCalendarViewMode.olCalendarViewMonth, 35, 7))
                Dim first As Date = If(count = 1, DisplayedDate.Date, DisplayedDate.Date.AddDays(-CInt(DisplayedDate.DayOfWeek)))
                Return Enumerable.Range(0, count).Select(Function(d) first.AddDays(d)).ToArray()
            End Get
        End Property

        Public Sub GoToDate(ByVal value As Date)
            DisplayedDate = value
        End Sub
    End Class

    Public Class IconView
        Inherits View

        Friend Sub New(ByVal folder As MAPIFolder, ByVal name As String, ByVal saveOption As OlViewSaveOption)
            MyBase.New(folder, name, OlViewType.olIconView, saveOption)
        End Sub

        Public Property IconPlacement As OlIconViewPlacement
        Public ReadOnly Property SortFields As New OrderFields()
    End Class

    Public Class BusinessCardView
        Inherits View

        Friend Sub New(ByVal folder As MAPIFolder, ByVal name As String, ByVal saveOption As OlViewSaveOption)
            MyBase.New(folder, name, OlViewType.olBusinessCardView, saveOption)
        End Sub

        Public ReadOnly Property SortFields As New OrderFields()
    End Class

    Public Class PeopleView
        Inherits View

        Friend Sub New(ByVal folder As MAPIFolder, ByVal name As String, ByVal saveOption As OlViewSaveOption)
            MyBase.New(folder, name, OlViewType.olPeopleView, saveOption)
        End Sub

        Public ReadOnly Property SortFields As New OrderFields()
    End Class

    Public Class Views
        Implements IEnumerable

        Private ReadOnly pioFolder As MAPIFolder
        Friend ReadOnly List As New List(Of View)
        Private pioCurrent As View

        Friend Sub New(ByVal folder As MAPIFolder)
            pioFolder = folder
        End Sub

        Friend Property Current As View
            Get
                ' A new folder starts with no views, and the default view made here on the first
                ' read is never added to List, so Count stays 0. In Outlook, folders come with
                ' their standard views already listed.
                If pioCurrent Is Nothing Then pioCurrent = If(List.FirstOrDefault(), DefaultView())
                Return pioCurrent
            End Get
            Set(value As View)
                pioCurrent = value
            End Set
        End Property

        Private Function DefaultView() As View
            Select Case pioFolder.DefaultItemType
                Case OlItemType.olAppointmentItem : Return New CalendarView(pioFolder, "Calendar", OlViewSaveOption.olViewSaveOptionAllFoldersOfType)
                Case OlItemType.olNoteItem : Return New IconView(pioFolder, "Icon", OlViewSaveOption.olViewSaveOptionAllFoldersOfType)
                Case OlItemType.olContactItem : Return New PeopleView(pioFolder, "People", OlViewSaveOption.olViewSaveOptionAllFoldersOfType)
                Case Else : Return New TableView(pioFolder, "Compact", OlViewSaveOption.olViewSaveOptionAllFoldersOfType)
            End Select
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>A view by its position (from 1) or its name (Nothing when unknown).</summary>
        Default Public ReadOnly Property Item(ByVal index As Object) As View
            Get
                If TypeOf index Is String Then Return List.FirstOrDefault(Function(v) String.Equals(v.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                Return List(CInt(index) - 1)
            End Get
        End Property

        Public Function Add(ByVal name As String, ByVal viewType As OlViewType, Optional ByVal saveOption As OlViewSaveOption = OlViewSaveOption.olViewSaveOptionThisFolderEveryone) As View
            Dim created As View
            Select Case viewType
                Case OlViewType.olTableView : created = New TableView(pioFolder, name, saveOption)
                Case OlViewType.olCalendarView : created = New CalendarView(pioFolder, name, saveOption)
                Case OlViewType.olIconView : created = New IconView(pioFolder, name, saveOption)
                Case OlViewType.olBusinessCardView : created = New BusinessCardView(pioFolder, name, saveOption)
                Case OlViewType.olPeopleView : created = New PeopleView(pioFolder, name, saveOption)
                Case Else : created = New View(pioFolder, name, viewType, saveOption)
            End Select
            List.Add(created)
            Return created
        End Function

        Public Sub Remove(ByVal index As Object)
            Dim view As View = Item(index)
            If view IsNot Nothing Then view.Delete()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

End Namespace
