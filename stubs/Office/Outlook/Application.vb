' Stand-in for Outlook's object model (Microsoft.Office.Interop.Outlook), Outlook 2013 and 2016: Outlook
' can't run here. An application starts the stand-in Outlook process (OUTLOOK, stubs/Office/Process) for
' its version and ends it on Quit; its session holds one mailbox in memory (the default store, its
' default folders, categories and rules), shared by the instances of a version as Outlook's profile is.
' Running instances are kept in Application.RunningInstances, as Windows' running object table.
Imports System.Runtime.InteropServices

Namespace Global.Microsoft.Office.Interop.Outlook

    Public Class _Application
        Private Shared ReadOnly pioMailboxes As New Dictionary(Of String, [NameSpace])
        Private ReadOnly pioVersion As String
        Private ReadOnly pioSession As [NameSpace]
        Private ReadOnly pioExplorers As Explorers
        Private ReadOnly pioInspectors As New Inspectors()
        Private pioProcess As Process

        Protected Sub New(ByVal version As String)
            pioVersion = version
            SyncLock pioMailboxes
                If Not pioMailboxes.ContainsKey(version) Then pioMailboxes(version) = New [NameSpace]()
                pioSession = pioMailboxes(version)
            End SyncLock
            pioSession.Attach(Me)
            pioExplorers = New Explorers(Me)
            pioProcess = Microsoft.Office.StandIn.OfficeProcess.Start("OUTLOOK", "Outlook", version)
            SyncLock Application.RunningInstances
                Application.RunningInstances.Add(Me)
            End SyncLock
        End Sub

        Public ReadOnly Property Version As String
            Get
                ' Only the major version varies in this stub, and the rest of the build number is
                ' fixed. Outlook reports the build that is actually installed.
                Return pioVersion & ".0.4420"
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return "Outlook"
            End Get
        End Property

        ''' <summary>The profile Outlook runs with: the default profile its first run wrote (HKCU, this version's Outlook key), Nothing when it has none.</summary>
        Friend ReadOnly Property DefaultProfile As String
            Get
                Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\" & pioVersion & "\Outlook")
                    Return If(key Is Nothing, Nothing, CStr(key.GetValue("DefaultProfile")))
                End Using
            End Get
        End Property

        Public ReadOnly Property Session As [NameSpace]
            Get
                Connected()
                Return pioSession
            End Get
        End Property

        Public Function GetNamespace(ByVal type As String) As [NameSpace]
            Connected()
            Return pioSession
        End Function

        Public ReadOnly Property Explorers As Explorers
            Get
                Connected()
                Return pioExplorers
            End Get
        End Property

        Public ReadOnly Property Inspectors As Inspectors
            Get
                Connected()
                Return pioInspectors
            End Get
        End Property

        ''' <summary>The window in front, Nothing when no explorer is open.</summary>
        Public Function ActiveExplorer() As Explorer
            Connected()
            Return pioExplorers.List.LastOrDefault()
        End Function

        Public Function ActiveInspector() As Inspector
            Connected()
            Return pioInspectors.List.LastOrDefault()
        End Function

        Public Function CreateItem(ByVal type As OlItemType) As Object
            Connected()
            Dim created As OutlookItem = NewItem(type)
            created.Application = Me
            Return created
        End Function

        ''' <summary>An item from a file (one written by SaveAs, or any file: a mail named after it), saved in the folder when one is given.</summary>
        Public Function CreateItemFromTemplate(ByVal templatePath As String, Optional ByVal inFolder As Object = Nothing) As Object
            Dim created As OutlookItem = OutlookItem.FromFile(templatePath)
            created.Application = Me
            If inFolder IsNot Nothing Then DirectCast(inFolder, MAPIFolder).AddItem(created)
            Return created
        End Function

        ''' <summary>Closes the windows and ends the Outlook process.</summary>
        Public Sub Quit()
            For Each inspector As Inspector In pioInspectors.List.ToList()
                inspector.Close(OlInspectorClose.olDiscard)
            Next
            pioExplorers.List.Clear()
            SyncLock Application.RunningInstances
                Application.RunningInstances.Remove(Me)
            End SyncLock
            If pioProcess IsNot Nothing Then
                Dim id As Integer = pioProcess.Id
                Try
                    pioProcess.Kill()
                Catch ex As InvalidOperationException
                End Try
                pioProcess = Nothing
                ' Returns once the process is gone from the system's list (not its own child, it is reaped by the system).
                Dim deadline As Date = Date.Now.AddSeconds(10)
                While Date.Now < deadline
                    Try
                        Process.GetProcessById(id).Dispose()
                    Catch ex As ArgumentException
                        Exit While
                    End Try
                    Threading.Thread.Sleep(100)
                End While
            End If
        End Sub

        ''' <summary>An application that has quit answers no more calls, as a COM server that has ended.</summary>
        Private Sub Connected()
            If pioProcess Is Nothing Then Throw New COMException("The RPC server is unavailable.", &H800706BA)
        End Sub

        Friend Shared Function NewItem(ByVal type As OlItemType) As OutlookItem
            Select Case type
                Case OlItemType.olAppointmentItem : Return New AppointmentItem()
                Case OlItemType.olContactItem : Return New ContactItem()
                Case OlItemType.olTaskItem : Return New TaskItem()
                Case OlItemType.olJournalItem : Return New JournalItem()
                Case OlItemType.olNoteItem : Return New NoteItem()
                Case OlItemType.olPostItem : Return New PostItem()
                Case OlItemType.olDistributionListItem : Return New DistListItem()
                Case Else : Return New MailItem()
            End Select
        End Function

        Friend Shared Function ItemTypeOfClass(ByVal messageClass As String) As OlItemType
            For Each type As OlItemType In [Enum].GetValues(GetType(OlItemType))
                If messageClass.StartsWith(NewItem(type).MessageClass, StringComparison.OrdinalIgnoreCase) Then Return type
            Next
            Return OlItemType.olMailItem
        End Function
    End Class

    Public Class Application
        Inherits _Application

        ''' <summary>The Outlook applications running (the running object table's Outlook entries).</summary>
        Public Shared ReadOnly RunningInstances As New List(Of _Application)

        ''' <summary>The Outlook this machine has installed: OFFICE_VERSION, 16.0 by default.</summary>
        Public Sub New()
            MyBase.New(If(Environment.GetEnvironmentVariable("OFFICE_VERSION"), "16.0"))
        End Sub

        Protected Sub New(ByVal version As String)
            MyBase.New(version)
        End Sub
    End Class

    <ProgId("Outlook.Application")>
    Public Class ApplicationClass
        Inherits Application

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(ByVal version As String)
            MyBase.New(version)
        End Sub
    End Class

    ''' <summary>Outlook 2013.</summary>
    <ProgId("Outlook.Application.15")>
    Public Class ApplicationClass15
        Inherits ApplicationClass

        Public Sub New()
            MyBase.New("15.0")
        End Sub
    End Class

    ''' <summary>Outlook 2016.</summary>
    <ProgId("Outlook.Application.16")>
    Public Class ApplicationClass16
        Inherits ApplicationClass

        Public Sub New()
            MyBase.New("16.0")
        End Sub
    End Class

    ''' <summary>The MAPI session: the profile's mailbox.</summary>
    Public Class _NameSpace
        Private pioApplication As _Application
        Private pioStore As Store
        Private ReadOnly pioAccounts As New Accounts()
        Private ReadOnly pioStores As New Stores()

        ''' <summary>The navigation pane the session's explorers share.</summary>
        Friend ReadOnly NavigationPane As New NavigationPane()

        Friend Sub Attach(ByVal application As _Application)
            pioApplication = application
            If pioStore Is Nothing Then
                pioStore = New Store(Me)
                pioStores.List.Add(pioStore)
                pioAccounts.List.Add(New Account(pioStore))
            End If
        End Sub

        Public ReadOnly Property Application As _Application
            Get
                Return pioApplication
            End Get
        End Property

        ''' <summary>The profile Outlook runs with (the registry's DefaultProfile).</summary>
        Public ReadOnly Property CurrentProfileName As String
            Get
                Return pioApplication.DefaultProfile
            End Get
        End Property

        ''' <summary>
        ''' This property can be set in this stub and defaults to olNoExchange. In Outlook it is
        ''' read-only and reflects how the profile connects to Exchange.
        ''' </summary>
        Public Property ExchangeConnectionMode As OlExchangeConnectionMode = OlExchangeConnectionMode.olNoExchange

        Public ReadOnly Property DefaultStore As Store
            Get
                Return pioStore
            End Get
        End Property

        Public ReadOnly Property Stores As Stores
            Get
                Return pioStores
            End Get
        End Property

        Public ReadOnly Property Accounts As Accounts
            Get
                Return pioAccounts
            End Get
        End Property

        Public ReadOnly Property Folders As Folders
            Get
                Return pioStore.GetRootFolder().Folders
            End Get
        End Property

        Public ReadOnly Property Categories As Categories
            Get
                Return pioStore.Categories
            End Get
        End Property

        Public Function GetDefaultFolder(ByVal folderType As OlDefaultFolders) As MAPIFolder
            Return pioStore.GetDefaultFolder(folderType)
        End Function

        ''' <summary>An item of the mailbox by its id; an unknown id throws, as Outlook does.</summary>
        Public Function GetItemFromID(ByVal entryIdItem As String, Optional ByVal entryIdStore As Object = Nothing) As Object
            ' This stub ignores the store id and searches only the default store's folders.
            ' Outlook uses the store id to look for the item in that store.
            Dim found = pioStore.AllFolders().SelectMany(Function(f) f.ItemList).FirstOrDefault(Function(i) i.EntryID = entryIdItem)
            If found Is Nothing Then Throw New COMException("The operation failed. An object could not be found.")
            Return found
        End Function

        Public Function GetFolderFromID(ByVal entryIdFolder As String, Optional ByVal entryIdStore As Object = Nothing) As MAPIFolder
            Dim found = pioStore.AllFolders().FirstOrDefault(Function(f) f.EntryID = entryIdFolder)
            If found Is Nothing Then Throw New COMException("The operation failed. An object could not be found.")
            Return found
        End Function

        ''' <summary>
        ''' Logoff does nothing in this stub, so the session stays usable. In Outlook it logs off
        ''' from the MAPI session.
        ''' </summary>
        Public Sub Logoff()
        End Sub

        ''' <summary>Closes the store whose root folder this is: it leaves the session's stores.</summary>
        Public Sub RemoveStore(ByVal folder As MAPIFolder)
            pioStores.List.RemoveAll(Function(s) s.GetRootFolder() Is folder)
        End Sub

    End Class

    Public Class [NameSpace]
        Inherits _NameSpace

        ''' <summary>Whether a default folder holds items of a type.</summary>
        Friend Shared Function ItemTypeOf(ByVal folderType As OlDefaultFolders) As OlItemType
            Select Case folderType
                Case OlDefaultFolders.olFolderCalendar : Return OlItemType.olAppointmentItem
                Case OlDefaultFolders.olFolderContacts : Return OlItemType.olContactItem
                Case OlDefaultFolders.olFolderTasks : Return OlItemType.olTaskItem
                Case OlDefaultFolders.olFolderJournal : Return OlItemType.olJournalItem
                Case OlDefaultFolders.olFolderNotes : Return OlItemType.olNoteItem
                Case Else : Return OlItemType.olMailItem
            End Select
        End Function
    End Class

    ''' <summary>The mailbox: its root folder with the default folders, its categories and rules.</summary>
    Public Class _Store
        Private ReadOnly pioRoot As MAPIFolder
        Private ReadOnly pioDefaultFolders As New Dictionary(Of OlDefaultFolders, MAPIFolder)
        Private ReadOnly pioCategories As New Categories()
        Private ReadOnly pioRules As New Rules()
        Private ReadOnly pioSearchFolders As MAPIFolder

        Friend Sub New(ByVal session As _NameSpace)
            pioRoot = New Folder(session, Me, "Outlook", OlItemType.olMailItem)
            For Each pair In {
                    (OlDefaultFolders.olFolderInbox, "Inbox"), (OlDefaultFolders.olFolderDrafts, "Drafts"),
                    (OlDefaultFolders.olFolderSentMail, "Sent Items"), (OlDefaultFolders.olFolderDeletedItems, "Deleted Items"),
                    (OlDefaultFolders.olFolderOutbox, "Outbox"), (OlDefaultFolders.olFolderJunk, "Junk E-mail"),
                    (OlDefaultFolders.olFolderCalendar, "Calendar"), (OlDefaultFolders.olFolderContacts, "Contacts"),
                    (OlDefaultFolders.olFolderTasks, "Tasks"), (OlDefaultFolders.olFolderNotes, "Notes"),
                    (OlDefaultFolders.olFolderJournal, "Journal")}
                Dim created As New Folder(session, pioRoot, pair.Item2, [NameSpace].ItemTypeOf(pair.Item1))
                pioRoot.Folders.List.Add(created)
                pioDefaultFolders(pair.Item1) = created
            Next
            pioSearchFolders = New Folder(session, pioRoot, "Search Folders", OlItemType.olMailItem)
        End Sub

        Public ReadOnly Property DisplayName As String
            Get
                Return pioRoot.Name
            End Get
        End Property

        Public ReadOnly Property StoreID As String
            Get
                Return "0000000038A1BB1005E5101AA1BB08002B2A56C2"
            End Get
        End Property

        Public ReadOnly Property FilePath As String
            Get
                Return ""
            End Get
        End Property

        Public ReadOnly Property Categories As Categories
            Get
                Return pioCategories
            End Get
        End Property

        Public Function GetRootFolder() As MAPIFolder
            Return pioRoot
        End Function

        Public Function GetDefaultFolder(ByVal folderType As OlDefaultFolders) As MAPIFolder
            Dim found As MAPIFolder = Nothing
            ' Only the eleven folder types created in the constructor exist in this stub, and any
            ' other OlDefaultFolders value throws here. Outlook also provides other default
            ' folders, such as RSS Feeds or Sync Issues.
            If Not pioDefaultFolders.TryGetValue(folderType, found) Then Throw New COMException("The default folder does not exist.")
            Return found
        End Function

        Public Function GetRules() As Rules
            Return pioRules
        End Function

        Public Function GetSearchFolders() As Folders
            Return pioSearchFolders.Folders
        End Function

        Friend Iterator Function AllFolders() As IEnumerable(Of MAPIFolder)
            Dim pending As New Stack(Of MAPIFolder)
            pending.Push(pioRoot)
            While pending.Count > 0
                Dim current As MAPIFolder = pending.Pop()
                Yield current
                For Each child In current.Folders.List
                    pending.Push(child)
                Next
            End While
        End Function
    End Class

    Public Class Store
        Inherits _Store

        Friend Sub New(ByVal session As _NameSpace)
            MyBase.New(session)
        End Sub
    End Class

    Public Class Stores
        Implements IEnumerable

        Friend ReadOnly List As New List(Of Store)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Store
            Get
                Return List(CInt(index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Account
        Friend Sub New(ByVal store As Store)
            DeliveryStore = store
        End Sub

        Public ReadOnly Property DeliveryStore As Store
        ''' <summary>
        ''' AccountType and DisplayName can be set in this stub and default to POP3 and "Outlook".
        ''' In Outlook they are read-only and come from the account's settings.
        ''' </summary>
        Public Property AccountType As OlAccountType = OlAccountType.olPop3
        Public Property DisplayName As String = "Outlook"
    End Class

    Public Class Accounts
        Implements IEnumerable

        Friend ReadOnly List As New List(Of Account)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Account
            Get
                Return List(CInt(index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Category
        Public Property Name As String

    End Class

    Public Class Categories
        Implements IEnumerable

        Friend ReadOnly List As New List(Of Category)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>A category by its position (from 1) or its name (Nothing when unknown).</summary>
        Default Public ReadOnly Property Item(ByVal index As Object) As Category
            Get
                If index Is Nothing OrElse TypeOf index Is String Then Return List.FirstOrDefault(Function(c) String.Equals(c.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                Return List(CInt(index) - 1)
            End Get
        End Property

        ''' <summary>
        ''' This stub ignores the color and shortcut key, so a category holds only its name. Outlook
        ''' applies both to the new category.
        ''' </summary>
        Public Function Add(ByVal name As String, Optional ByVal color As Object = Nothing, Optional ByVal shortcutKey As Object = Nothing) As Category
            Dim created As New Category With {.Name = name}
            List.Add(created)
            Return created
        End Function

        Public Sub Remove(ByVal index As Object)
            Dim found As Category = Item(index)
            If found IsNot Nothing Then List.Remove(found)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>A window showing a folder; its ribbon's commands act on it.</summary>
    Public Class _Explorer
        Implements Microsoft.Office.Core.ICommandBarsOwner

        Private ReadOnly pioApplication As _Application
        ''' <summary>The toggle commands pressed (conversations, arrangement).</summary>
        Private ReadOnly pioPressed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private pioFolder As MAPIFolder
        Private ReadOnly pioPanes As New HashSet(Of OlPane) From {OlPane.olNavigationPane, OlPane.olPreview}
        Private pioCommandBars As Microsoft.Office.Core.CommandBars

        Friend Sub New(ByVal application As _Application, ByVal folder As MAPIFolder)
            pioApplication = application
            pioFolder = folder
        End Sub

        Public ReadOnly Property Application As _Application
            Get
                Return pioApplication
            End Get
        End Property

        Public Property CurrentFolder As MAPIFolder
            Get
                Return pioFolder
            End Get
            Set(value As MAPIFolder)
                pioFolder = value
            End Set
        End Property

        Public ReadOnly Property CurrentView As Object
            Get
                Return pioFolder?.CurrentView
            End Get
        End Property

        Public ReadOnly Property Caption As String
            Get
                Return If(pioFolder Is Nothing, "", pioFolder.Name & " - Outlook")
            End Get
        End Property

        Public Property WindowState As OlWindowState = OlWindowState.olNormalWindow
        Public Property Visible As Boolean

        ''' <summary>The ribbon's commands.</summary>
        Public ReadOnly Property CommandBars As Microsoft.Office.Core.CommandBars
            Get
                If pioCommandBars Is Nothing Then pioCommandBars = New Microsoft.Office.Core.CommandBars(Me)
                Return pioCommandBars
            End Get
        End Property

        ''' <summary>The calendar views' commands and the calendar mode each shows.</summary>
        Private Shared ReadOnly CalendarModes As New Dictionary(Of String, OlCalendarViewMode)(StringComparer.OrdinalIgnoreCase) From {
            {"DailyView", OlCalendarViewMode.olCalendarViewDay}, {"WorkWeek", OlCalendarViewMode.olCalendarView5DayWeek},
            {"WeeklyView", OlCalendarViewMode.olCalendarViewWeek}, {"MonthlyView", OlCalendarViewMode.olCalendarViewMonth}}

        ''' <summary>Runs a ribbon command: a calendar view, a module, a new appointment, or a toggle (one arrangement at a time).</summary>
        Private Sub ExecuteMso(ByVal idMso As String) Implements Microsoft.Office.Core.ICommandBarsOwner.ExecuteMso
            Dim calendar As CalendarView = TryCast(CurrentView, CalendarView)
            If CalendarModes.ContainsKey(idMso) AndAlso calendar IsNot Nothing Then
                calendar.CalendarViewMode = CalendarModes(idMso)
            ElseIf String.Equals(idMso, "GoToMail", StringComparison.OrdinalIgnoreCase) Then
                SelectFolder(pioApplication.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox))
            ElseIf String.Equals(idMso, "GotoTasks", StringComparison.OrdinalIgnoreCase) Then
                SelectFolder(pioApplication.Session.GetDefaultFolder(OlDefaultFolders.olFolderTasks))
            ElseIf String.Equals(idMso, "NewAppointment", StringComparison.OrdinalIgnoreCase) Then
                DirectCast(pioApplication.CreateItem(OlItemType.olAppointmentItem), AppointmentItem).Display()
            ElseIf idMso.StartsWith("ArrangeBy", StringComparison.OrdinalIgnoreCase) Then
                pioPressed.RemoveWhere(Function(id) id.StartsWith("ArrangeBy", StringComparison.OrdinalIgnoreCase))
                pioPressed.Add(idMso)
            ElseIf Not pioPressed.Remove(idMso) Then
                pioPressed.Add(idMso)
            End If
        End Sub

        Private Function GetPressedMso(ByVal idMso As String) As Boolean Implements Microsoft.Office.Core.ICommandBarsOwner.GetPressedMso
            If CalendarModes.ContainsKey(idMso) Then
                Dim calendar As CalendarView = TryCast(CurrentView, CalendarView)
                Return calendar IsNot Nothing AndAlso calendar.CalendarViewMode = CalendarModes(idMso)
            End If
            Return pioPressed.Contains(idMso)
        End Function

        ''' <summary>The calendar groups' menu is enabled in a calendar folder, the conversation commands in a mail folder.</summary>
        Private Function GetEnabledMso(ByVal idMso As String) As Boolean Implements Microsoft.Office.Core.ICommandBarsOwner.GetEnabledMso
            If pioFolder Is Nothing Then Return False
            If String.Equals(idMso, "MenuGroupCalendars", StringComparison.OrdinalIgnoreCase) Then Return pioFolder.DefaultItemType = OlItemType.olAppointmentItem
            Return pioFolder.DefaultItemType = OlItemType.olMailItem
        End Function

        Private Sub ExecuteControl(ByVal control As Microsoft.Office.Core.CommandBarControl) Implements Microsoft.Office.Core.ICommandBarsOwner.ExecuteControl
            ExecuteMso(control.Caption)
        End Sub

        Public ReadOnly Property Selection As Selection
            Get
                ' This stub returns a new, empty Selection on each read, so its Count is 0
                ' whatever the explorer shows. Outlook returns the items selected in the explorer.
                Return New Selection()
            End Get
        End Property

        Public Sub Display()
            Visible = True
        End Sub

        Public Sub Activate()
            pioApplication.Explorers.List.Remove(DirectCast(Me, Explorer))
            pioApplication.Explorers.List.Add(DirectCast(Me, Explorer))
        End Sub

        Public Sub Close()
            pioApplication.Explorers.List.Remove(DirectCast(Me, Explorer))
        End Sub

        Public Sub SelectFolder(ByVal folder As MAPIFolder)
            pioFolder = folder
        End Sub

        Public Function IsFolderSelected(ByVal folder As MAPIFolder) As Boolean
            Return folder Is pioFolder
        End Function

        Public Function IsPaneVisible(ByVal pane As OlPane) As Boolean
            Return pioPanes.Contains(pane)
        End Function

        Public Sub ShowPane(ByVal pane As OlPane, ByVal visible As Boolean)
            If visible Then pioPanes.Add(pane) Else pioPanes.Remove(pane)
        End Sub

        Public ReadOnly Property NavigationPane As NavigationPane
            Get
                Return pioApplication.Session.NavigationPane
            End Get
        End Property

        ''' <summary>Clears the search box: the stand-in's explorer holds no search (the parts read the box through Windows), so there is none to clear.</summary>
        Public Sub ClearSearch()
        End Sub
    End Class

    Public Class Explorer
        Inherits _Explorer

        Friend Sub New(ByVal application As _Application, ByVal folder As MAPIFolder)
            MyBase.New(application, folder)
        End Sub
    End Class

    Public Class Selection
        Implements IEnumerable

        Friend ReadOnly List As New List(Of Object)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Object
            Get
                Return List(CInt(index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

    Public Class Explorers
        Implements IEnumerable

        Private ReadOnly pioApplication As _Application
        Friend ReadOnly List As New List(Of Explorer)

        Friend Sub New(ByVal application As _Application)
            pioApplication = application
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Explorer
            Get
                Return List(CInt(index) - 1)
            End Get
        End Property

        ''' <summary>
        ''' This stub ignores the display mode, and the new explorer always shows the folder
        ''' normally. Outlook opens the window in the requested mode.
        ''' </summary>
        Public Function Add(ByVal folder As Object, Optional ByVal displayMode As OlFolderDisplayMode = OlFolderDisplayMode.olFolderDisplayNormal) As Explorer
            Dim created As New Explorer(pioApplication, DirectCast(folder, MAPIFolder))
            List.Add(created)
            Return created
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>An item's window.</summary>
    Public Class _Inspector
        Private ReadOnly pioItem As OutlookItem
        Private pioClosed As Boolean = True

        Friend Sub New(ByVal item As OutlookItem)
            pioItem = item
        End Sub

        Public ReadOnly Property CurrentItem As Object
            Get
                Return pioItem
            End Get
        End Property

        Public ReadOnly Property Caption As String
            Get
                Return pioItem.Subject & " - " & pioItem.GetType().Name
            End Get
        End Property

        Public Property WindowState As OlWindowState = OlWindowState.olNormalWindow
        Public Property Visible As Boolean

        Private pioWordEditor As Object

        ''' <summary>
        ''' The body's editor: Outlook edits an item's body with Word, so this is a Word document
        ''' (stubs/Office/Word, found by its ProgID) holding the body, opened by the Word of this Outlook's
        ''' version on first use and closed with the window.
        ''' </summary>
        Public ReadOnly Property WordEditor As Object
            Get
                If pioWordEditor Is Nothing Then
                    Dim word As Object = Microsoft.VisualBasic.Interaction.CreateObject("Word.Application." & pioItem.Application.Version.Split("."c)(0))
                    pioWordEditor = word.Documents.Add()
                    pioWordEditor.Content.Text = pioItem.Body
                End If
                Return pioWordEditor
            End Get
        End Property

        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return pioClosed
            End Get
        End Property

        Friend Sub Display(ByVal modal As Object)
            Visible = True
            If pioClosed AndAlso pioItem.Application IsNot Nothing Then pioItem.Application.Inspectors.List.Add(DirectCast(Me, Inspector))
            pioClosed = False
        End Sub

        Public Sub Display()
            Display(Nothing)
        End Sub

        Public Sub Activate()
            Display(Nothing)
        End Sub

        ''' <summary>Closes the window, saving the item when asked.</summary>
        Public Sub Close(ByVal saveMode As OlInspectorClose)
            If saveMode = OlInspectorClose.olSave Then pioItem.Save()
            If pioItem.Application IsNot Nothing Then pioItem.Application.Inspectors.List.Remove(DirectCast(Me, Inspector))
            pioClosed = True
            Visible = False
            If pioWordEditor IsNot Nothing Then
                pioWordEditor.Application.Quit()
                pioWordEditor = Nothing
            End If
        End Sub
    End Class

    Public Class Inspector
        Inherits _Inspector

        Friend Sub New(ByVal item As OutlookItem)
            MyBase.New(item)
        End Sub
    End Class

    Public Class Inspectors
        Implements IEnumerable

        Friend ReadOnly List As New List(Of Inspector)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Inspector
            Get
                Return List(CInt(index) - 1)
            End Get
        End Property

        ''' <summary>Opens an item's window.</summary>
        Public Function Add(ByVal item As Object) As Inspector
            Dim opened As Inspector = DirectCast(item, OutlookItem).GetInspector
            opened.Display()
            Return opened
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

End Namespace
