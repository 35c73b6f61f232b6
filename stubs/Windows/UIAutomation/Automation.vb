' Stand-in for Windows' UI Automation client (System.Windows.Automation): the desktop's accessibility
' tree. There is no desktop shell here, so the tree is the desktop element alone and holds no Office
' window: searches find nothing, as on a desktop where the element isn't shown.
Namespace Global.System.Windows.Automation

    Public Enum TreeScope
        Element = 1
        Children = 2
        Descendants = 4
        Subtree = 7
        Parent = 8
        Ancestors = 16
    End Enum

    Public Class AutomationIdentifier
        Public ReadOnly Property Id As Integer
        Public ReadOnly Property ProgrammaticName As String
        Friend Sub New(id As Integer, programmaticName As String)
            Me.Id = id
            Me.ProgrammaticName = programmaticName
        End Sub
    End Class

    Public Class AutomationProperty
        Inherits AutomationIdentifier
        Friend Sub New(id As Integer, programmaticName As String)
            MyBase.New(id, programmaticName)
        End Sub
    End Class

    Public Class AutomationPattern
        Inherits AutomationIdentifier
        Friend Sub New(id As Integer, programmaticName As String)
            MyBase.New(id, programmaticName)
        End Sub
    End Class

    Public Class ElementNotAvailableException
        Inherits InvalidOperationException
        Public Sub New()
            MyBase.New("L'élément n'est plus disponible.")
        End Sub
    End Class

    ''' <summary>Type de contrôle d'un élément.</summary>
    Public Class ControlType
        Inherits AutomationIdentifier

        Private Sub New(id As Integer, name As String)
            MyBase.New(id, "ControlType." & name)
        End Sub

        Public Shared ReadOnly Button As New ControlType(50000, "Button")
        Public Shared ReadOnly Calendar As New ControlType(50001, "Calendar")
        Public Shared ReadOnly CheckBox As New ControlType(50002, "CheckBox")
        Public Shared ReadOnly ComboBox As New ControlType(50003, "ComboBox")
        Public Shared ReadOnly Edit As New ControlType(50004, "Edit")
        Public Shared ReadOnly Hyperlink As New ControlType(50005, "Hyperlink")
        Public Shared ReadOnly Image As New ControlType(50006, "Image")
        Public Shared ReadOnly ListItem As New ControlType(50007, "ListItem")
        Public Shared ReadOnly List As New ControlType(50008, "List")
        Public Shared ReadOnly Menu As New ControlType(50009, "Menu")
        Public Shared ReadOnly MenuBar As New ControlType(50010, "MenuBar")
        Public Shared ReadOnly MenuItem As New ControlType(50011, "MenuItem")
        Public Shared ReadOnly ProgressBar As New ControlType(50012, "ProgressBar")
        Public Shared ReadOnly RadioButton As New ControlType(50013, "RadioButton")
        Public Shared ReadOnly ScrollBar As New ControlType(50014, "ScrollBar")
        Public Shared ReadOnly Slider As New ControlType(50015, "Slider")
        Public Shared ReadOnly Spinner As New ControlType(50016, "Spinner")
        Public Shared ReadOnly StatusBar As New ControlType(50017, "StatusBar")
        Public Shared ReadOnly Tab As New ControlType(50018, "Tab")
        Public Shared ReadOnly TabItem As New ControlType(50019, "TabItem")
        Public Shared ReadOnly Text As New ControlType(50020, "Text")
        Public Shared ReadOnly ToolBar As New ControlType(50021, "ToolBar")
        Public Shared ReadOnly ToolTip As New ControlType(50022, "ToolTip")
        Public Shared ReadOnly Tree As New ControlType(50023, "Tree")
        Public Shared ReadOnly TreeItem As New ControlType(50024, "TreeItem")
        Public Shared ReadOnly Custom As New ControlType(50025, "Custom")
        Public Shared ReadOnly Group As New ControlType(50026, "Group")
        Public Shared ReadOnly Thumb As New ControlType(50027, "Thumb")
        Public Shared ReadOnly DataGrid As New ControlType(50028, "DataGrid")
        Public Shared ReadOnly DataItem As New ControlType(50029, "DataItem")
        Public Shared ReadOnly Document As New ControlType(50030, "Document")
        Public Shared ReadOnly SplitButton As New ControlType(50031, "SplitButton")
        Public Shared ReadOnly Window As New ControlType(50032, "Window")
        Public Shared ReadOnly Pane As New ControlType(50033, "Pane")
        Public Shared ReadOnly Header As New ControlType(50034, "Header")
        Public Shared ReadOnly HeaderItem As New ControlType(50035, "HeaderItem")
        Public Shared ReadOnly Table As New ControlType(50036, "Table")
        Public Shared ReadOnly TitleBar As New ControlType(50037, "TitleBar")
        Public Shared ReadOnly Separator As New ControlType(50038, "Separator")
    End Class

    ''' <summary>Condition de recherche dans l'arbre.</summary>
    Public MustInherit Class Condition
        Friend MustOverride Function Matches(element As AutomationElement) As Boolean
    End Class

    Public Class PropertyCondition
        Inherits Condition

        Public ReadOnly Property [Property] As AutomationProperty
        Public ReadOnly Property Value As Object

        Public Sub New([property] As AutomationProperty, value As Object)
            If [property] Is Nothing Then Throw New ArgumentNullException(NameOf([property]))
            Me.Property = [property]
            Me.Value = value
        End Sub

        Friend Overrides Function Matches(element As AutomationElement) As Boolean
            Return Object.Equals(element.GetCurrentPropertyValue([Property]), Value)
        End Function
    End Class

    Public Class AndCondition
        Inherits Condition
        Private ReadOnly conditions As Condition()
        Public Sub New(ParamArray conditions As Condition())
            Me.conditions = conditions
        End Sub
        Friend Overrides Function Matches(element As AutomationElement) As Boolean
            For Each c In conditions
                If Not c.Matches(element) Then Return False
            Next
            Return True
        End Function
    End Class

    ''' <summary>Un élément de l'arbre d'accessibilité du bureau.</summary>
    Public NotInheritable Class AutomationElement

        Public Shared ReadOnly AutomationIdProperty As New AutomationProperty(30011, "AutomationElementIdentifiers.AutomationIdProperty")
        Public Shared ReadOnly ClassNameProperty As New AutomationProperty(30012, "AutomationElementIdentifiers.ClassNameProperty")
        Public Shared ReadOnly ControlTypeProperty As New AutomationProperty(30003, "AutomationElementIdentifiers.ControlTypeProperty")
        Public Shared ReadOnly NameProperty As New AutomationProperty(30005, "AutomationElementIdentifiers.NameProperty")

        ' Le bureau : la racine de l'arbre, sans fenêtre d'application ici.
        Private Shared ReadOnly desktop As New AutomationElement(Nothing, "Desktop", "#32769", ControlType.Pane)

        Private ReadOnly info As AutomationElementInformation
        Private ReadOnly parentElement As AutomationElement
        ' Aucune fenêtre ni aucun contrôle ne s'ajoute à l'arbre ici : la liste reste vide.
        Private ReadOnly children As New List(Of AutomationElement)

        Private Sub New(parent As AutomationElement, name As String, className As String, type As ControlType)
            parentElement = parent
            info = New AutomationElementInformation(name, className, type)
        End Sub

        Public Shared ReadOnly Property RootElement As AutomationElement
            Get
                Return desktop
            End Get
        End Property

        ''' <summary>L'élément d'une fenêtre : aucune fenêtre native n'est dans l'arbre ici.</summary>
        Public Shared Function FromHandle(hwnd As IntPtr) As AutomationElement
            If hwnd = IntPtr.Zero Then Throw New ArgumentException("hwnd ne peut pas être IntPtr.Zero.", NameOf(hwnd))
            ' Every handle but IntPtr.Zero throws ElementNotAvailableException in this stub,
            ' unlike UI Automation, which returns the element of the window that the handle names.
            Throw New ElementNotAvailableException()
        End Function

        Public ReadOnly Property Current As AutomationElementInformation
            Get
                Return info
            End Get
        End Property

        Friend ReadOnly Property Parent As AutomationElement
            Get
                Return parentElement
            End Get
        End Property

        Friend ReadOnly Property ChildElements As List(Of AutomationElement)
            Get
                Return children
            End Get
        End Property

        Public Function GetCurrentPropertyValue([property] As AutomationProperty) As Object
            Select Case [property].Id
                Case NameProperty.Id : Return info.Name
                Case ClassNameProperty.Id : Return info.ClassName
                Case ControlTypeProperty.Id : Return info.ControlType
                Case AutomationIdProperty.Id : Return info.AutomationId
            End Select
            ' Any property other than these four gives Nothing in this stub, where UI Automation
            ' gives that property's default value.
            Return Nothing
        End Function

        Public Function FindFirst(scope As TreeScope, condition As Condition) As AutomationElement
            Dim found = Find(scope, condition, True)
            Return If(found.Count = 0, Nothing, found(0))
        End Function

        Public Function FindAll(scope As TreeScope, condition As Condition) As AutomationElementCollection
            Return New AutomationElementCollection(Find(scope, condition, False))
        End Function

        Private Function Find(scope As TreeScope, condition As Condition, firstOnly As Boolean) As List(Of AutomationElement)
            Dim result As New List(Of AutomationElement)
            If (scope And TreeScope.Element) <> 0 AndAlso condition.Matches(Me) Then result.Add(Me)
            If (scope And (TreeScope.Children Or TreeScope.Descendants)) <> 0 Then
                Dim pending As New Queue(Of AutomationElement)(children)
                While pending.Count > 0 AndAlso Not (firstOnly AndAlso result.Count > 0)
                    Dim e = pending.Dequeue()
                    If condition.Matches(e) Then result.Add(e)
                    If (scope And TreeScope.Descendants) <> 0 Then e.children.ForEach(AddressOf pending.Enqueue)
                End While
            End If
            Return result
        End Function

        ''' <summary>Le bureau ne porte aucun modèle de contrôle.</summary>
        Public Function GetCurrentPattern(pattern As AutomationPattern) As Object
            Throw New InvalidOperationException("Le modèle n'est pas pris en charge par cet élément.")
        End Function

        ''' <summary>Les propriétés courantes de l'élément.</summary>
        Public Structure AutomationElementInformation
            Friend Sub New(name As String, className As String, type As ControlType)
                Me.Name = name
                Me.ClassName = className
                Me.ControlType = type
                Me.AutomationId = ""
                Me.HelpText = ""
            End Sub
            Public ReadOnly Property Name As String
            Public ReadOnly Property ClassName As String
            Public ReadOnly Property ControlType As ControlType
            Public ReadOnly Property AutomationId As String
            Public ReadOnly Property HelpText As String
        End Structure

    End Class

    Public Class AutomationElementCollection
        Implements ICollection

        Private ReadOnly elements As List(Of AutomationElement)

        Friend Sub New(elements As List(Of AutomationElement))
            Me.elements = elements
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As AutomationElement
            Get
                Return elements(index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements ICollection.Count
            Get
                Return elements.Count
            End Get
        End Property

        Public ReadOnly Property IsSynchronized As Boolean Implements ICollection.IsSynchronized
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property SyncRoot As Object Implements ICollection.SyncRoot
            Get
                Return Me
            End Get
        End Property

        Public Sub CopyTo(array As Array, index As Integer) Implements ICollection.CopyTo
            CType(elements, ICollection).CopyTo(array, index)
        End Sub

        Public Sub CopyTo(array As AutomationElement(), index As Integer)
            elements.CopyTo(array, index)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return elements.GetEnumerator()
        End Function
    End Class

    ''' <summary>Parcours de l'arbre filtré par une condition.</summary>
    Public Class TreeWalker

        Public ReadOnly Property Condition As Condition

        Public Sub New(condition As Condition)
            Me.Condition = condition
        End Sub

        Public Function GetFirstChild(element As AutomationElement) As AutomationElement
            ' Only the element's direct children are checked here, while UI Automation's
            ' TreeWalker skips a child that fails the condition and still looks among that child's
            ' own children.
            Return element.ChildElements.Find(AddressOf Condition.Matches)
        End Function

        Public Function GetNextSibling(element As AutomationElement) As AutomationElement
            If element.Parent Is Nothing Then Return Nothing
            Dim siblings = element.Parent.ChildElements
            ' As in GetFirstChild, only direct siblings are looked at here, while UI Automation's
            ' filtered view also reaches into the children of a sibling that fails the condition.
            Return siblings.Find(Function(e) siblings.IndexOf(e) > siblings.IndexOf(element) AndAlso Condition.Matches(e))
        End Function
    End Class

    ' Les modèles de contrôle : aucun élément ne les porte ici, l'arbre ne tenant aucune application.
    Public Class InvokePattern
        Public Shared ReadOnly Pattern As New AutomationPattern(10000, "InvokePatternIdentifiers.Pattern")
        ''' <summary>
        ''' Does nothing in this stub, while UI Automation's Invoke activates the control.
        ''' </summary>
        Public Sub Invoke()
        End Sub
    End Class

    Public Class ExpandCollapsePattern
        Public Shared ReadOnly Pattern As New AutomationPattern(10005, "ExpandCollapsePatternIdentifiers.Pattern")
        ''' <summary>
        ''' Expand and Collapse do nothing here, while UI Automation's methods change the control's
        ''' expanded state.
        ''' </summary>
        Public Sub Expand()
        End Sub
        Public Sub Collapse()
        End Sub
    End Class

    Public Class SelectionItemPattern
        Public Shared ReadOnly Pattern As New AutomationPattern(10010, "SelectionItemPatternIdentifiers.Pattern")
        ''' <summary>
        ''' Does nothing here, and Current keeps IsSelected False, while UI Automation selects the
        ''' item and reports that it is selected.
        ''' </summary>
        Public Sub [Select]()
        End Sub
        Public ReadOnly Property Current As SelectionItemPatternInformation
        Public Structure SelectionItemPatternInformation
            Public ReadOnly Property IsSelected As Boolean
        End Structure
    End Class

End Namespace
