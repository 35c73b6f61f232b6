' Stand-in for Office's shared object model (Microsoft.Office.Core): a document's built-in and custom
' properties, held in memory with the document.
Namespace Global.Microsoft.Office.Core

    ' Office's late binding (IDispatch) answers a name whatever its case, .NET reflection doesn't: the
    ' parts read these collections through InvokeMember("item"/"value") as well as "Item"/"Value".
    ' The lower-case names stand here, the Office names in the classes below.
    Public MustInherit Class LateBoundDocumentProperties
        Public ReadOnly Property item(Index As Object) As DocumentProperty
            Get
                Return DirectCast(Me, DocumentProperties).Item(Index)
            End Get
        End Property
    End Class

    Public MustInherit Class LateBoundDocumentProperty
        Public ReadOnly Property value As Object
            Get
                Return DirectCast(Me, DocumentProperty).Value
            End Get
        End Property
    End Class

    Partial Public Class DocumentProperties
        Inherits LateBoundDocumentProperties
        Implements IEnumerable

        Private ReadOnly items As New List(Of DocumentProperty)

        ' Les propriétés intégrées d'Office, dans l'ordre de leurs numéros (les 30 de WdBuiltInProperty, puis
        ' les quatre que la collection d'Office tient au-delà) : S texte (vide au départ), D date, N nombre
        ' (sans valeur tant que l'application n'en donne pas).
        Private Shared ReadOnly BuiltInNames As String() = {
            "S Title", "S Subject", "S Author", "S Keywords", "S Comments", "S Template", "S Last Author",
            "S Revision Number", "S Application Name", "D Last Print Date", "D Creation Date", "D Last Save Time",
            "N Total Editing Time", "N Number of Pages", "N Number of Words", "N Number of Characters", "N Security",
            "S Category", "S Format", "S Manager", "S Company", "N Number of Bytes", "N Number of Lines",
            "N Number of Paragraphs", "N Number of Slides", "N Number of Notes", "N Number of Hidden Slides",
            "N Number of Multimedia Clips", "S Hyperlink base", "N Number of Characters (with spaces)",
            "S Content type", "S Content status", "S Language", "S Document version"}

        ''' <summary>Des propriétés personnalisées (vides), ou les propriétés intégrées d'un document.</summary>
        Public Sub New(Optional builtIn As Boolean = False)
            If Not builtIn Then Return
            For Each entry In BuiltInNames
                Dim kind = If(entry(0) = "S"c, MsoDocProperties.msoPropertyTypeString, If(entry(0) = "D"c, MsoDocProperties.msoPropertyTypeDate, MsoDocProperties.msoPropertyTypeNumber))
                Dim prop As New DocumentProperty(Me, entry.Substring(2), kind)
                If kind = MsoDocProperties.msoPropertyTypeString Then prop.Value = ""
                items.Add(prop)
            Next
        End Sub

        ''' <summary>Une propriété par son numéro (base 1) ou son nom.</summary>
        Default Public Shadows ReadOnly Property Item(Index As Object) As DocumentProperty
            Get
                If TypeOf Index Is String Then
                    Dim found = items.Find(Function(p) String.Equals(p.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New ArgumentException("Invalid property name: " & CStr(Index))
                    Return found
                End If
                Return items(CInt(Index) - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Public Function Add(Name As String, LinkToContent As Boolean, Optional Type As Object = Nothing, Optional Value As Object = Nothing, Optional LinkSource As Object = Nothing) As DocumentProperty
            If items.Exists(Function(p) String.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase)) Then Throw New ArgumentException("The property already exists: " & Name)
            Dim kind = If(Type Is Nothing OrElse TypeOf Type Is System.Reflection.Missing, MsoDocProperties.msoPropertyTypeString, CType(Type, MsoDocProperties))
            Dim prop As New DocumentProperty(Me, Name, kind) With {.Value = Value}
            items.Add(prop)
            Return prop
        End Function

        Friend Sub Remove(prop As DocumentProperty)
            items.Remove(prop)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    Partial Public Class DocumentProperty
        Inherits LateBoundDocumentProperty

        Private ReadOnly parent As DocumentProperties

        Friend Sub New(parent As DocumentProperties, name As String, type As MsoDocProperties)
            Me.parent = parent
            Me.Name = name
            Me.Type = type
        End Sub

        Public Property Name As String
        Public Property Type As MsoDocProperties

        Private valueSet As Boolean
        Private currentValue As Object

        ''' <summary>La valeur ; Office refuse de lire une propriété intégrée qui n'en a pas encore.</summary>
        Public Shadows Property Value As Object
            Get
                If Not valueSet Then Throw New System.Runtime.InteropServices.COMException("The property '" & Name & "' has no value.", &H80004005)
                Return currentValue
            End Get
            Set(value As Object)
                currentValue = value
                valueSet = True
            End Set
        End Property

        Public Sub Delete()
            parent.Remove(Me)
        End Sub
    End Class

End Namespace
