' Stand-in for Outlook's object model (Microsoft.Office.Interop.Outlook): the items (mail, appointment,
' contact, task, note, journal, post, distribution list, sharing) and what they carry, in memory.
Imports System.Xml.Linq

Namespace Global.Microsoft.Office.Interop.Outlook

    ''' <summary>What every Outlook item holds: its folder, its properties, its window.</summary>
    Public MustInherit Class OutlookItem
        Private Shared nextId As Integer = 1
        ''' <summary>
        ''' Each item gets an EntryID when it is constructed, taken from one shared counter and
        ''' written as 16 hex digits; in Outlook an item that was never saved has no EntryID, and
        ''' the store assigns one when the item is saved.
        ''' </summary>
        Private ReadOnly pioEntryId As String = (Threading.Interlocked.Increment(nextId)).ToString("X16")
        Friend Folder As MAPIFolder
        Private pioApplication As _Application
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private pioUserProperties As UserProperties
        Private pioPropertyAccessor As PropertyAccessor
        Private pioAttachments As Attachments
        Private pioRecipients As Recipients
        Private pioInspector As Inspector

        Protected Sub New()
            CreationTime = Date.Now
            Subject = ""
            Body = ""
            Categories = ""
        End Sub

        ''' <summary>The kind of item ("IPM.Note", …): set, or the kind's own.</summary>
        Public Property MessageClass As String
            Get
                Return If(CStr(GetValue("MessageClass")), DefaultMessageClass)
            End Get
            Set(value As String)
                Values("MessageClass") = value
            End Set
        End Property

        Friend MustOverride ReadOnly Property DefaultMessageClass As String

        Public ReadOnly Property EntryID As String
            Get
                Return pioEntryId
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return Folder
            End Get
        End Property

        ''' <summary>The application of the item's folder (that runs its session), else the one that created it.</summary>
        Public Property Application As _Application
            Get
                Return If(Folder Is Nothing, pioApplication, Folder.Application)
            End Get
            Friend Set(value As _Application)
                pioApplication = value
            End Set
        End Property

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return Application?.Session
            End Get
        End Property

        ''' <summary>A value of the item by name, Nothing when unset.</summary>
        Protected Function GetValue(ByVal name As String) As Object
            Dim value As Object = Nothing
            Values.TryGetValue(name, value)
            Return value
        End Function

        Public Property Subject As String
            Get
                Return CStr(GetValue("Subject"))
            End Get
            Set(value As String)
                Values("Subject") = value
            End Set
        End Property

        Public Property Body As String
            Get
                Return CStr(GetValue("Body"))
            End Get
            Set(value As String)
                Values("Body") = value
            End Set
        End Property

        Public Property Categories As String
            Get
                Return CStr(GetValue("Categories"))
            End Get
            Set(value As String)
                Values("Categories") = value
            End Set
        End Property

        Public Property Importance As OlImportance = OlImportance.olImportanceNormal
        Public Property CreationTime As Date
        Public Property UnRead As Boolean

        Public ReadOnly Property UserProperties As UserProperties
            Get
                If pioUserProperties Is Nothing Then pioUserProperties = New UserProperties(Me)
                Return pioUserProperties
            End Get
        End Property

        Public ReadOnly Property ItemProperties As UserProperties
            Get
                ' This gives only the custom fields from UserProperties, whereas Outlook's
                ' ItemProperties also lists the item's built-in properties, such as Subject.
                Return UserProperties
            End Get
        End Property

        Public ReadOnly Property PropertyAccessor As PropertyAccessor
            Get
                ' The accessor keeps its own dictionary and has no link to the item's Values, so
                ' setting a MAPI subject here does not change Subject; in Outlook both read and
                ' write the same underlying property.
                If pioPropertyAccessor Is Nothing Then pioPropertyAccessor = New PropertyAccessor()
                Return pioPropertyAccessor
            End Get
        End Property

        Public ReadOnly Property Attachments As Attachments
            Get
                If pioAttachments Is Nothing Then pioAttachments = New Attachments(Me)
                Return pioAttachments
            End Get
        End Property

        Public ReadOnly Property Recipients As Recipients
            Get
                If pioRecipients Is Nothing Then pioRecipients = New Recipients(Me)
                Return pioRecipients
            End Get
        End Property

        ''' <summary>Saves the item in its folder (Drafts for a new mail, the default folder of its type otherwise).</summary>
        Public Sub Save()
            If Folder Is Nothing AndAlso Application IsNot Nothing Then
                Application.Session.GetDefaultFolder(DefaultFolderType).AddItem(Me)
            End If
        End Sub

        Friend Overridable ReadOnly Property DefaultFolderType As OlDefaultFolders
            Get
                Return OlDefaultFolders.olFolderDrafts
            End Get
        End Property

        ''' <summary>Moves the item to Deleted Items; in Deleted Items, removes it for good.</summary>
        Public Sub Delete()
            If pioInspector IsNot Nothing Then pioInspector.Close(OlInspectorClose.olDiscard)
            If Folder Is Nothing Then Return
            Dim deleted As MAPIFolder = If(Application Is Nothing, Nothing, Application.Session.GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems))
            If deleted Is Nothing OrElse Folder.IsUnder(deleted) Then
                Folder.RemoveItem(Me)
            Else
                Move(deleted)
            End If
        End Sub

        Public Function Move(ByVal destination As MAPIFolder) As Object
            If Folder IsNot Nothing Then Folder.RemoveItem(Me)
            destination.AddItem(Me)
            Return Me
        End Function

        Public Function Copy() As Object
            ' Only the Values dictionary is copied. Auto-properties such as Importance, UnRead,
            ' CreationTime and FlagStatus start fresh, and user properties, attachments and
            ' recipients are not carried over, whereas Outlook's Copy duplicates the whole item.
            Dim copied As OutlookItem = _Application.NewItem(_Application.ItemTypeOfClass(MessageClass))
            copied.Application = Application
            For Each pair In Values
                copied.Values(pair.Key) = pair.Value
            Next
            If Folder IsNot Nothing Then Folder.AddItem(copied)
            Return copied
        End Function

        ''' <summary>The item's window, opened when asked for.</summary>
        Public ReadOnly Property GetInspector As Inspector
            Get
                If pioInspector Is Nothing OrElse pioInspector.IsClosed Then
                    pioInspector = New Inspector(Me)
                End If
                Return pioInspector
            End Get
        End Property

        Public Sub Display(Optional ByVal modal As Object = Nothing)
            GetInspector.Display(modal)
        End Sub

        Public Sub Close(ByVal saveMode As OlInspectorClose)
            If pioInspector IsNot Nothing Then pioInspector.Close(saveMode)
        End Sub

        ''' <summary>Writes the item to a file (a plain XML of its values), which CreateItemFromTemplate reads back.</summary>
        Public Sub SaveAs(ByVal path As String, Optional ByVal type As Object = Nothing)
            ' The type argument is ignored and the output is always this XML; Outlook writes the
            ' format that type names, such as .msg or .txt.
            Dim root As New XElement("OutlookItem", New XAttribute("Class", Me.GetType().Name))
            For Each pair In Values
                If pair.Value IsNot Nothing Then root.Add(New XElement("Value", New XAttribute("Name", pair.Key), New XAttribute("Type", pair.Value.GetType().FullName), Convert.ToString(pair.Value, Globalization.CultureInfo.InvariantCulture)))
            Next
            root.Save(path)
        End Sub

        ''' <summary>The item of a file: one written by SaveAs restores its values; any other file gives a mail named after it.</summary>
        Friend Shared Function FromFile(ByVal path As String) As OutlookItem
            If Not File.Exists(path) Then Throw New Global.System.Runtime.InteropServices.COMException("Cannot open file: " & path)
            Dim root As XElement = Nothing
            Try
                root = XElement.Load(path)
            Catch ex As Xml.XmlException
            End Try
            If root Is Nothing OrElse root.Name <> "OutlookItem" Then
                Return New MailItem With {.Subject = IO.Path.GetFileNameWithoutExtension(path)}
            End If
            Dim item As OutlookItem = DirectCast(Activator.CreateInstance(GetType(OutlookItem).Assembly.GetType(GetType(OutlookItem).Namespace & "." & root.@Class), True), OutlookItem)
            For Each value As XElement In root.Elements("Value")
                item.Values(value.@Name) = Convert.ChangeType(value.Value, Type.GetType(value.@Type), Globalization.CultureInfo.InvariantCulture)
            Next
            Return item
        End Function

        ''' <summary>A value by the name a filter gives ([Subject], [SenderName], …): a member of the item, else a user property.</summary>
        Friend Function FilterValue(ByVal name As String) As Object
            Dim member = Me.GetType().GetProperty(name, Global.System.Reflection.BindingFlags.Public Or Global.System.Reflection.BindingFlags.Instance Or Global.System.Reflection.BindingFlags.IgnoreCase)
            If member IsNot Nothing AndAlso member.GetIndexParameters().Length = 0 Then Return member.GetValue(Me, Nothing)
            Dim userProperty As UserProperty = UserProperties.Find(name)
            Return If(userProperty Is Nothing, Nothing, userProperty.Value)
        End Function

    End Class

    Public Class MailItem
        Inherits OutlookItem

        Friend Overrides ReadOnly Property DefaultMessageClass As String
            Get
                Return "IPM.Note"
            End Get
        End Property

        Public Property [To] As String
            Get
                Return CStr(GetValue("To"))
            End Get
            Set(value As String)
                Values("To") = value
            End Set
        End Property

        Public Property CC As String
            Get
                Return CStr(GetValue("CC"))
            End Get
            Set(value As String)
                Values("CC") = value
            End Set
        End Property

        Public Property BCC As String
            Get
                Return CStr(GetValue("BCC"))
            End Get
            Set(value As String)
                Values("BCC") = value
            End Set
        End Property

        ''' <summary>
        ''' SenderName can be set here, but it is read-only in Outlook, where the sender comes from
        ''' the sent message.
        ''' </summary>
        Public Property SenderName As String
            Get
                Return CStr(GetValue("SenderName"))
            End Get
            Set(value As String)
                Values("SenderName") = value
            End Set
        End Property

        Public Property HTMLBody As String
            Get
                Return CStr(GetValue("HTMLBody"))
            End Get
            Set(value As String)
                Values("HTMLBody") = value
            End Set
        End Property

        Public Property FlagStatus As OlFlagStatus
        Public Property ReadReceiptRequested As Boolean
        Public Property OriginatorDeliveryReportRequested As Boolean
        Public Property ConversationIndex As String = Guid.NewGuid().ToString("N")
        Public Property TaskStartDate As Date = New Date(4501, 1, 1)
        Public Property TaskDueDate As Date = New Date(4501, 1, 1)
        Public Property NoAging As Boolean
    End Class

    Public Class PostItem
        Inherits MailItem

        Friend Overrides ReadOnly Property DefaultMessageClass As String
            Get
                Return "IPM.Post"
            End Get
        End Property

    End Class

    Public Class SharingItem
        Inherits MailItem

        Friend Overrides ReadOnly Property DefaultMessageClass As String
            Get
                Return "IPM.Sharing"
            End Get
        End Property

    End Class

    Public Class AppointmentItem
        Inherits OutlookItem

        Friend Overrides ReadOnly Property DefaultMessageClass As String
            Get
                Return "IPM.Appointment"
            End Get
        End Property

        Friend Overrides ReadOnly Property DefaultFolderType As OlDefaultFolders
            Get
                Return OlDefaultFolders.olFolderCalendar
            End Get
        End Property

        Public Property Start As Date
            Get
                Dim value As Object = GetValue("Start")
                Return If(value Is Nothing, Date.Today, CDate(value))
            End Get
            Set(value As Date)
                Values("Start") = value
            End Set
        End Property

        Public Property [End] As Date
            Get
                Dim value As Object = GetValue("End")
                Return If(value Is Nothing, Start.AddMinutes(30), CDate(value))
            End Get
            Set(value As Date)
                Values("End") = value
            End Set
        End Property

        Public Property BusyStatus As OlBusyStatus = OlBusyStatus.olBusy
        Public Property ReminderSet As Boolean
        Public Property MeetingStatus As OlMeetingStatus
        Public Property RecurrenceState As OlRecurrenceState

    End Class

    Public Class ContactItem
        Inherits OutlookItem

        Friend Overrides ReadOnly Property DefaultMessageClass As String
            Get
                Return "IPM.Contact"
            End Get
        End Property

        Friend Overrides ReadOnly Property DefaultFolderType As OlDefaultFolders
            Get
                Return OlDefaultFolders.olFolderContacts
            End Get
        End Property

        Private Function Text(ByVal name As String) As String
            Return CStr(GetValue(name))
        End Function

        Public Property FirstName As String
            Get
                Return Text("FirstName")
            End Get
            Set(value As String)
                Values("FirstName") = value
            End Set
        End Property

        Public Property LastName As String
            Get
                Return Text("LastName")
            End Get
            Set(value As String)
                Values("LastName") = value
            End Set
        End Property

        ''' <summary>The full name: set, or first and last names.</summary>
        Public Property FullName As String
            Get
                If Values.ContainsKey("FullName") Then Return Text("FullName")
                Return Trim(FirstName & " " & LastName)
            End Get
            Set(value As String)
                Values("FullName") = value
            End Set
        End Property

        Public Property CompanyName As String
            Get
                Return Text("CompanyName")
            End Get
            Set(value As String)
                Values("CompanyName") = value
            End Set
        End Property

        Public Property Email1Address As String
            Get
                Return Text("Email1Address")
            End Get
            Set(value As String)
                Values("Email1Address") = value
            End Set
        End Property

        Public Property BusinessTelephoneNumber As String
            Get
                Return Text("BusinessTelephoneNumber")
            End Get
            Set(value As String)
                Values("BusinessTelephoneNumber") = value
            End Set
        End Property

        Public Property BusinessAddress As String
            Get
                Return Text("BusinessAddress")
            End Get
            Set(value As String)
                Values("BusinessAddress") = value
            End Set
        End Property

        Public Property HasPicture As Boolean
        Public Property BusinessCardLayoutXml As String = ""

        Public Property Title As String
            Get
                Return Text("Title")
            End Get
            Set(value As String)
                Values("Title") = value
            End Set
        End Property

        Public Property BusinessAddressStreet As String
            Get
                Return Text("BusinessAddressStreet")
            End Get
            Set(value As String)
                Values("BusinessAddressStreet") = value
            End Set
        End Property

        Public Property BusinessAddressCity As String
            Get
                Return Text("BusinessAddressCity")
            End Get
            Set(value As String)
                Values("BusinessAddressCity") = value
            End Set
        End Property

        Public Property BusinessAddressPostalCode As String
            Get
                Return Text("BusinessAddressPostalCode")
            End Get
            Set(value As String)
                Values("BusinessAddressPostalCode") = value
            End Set
        End Property

    End Class

    Public Class DistListItem
        Inherits OutlookItem

        ''' <summary>
        ''' Nothing in this stub adds members, so MemberCount stays 0 and GetMember always fails;
        ''' Outlook's DistListItem fills the list through AddMember and AddMembers.
        ''' </summary>
        Private ReadOnly pioMembers As New List(Of Recipient)

        Friend Overrides ReadOnly Property DefaultMessageClass As String
            Get
                Return "IPM.DistList"
            End Get
        End Property

        Friend Overrides ReadOnly Property DefaultFolderType As OlDefaultFolders
            Get
                Return OlDefaultFolders.olFolderContacts
            End Get
        End Property

        Public ReadOnly Property MemberCount As Integer
            Get
                Return pioMembers.Count
            End Get
        End Property

        Public Function GetMember(ByVal index As Integer) As Recipient
            Return pioMembers(index - 1)
        End Function

    End Class

    Public Class TaskItem
        Inherits _TaskItem
    End Class

    Public Class _TaskItem
        Inherits OutlookItem

        Friend Overrides ReadOnly Property DefaultMessageClass As String
            Get
                Return "IPM.Task"
            End Get
        End Property

        Friend Overrides ReadOnly Property DefaultFolderType As OlDefaultFolders
            Get
                Return OlDefaultFolders.olFolderTasks
            End Get
        End Property

        Public Property StartDate As Date = New Date(4501, 1, 1)
        Public Property DueDate As Date = New Date(4501, 1, 1)
        Public Property ReminderSet As Boolean

    End Class

    Public Class NoteItem
        Inherits _NoteItem
    End Class

    Public Class _NoteItem
        Inherits OutlookItem

        Friend Overrides ReadOnly Property DefaultMessageClass As String
            Get
                Return "IPM.StickyNote"
            End Get
        End Property

        Friend Overrides ReadOnly Property DefaultFolderType As OlDefaultFolders
            Get
                Return OlDefaultFolders.olFolderNotes
            End Get
        End Property

    End Class

    Public Class JournalItem
        Inherits OutlookItem

        Friend Overrides ReadOnly Property DefaultMessageClass As String
            Get
                Return "IPM.Activity"
            End Get
        End Property

        Friend Overrides ReadOnly Property DefaultFolderType As OlDefaultFolders
            Get
                Return OlDefaultFolders.olFolderJournal
            End Get
        End Property

        Public Property Type As String = "Phone call"
        Public Property Start As Date = Date.Now
        Public Property CompanyName As String
    End Class

    ''' <summary>The custom fields of an item.</summary>
    Public Class UserProperties
        Implements IEnumerable

        Private ReadOnly pioItem As OutlookItem
        Private ReadOnly pioList As New List(Of UserProperty)

        Friend Sub New(ByVal item As OutlookItem)
            pioItem = item
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pioList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As UserProperty
            Get
                If TypeOf index Is String Then Return Find(CStr(index))
                Return pioList(CInt(index) - 1)
            End Get
        End Property

        Public Function Add(ByVal name As String, ByVal type As OlUserPropertyType, Optional ByVal addToFolderFields As Object = Nothing, Optional ByVal displayFormat As Object = Nothing) As UserProperty
            Dim found As UserProperty = Find(name)
            If found IsNot Nothing Then Return found
            ' addToFolderFields and displayFormat are ignored, so the field is never defined on
            ' the folder as Outlook does when addToFolderFields is True; Find likewise ignores its
            ' custom argument.
            Dim created As New UserProperty(name, type) With {.Owner = pioList}
            pioList.Add(created)
            Return created
        End Function

        Public Function Find(ByVal name As String, Optional ByVal custom As Object = Nothing) As UserProperty
            Return pioList.FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub Remove(ByVal index As Integer)
            pioList.RemoveAt(index - 1)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pioList.ToList().GetEnumerator()
        End Function
    End Class

    Public Class UserProperty
        Friend Sub New(ByVal name As String, ByVal type As OlUserPropertyType)
            Me.Name = name
            Me.Type = type
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Type As OlUserPropertyType
        Public Property Value As Object
        ''' <summary>The item's properties that hold this one.</summary>
        Friend Owner As List(Of UserProperty)

        ''' <summary>Removes the property from its item.</summary>
        Public Sub Delete()
            Owner.Remove(Me)
        End Sub
    End Class

    ''' <summary>The item's MAPI properties by their schema name.</summary>
    Public Class PropertyAccessor
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub SetProperty(ByVal schemaName As String, ByVal value As Object)
            Values(schemaName) = value
        End Sub

        ''' <summary>The value; a property never set throws, as Outlook does.</summary>
        Public Function GetProperty(ByVal schemaName As String) As Object
            Dim value As Object = Nothing
            If Not Values.TryGetValue(schemaName, value) Then Throw New Global.System.Runtime.InteropServices.COMException("The property """ & schemaName & """ is unknown or cannot be found.")
            Return value
        End Function

    End Class

    Public Class Attachments
        Implements IEnumerable

        Private ReadOnly pioItem As OutlookItem
        Private ReadOnly pioList As New List(Of Attachment)

        Friend Sub New(ByVal item As OutlookItem)
            pioItem = item
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pioList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Attachment
            Get
                Return pioList(CInt(index) - 1)
            End Get
        End Property

        ''' <summary>Attaches a file (by its path) or an item.</summary>
        Public Function Add(ByVal source As Object, Optional ByVal type As Object = Nothing, Optional ByVal position As Object = Nothing, Optional ByVal displayName As Object = Nothing) As Attachment
            Dim created As Attachment
            If TypeOf source Is OutlookItem Then
                Dim attached As OutlookItem = DirectCast(source, OutlookItem)
                ' The attachment keeps a reference to the live item, so later changes to that item
                ' show through it; Outlook embeds a copy taken at the moment of attaching.
                created = New Attachment(attached.Subject & ".msg", OlAttachmentType.olEmbeddeditem, attached)
            Else
                ' Only the file name is kept and the path is never opened, so a missing file still
                ' attaches, where Outlook fails. The type, position and displayName arguments are
                ' ignored.
                created = New Attachment(IO.Path.GetFileName(CStr(source)), OlAttachmentType.olByValue, Nothing)
            End If
            created.Parent = pioItem
            pioList.Add(created)
            Return created
        End Function

        Public Sub Remove(ByVal index As Integer)
            pioList.RemoveAt(index - 1)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pioList.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Attachment
        Friend ReadOnly AttachedItem As OutlookItem

        Friend Sub New(ByVal fileName As String, ByVal type As OlAttachmentType, ByVal item As OutlookItem)
            Me.FileName = fileName
            Me.DisplayName = fileName
            Me.Type = type
            AttachedItem = item
        End Sub

        Public ReadOnly Property FileName As String
        Public Property DisplayName As String
        ''' <summary>The item the file is attached to.</summary>
        Public Property Parent As Object
        Public ReadOnly Property Type As OlAttachmentType

        Public Sub SaveAsFile(ByVal path As String)
            ' A file attachment keeps no content here, so saving it writes an empty file; Outlook
            ' writes the bytes that were attached.
            If AttachedItem IsNot Nothing Then AttachedItem.SaveAs(path) Else File.WriteAllText(path, "")
        End Sub
    End Class

    Public Class Recipients
        Implements IEnumerable

        Private ReadOnly pioItem As OutlookItem
        Private ReadOnly pioList As New List(Of Recipient)

        Friend Sub New(ByVal item As OutlookItem)
            pioItem = item
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pioList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Recipient
            Get
                Return pioList(CInt(index) - 1)
            End Get
        End Property

        Public Function Add(ByVal name As String) As Recipient
            Dim created As New Recipient With {.Name = name, .Address = name}
            pioList.Add(created)
            Return created
        End Function

        ''' <summary>
        ''' Resolves each recipient as Outlook does: an SMTP address always, a name when a contact of that
        ''' name is in the mailbox (the recipient takes its address); True when every recipient is resolved.
        ''' </summary>
        Public Function ResolveAll() As Boolean
            Dim contacts As New List(Of ContactItem)
            If pioItem.Session IsNot Nothing Then contacts.AddRange(pioItem.Session.DefaultStore.AllFolders().SelectMany(Function(f) f.ItemList).OfType(Of ContactItem)())
            Dim all As Boolean = True
            For Each recipient As Recipient In pioList
                If recipient.Address.Contains("@") Then Continue For
                Dim contact As ContactItem = contacts.FirstOrDefault(Function(c) String.Equals(c.FullName, recipient.Name, StringComparison.OrdinalIgnoreCase))
                If contact Is Nothing Then
                    all = False
                Else
                    recipient.Address = contact.Email1Address
                End If
            Next
            Return all
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pioList.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Recipient
        Public Property Name As String
        Public Property Address As String
        Public Property Type As Integer = OlMeetingRecipientType.olRequired
    End Class

End Namespace
