' Stand-in for PowerPoint's object model (Microsoft.Office.Interop.PowerPoint): the state that every
' object of a presentation holds in memory, and its plain XML file. A presentation saved by the
' stand-in is an XML document of these nodes; opening it restores the same state.
Imports System.Xml.Linq

Namespace Global.Microsoft.Office.Interop.PowerPoint

    ''' <summary>An object of a presentation: its property values, its parts and its lists of children.</summary>
    Public MustInherit Class Node

        Private ReadOnly pioValues As New Dictionary(Of String, Object)(StringComparer.Ordinal)
        Private ReadOnly pioParts As New Dictionary(Of String, Node)(StringComparer.Ordinal)
        Private ReadOnly pioLists As New Dictionary(Of String, List(Of Node))(StringComparer.Ordinal)
        Friend pioParent As Node

        ''' <summary>The object that holds this one (a slide for a shape, a presentation for a slide).</summary>
        Public ReadOnly Property Parent As Object
            Get
                Return pioParent
            End Get
        End Property

        ''' <summary>PowerPoint rejects calls while a modal dialog box is open (RPC_E_CALL_REJECTED).</summary>
        Private Sub ThrowIfBusy()
            Dim app As Application = If(TryCast(Me, Application), Ancestor(Of Application)())
            If app IsNot Nothing AndAlso app.ModalDialog IsNot Nothing Then
                Throw New System.Runtime.InteropServices.COMException("Call was rejected by callee.", &H80010001)
            End If
        End Sub

        Friend Function GetValue(Of T)(ByVal name As String, Optional ByVal defaultValue As T = Nothing) As T
            ThrowIfBusy()
            Dim value As Object = Nothing
            If Not pioValues.TryGetValue(name, value) Then Return defaultValue
            If GetType(T).IsEnum Then Return CType([Enum].ToObject(GetType(T), value), T)
            If GetType(T) Is GetType(Object) Then Return CType(value, T)
            Return CType(Convert.ChangeType(value, GetType(T), Globalization.CultureInfo.InvariantCulture), T)
        End Function

        Friend Sub SetValue(ByVal name As String, ByVal value As Object)
            ThrowIfBusy()
            If value IsNot Nothing AndAlso value.GetType().IsEnum Then value = Convert.ToInt32(value)
            pioValues(name) = value
        End Sub

        Protected Function HasValue(ByVal name As String) As Boolean
            Return pioValues.ContainsKey(name)
        End Function

        ''' <summary>The part of that name, created the first time it is asked for.</summary>
        Protected Function Part(Of T As {Node, New})(ByVal name As String) As T
            Dim n As Node = Nothing
            If Not pioParts.TryGetValue(name, n) Then
                n = New T()
                n.pioParent = Me
                pioParts(name) = n
            End If
            Return CType(n, T)
        End Function

        ''' <summary>Whether the part of that name was ever made.</summary>
        Protected Function HasPart(ByVal name As String) As Boolean
            Return pioParts.ContainsKey(name)
        End Function

        ''' <summary>A copy of the part of that name, Nothing when it was never made.</summary>
        Friend Function PartCopy(ByVal name As String) As Node
            Dim n As Node = Nothing
            If Not pioParts.TryGetValue(name, n) Then Return Nothing
            Return n.CloneNode()
        End Function

        Friend Sub SetPart(ByVal name As String, ByVal n As Node)
            n.pioParent = Me
            pioParts(name) = n
        End Sub

        Friend Function Children(ByVal name As String) As List(Of Node)
            Dim l As List(Of Node) = Nothing
            If Not pioLists.TryGetValue(name, l) Then
                l = New List(Of Node)
                pioLists(name) = l
            End If
            Return l
        End Function

        Friend Function AddChild(Of T As {Node, New})(ByVal name As String, Optional ByVal index As Integer = -1) As T
            Dim n As New T()
            n.pioParent = Me
            Dim l As List(Of Node) = Children(name)
            If index < 0 OrElse index > l.Count Then l.Add(n) Else l.Insert(index, n)
            Return n
        End Function

        ''' <summary>The first ancestor of that type.</summary>
        Friend Function Ancestor(Of T As Node)() As T
            Dim n As Node = pioParent
            While n IsNot Nothing AndAlso Not TypeOf n Is T
                n = n.pioParent
            End While
            Return CType(n, T)
        End Function

        ''' <summary>A deep copy of this node (values, parts and lists).</summary>
        Friend Function CloneNode() As Node
            Return FromXml(ToXml("Copy"), Nothing)
        End Function

        Friend Function ToXml(ByVal role As String) As XElement
            Dim e As New XElement("Node", New XAttribute("Role", role), New XAttribute("Kind", Me.GetType().Name))
            For Each kv In pioValues
                If kv.Value Is Nothing Then Continue For
                e.Add(New XElement("Value", New XAttribute("Name", kv.Key), New XAttribute("Type", kv.Value.GetType().FullName),
                                   Convert.ToString(kv.Value, Globalization.CultureInfo.InvariantCulture)))
            Next
            For Each kv In pioParts
                e.Add(kv.Value.ToXml(kv.Key))
            Next
            For Each kv In pioLists
                Dim l As New XElement("List", New XAttribute("Name", kv.Key))
                For Each c As Node In kv.Value
                    l.Add(c.ToXml("Item"))
                Next
                e.Add(l)
            Next
            Return e
        End Function

        Friend Shared Function FromXml(ByVal e As XElement, ByVal parent As Node) As Node
            Dim n As Node = CType(Activator.CreateInstance(GetType(Node).Assembly.GetType(GetType(Node).Namespace & "." & CStr(e.Attribute("Kind")))), Node)
            n.pioParent = parent
            For Each v As XElement In e.Elements("Value")
                n.pioValues(CStr(v.Attribute("Name"))) = Convert.ChangeType(v.Value, Type.GetType(CStr(v.Attribute("Type"))), Globalization.CultureInfo.InvariantCulture)
            Next
            For Each p As XElement In e.Elements("Node")
                n.pioParts(CStr(p.Attribute("Role"))) = FromXml(p, n)
            Next
            For Each l As XElement In e.Elements("List")
                Dim items As List(Of Node) = n.Children(CStr(l.Attribute("Name")))
                For Each c As XElement In l.Elements("Node")
                    items.Add(FromXml(c, n))
                Next
            Next
            Return n
        End Function

    End Class

    ''' <summary>A list of children of a node, as PowerPoint's collections show them: Count, Item(1-based index or name), For Each.</summary>
    Public Class NodeList(Of T As Node)
        Implements IEnumerable

        Friend ReadOnly pioOwner As Node
        Friend ReadOnly pioName As String

        Friend Sub New(ByVal owner As Node, ByVal name As String)
            pioOwner = owner
            pioName = name
        End Sub

        Friend ReadOnly Property Items As List(Of Node)
            Get
                Return pioOwner.Children(pioName)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return pioOwner
            End Get
        End Property

        ''' <summary>The item at that 1-based index, or of that name.</summary>
        Default Public ReadOnly Property Item(ByVal index As Object) As T
            Get
                If TypeOf index Is String Then
                    For Each n As Node In Items
                        If String.Equals(ItemName(n), CStr(index), StringComparison.OrdinalIgnoreCase) Then Return CType(n, T)
                    Next
                    Throw New ArgumentException("The item " & CStr(index) & " was not found in the collection.")
                End If
                Dim i As Integer = CInt(index)
                If i < 1 OrElse i > Items.Count Then Throw New ArgumentOutOfRangeException(NameOf(index), "The index " & i & " is out of range.")
                Return CType(Items(i - 1), T)
            End Get
        End Property

        Private Shared Function ItemName(ByVal n As Node) As String
            Dim p = n.GetType().GetProperty("Name")
            If p Is Nothing Then Return Nothing
            Return CStr(p.GetValue(n, Nothing))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.ToArray().GetEnumerator()
        End Function

    End Class

End Namespace
