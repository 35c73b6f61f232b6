' Stand-in for Word's object model (Microsoft.Office.Interop.Word): lists, fields, citations'
' sources and building blocks of a document, held in memory.

Namespace Global.Microsoft.Office.Interop.Word

    ''' <summary>The list format of a range's first paragraph.</summary>
    Public Class ListFormat
        ''' <summary>
        ''' Keeps list, field, source and building-block state in memory. The list classes read and
        ''' write a Paragraph's Values, while Fields, Sources and BuildingBlockEntries are plain
        ''' lists indexed from 1.
        ''' </summary>
        Private ReadOnly pioParagraph As Paragraph
        Friend Sub New(ByVal paragraph As Paragraph)
            pioParagraph = paragraph
        End Sub
        Public ReadOnly Property ListType As WdListType
            Get
                Return pioParagraph.Values.GetValue("ListType", WdListType.wdListNoNumbering)
            End Get
        End Property
        Public ReadOnly Property ListLevelNumber As Integer
            Get
                Return pioParagraph.Values.GetValue("ListLevelNumber", 1)
            End Get
        End Property
        Public ReadOnly Property ListTemplate As ListTemplate
            Get
                Return New ListTemplate(pioParagraph)
            End Get
        End Property
    End Class

    Public Class ListTemplate
        Private ReadOnly pioParagraph As Paragraph
        Friend Sub New(ByVal paragraph As Paragraph)
            pioParagraph = paragraph
        End Sub
        Public ReadOnly Property ListLevels As ListLevels
            Get
                Return New ListLevels(pioParagraph)
            End Get
        End Property
    End Class

    Public Class ListLevels
        Private ReadOnly pioParagraph As Paragraph
        Friend Sub New(ByVal paragraph As Paragraph)
            pioParagraph = paragraph
        End Sub
        Default Public ReadOnly Property Item(ByVal Index As Integer) As ListLevel
            Get
                ' Index is ignored, so every level shares one set of values on the paragraph,
                ' whereas Word keeps each level apart.
                Return New ListLevel(pioParagraph)
            End Get
        End Property
    End Class

    ''' <summary>A list level: its number format ("%1.") and style, read from the paragraph.</summary>
    Public Class ListLevel
        Private ReadOnly pioParagraph As Paragraph
        Friend Sub New(ByVal paragraph As Paragraph)
            pioParagraph = paragraph
        End Sub
        Public Property NumberFormat As String
            Get
                Return pioParagraph.Values.GetValue("NumberFormat", "")
            End Get
            Set(value As String)
                pioParagraph.Values("NumberFormat") = value
            End Set
        End Property
        Public Property NumberStyle As WdListNumberStyle
            Get
                Return pioParagraph.Values.GetValue("NumberStyle", WdListNumberStyle.wdListNumberStyleArabic)
            End Get
            Set(value As WdListNumberStyle)
                pioParagraph.Values("NumberStyle") = value
            End Set
        End Property
        Public Property NumberPosition As Single
            Get
                Return pioParagraph.Values.GetValue("NumberPosition", 0.0F)
            End Get
            Set(value As Single)
                pioParagraph.Values("NumberPosition") = value
            End Set
        End Property
    End Class

    ''' <summary>A field of a document: its type, code and result.</summary>
    Public Class Field
        Inherits StandInObject
        Public Property Type As WdFieldType
            Get
                Return GetValue("Type", WdFieldType.wdFieldEmpty)
            End Get
            Set(value As WdFieldType)
                SetValue("Type", value)
            End Set
        End Property
        Public ReadOnly Property Code As New TextOnlyRange
        Public ReadOnly Property Result As New TextOnlyRange
        Public Property ShowCodes As Boolean
        ''' <summary>
        ''' The empty body means the result never changes, whereas Word recalculates the field.
        ''' </summary>
        Public Sub Update()
        End Sub
    End Class

    ''' <summary>A text of its own, kept apart from the body's (a field's code, an address…).</summary>
    Public Class TextOnlyRange
        Inherits Range
        Private pioText As String = ""
        Public Sub New()
            MyBase.New(Nothing, 0, 0)
        End Sub
        Public Overrides Property Text As String
            Get
                Return pioText
            End Get
            Set(value As String)
                pioText = value
            End Set
        End Property
    End Class

    Public Class Fields
        Inherits List(Of Field)
        Public Shadows ReadOnly Property Item(ByVal Index As Integer) As Field
            Get
                Return MyBase.Item(Index - 1)
            End Get
        End Property
        Public Function Update() As Integer
            Return 0
        End Function
        ''' <summary>
        ''' Range and PreserveFormatting are ignored, so the field only joins this list and is never
        ''' placed in the text, unlike in Word.
        ''' </summary>
        Public Overloads Function Add(ByVal Range As Range, Optional ByRef Type As Object = Nothing, Optional ByRef Text As Object = Nothing, Optional ByRef PreserveFormatting As Object = Nothing) As Field
            Dim field As New Field
            If Given(Type) Then field.Type = CType(Type, WdFieldType)
            If Given(Text) Then field.Code.Text = CStr(Text)
            MyBase.Add(field)
            Return field
        End Function
    End Class

    ''' <summary>A bibliography source: its tag and XML.</summary>
    Public Class Source
        Public Property Tag As String = ""
        Public Property XML As String = ""
    End Class

    Public Class Sources
        Inherits List(Of Source)
        Public Shadows ReadOnly Property Item(ByVal Index As Integer) As Source
            Get
                Return MyBase.Item(Index - 1)
            End Get
        End Property
        Public Overloads Sub Add(ByVal Data As String)
            Dim tag As String = Text.RegularExpressions.Regex.Match(Data, "<b:Tag>(.*?)</b:Tag>").Groups(1).Value
            MyBase.Add(New Source With {.Tag = tag, .XML = Data})
        End Sub
    End Class

    Public Class Bibliography
        Public ReadOnly Property Sources As New Sources
    End Class

    ''' <summary>A building block (auto text…) of a template.</summary>
    Public Class BuildingBlock
        Public Property Name As String = ""
        Public Property Value As String = ""
        Public Property Type As New NamedItem
        Public Property Category As New NamedItem
        Public Property InsertOptions As WdDocPartInsertOptions = WdDocPartInsertOptions.wdInsertContent
    End Class

    Public Class NamedItem
        Public Property Name As String = ""
    End Class

    Public Class BuildingBlockEntries
        Inherits List(Of BuildingBlock)
        Public Shadows ReadOnly Property Item(ByVal Index As Object) As BuildingBlock
            Get
                If TypeOf Index Is String Then Return Me.First(Function(b) b.Name = CStr(Index))
                Return MyBase.Item(CInt(Index) - 1)
            End Get
        End Property
        ''' <summary>
        ''' Type, Description and InsertOptions are ignored, so Type.Name stays empty, whereas Word
        ''' stores them.
        ''' </summary>
        Public Overloads Function Add(ByVal Name As String, ByVal Type As Integer, ByVal Category As String, ByVal Range As Range, Optional ByRef Description As Object = Nothing, Optional ByRef InsertOptions As Object = Nothing) As BuildingBlock
            Dim block As New BuildingBlock With {.Name = Name, .Value = Range.Text}
            block.Category.Name = Category
            MyBase.Add(block)
            Return block
        End Function
    End Class

End Namespace
