' Stand-in for Outlook's object model (Microsoft.Office.Interop.Outlook): the mailbox's rules and the
' navigation pane's groups, in memory.
Namespace Global.Microsoft.Office.Interop.Outlook

    Public Enum OlNavigationModuleType
        olModuleMail = 0
        olModuleCalendar = 1
        olModuleContacts = 2
        olModuleTasks = 3
        olModuleJournal = 4
        olModuleNotes = 5
    End Enum

    Public Class Rules
        Implements IEnumerable

        Friend ReadOnly List As New List(Of Rule)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Rule
            Get
                If TypeOf index Is String Then Return List.FirstOrDefault(Function(r) String.Equals(r.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                Return List(CInt(index) - 1)
            End Get
        End Property

        Public Function Create(ByVal name As String, ByVal ruleType As OlRuleType) As Rule
            ' The ruleType argument is ignored and is not stored. In Outlook it decides whether
            ' the rule acts on received or sent mail, and Rule.RuleType reads it back.
            Dim created As New Rule With {.Name = name}
            List.Add(created)
            Return created
        End Function

        Public Sub Remove(ByVal index As Object)
            Dim found As Rule = Item(index)
            If found IsNot Nothing Then List.Remove(found)
        End Sub

        ''' <summary>
        ''' An empty body: nothing is saved and showProgress is ignored. In Outlook, Save writes the
        ''' rule collection to the server, and changes to rules take effect only after that.
        ''' </summary>
        Public Sub Save(Optional ByVal showProgress As Object = Nothing)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Rule
        Public Property Name As String
        Public Property Enabled As Boolean = True
        Public ReadOnly Property Actions As New RuleActions()
        Public ReadOnly Property Conditions As New RuleConditions()
        Public ReadOnly Property Exceptions As New RuleConditions()
    End Class

    Public Class RuleActions
        Public ReadOnly Property MoveToFolder As New MoveOrCopyRuleAction()
    End Class

    Public Class MoveOrCopyRuleAction
        Public Property Enabled As Boolean
        Public Property Folder As MAPIFolder
    End Class

    Public Class RuleConditions
        Public ReadOnly Property Subject As New TextRuleCondition()
        Public ReadOnly Property Body As New TextRuleCondition()
        Public ReadOnly Property BodyOrSubject As New TextRuleCondition()
    End Class

    Public Class TextRuleCondition
        Public Property Enabled As Boolean
        ''' <summary>The words (a String array), Nothing when unset.</summary>
        Public Property Text As Object
    End Class

    ''' <summary>The navigation pane of the session's explorers: its modules' groups of folders.</summary>
    Public Class NavigationPane
        Public ReadOnly Property Modules As New NavigationModules()

    End Class

    Public Class NavigationModules
        Private ReadOnly pioModules As New Dictionary(Of OlNavigationModuleType, NavigationModule)

        Public Function GetNavigationModule(ByVal moduleType As OlNavigationModuleType) As NavigationModule
            If Not pioModules.ContainsKey(moduleType) Then pioModules(moduleType) = New NavigationModule()
            Return pioModules(moduleType)
        End Function
    End Class

    Public Class NavigationModule
        Friend Sub New()
            NavigationGroups = New NavigationGroups()
        End Sub

        Public ReadOnly Property NavigationGroups As NavigationGroups
    End Class

    Public Class NavigationGroups
        Implements IEnumerable

        Friend ReadOnly List As New List(Of NavigationGroup)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As NavigationGroup
            Get
                If TypeOf index Is String Then Return List.FirstOrDefault(Function(g) String.Equals(g.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                Return List(CInt(index) - 1)
            End Get
        End Property

        Public Function Create(ByVal groupDisplayName As String) As NavigationGroup
            Dim created As New NavigationGroup(Me) With {.Name = groupDisplayName}
            List.Add(created)
            Return created
        End Function

        Public Sub Delete(ByVal group As NavigationGroup)
            List.Remove(group)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    Public Class NavigationGroup
        Friend Sub New(ByVal parent As NavigationGroups)
            Me.Parent = parent
        End Sub

        Public ReadOnly Property Parent As Object
        Public Property Name As String
        Public ReadOnly Property NavigationFolders As New NavigationFolders()
    End Class

    Public Class NavigationFolders
        Implements IEnumerable

        Friend ReadOnly List As New List(Of NavigationFolder)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As NavigationFolder
            Get
                Return List(CInt(index) - 1)
            End Get
        End Property

        Public Function Add(ByVal folder As MAPIFolder) As NavigationFolder
            Dim created As New NavigationFolder With {.Folder = folder, .DisplayName = folder.Name}
            List.Add(created)
            Return created
        End Function

        Public Sub Remove(ByVal folder As NavigationFolder)
            List.Remove(folder)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    Public Class NavigationFolder
        Public Property Folder As MAPIFolder
        Public Property DisplayName As String
    End Class

End Namespace
