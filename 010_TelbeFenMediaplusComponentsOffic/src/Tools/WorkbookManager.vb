Imports Microsoft.Office.Interop

Namespace Tools
''' <summary>
''' Holder for expected workbook data. Each getter returns the live list, so callers can add to it
''' in place. Each setter replaces the whole list. The lists start empty rather than Nothing unless
''' a setter assigns Nothing.
''' </summary>
Public Class WorkbookManager
    ''' <summary>
    ''' Stays 0 until set.
    ''' </summary>
    Private _sheetsCount As Integer
    Private _sheetsNames As New List(Of String)
    ''' <summary>
    ''' Lists of KeyValuePair are used rather than dictionaries, so insertion order is kept and the
    ''' same key may appear more than once.
    ''' </summary>
    Private _validCells As New List(Of KeyValuePair(Of Integer, String))
    Private _commentCells As New List(Of KeyValuePair(Of Integer, String))
    Private _activeCells As New List(Of KeyValuePair(Of Integer, String))
    ''' <summary>
    ''' Values are held as Double, so whole and decimal expectations share one list. For example, 3
    ''' is stored as 3.0.
    ''' </summary>
    Private _cellsReferenceValue As New List(Of KeyValuePair(Of String, Double))
    Private _cellsReferenceText As New List(Of KeyValuePair(Of String, String))
    Private _cellsReferenceFormula As New List(Of KeyValuePair(Of String, String))
    Private _cellsReferenceFormat As New List(Of KeyValuePair(Of String, String))
    ''' <summary>
    ''' Keyed by string, with values from the Office core MsoShapeType enumeration.
    ''' </summary>
    Private _Shape As New List(Of KeyValuePair(Of String, Microsoft.Office.Core.MsoShapeType))

    ''' <summary>
    ''' Gets or sets the active cells.
    ''' </summary>
    ''' <value>
    ''' The active cells.
    ''' </value>
    Public Property ActiveCells As List(Of KeyValuePair(Of Integer, String))
        Get
            Return _activeCells
        End Get
        Set(value As List(Of KeyValuePair(Of Integer, String)))
            _activeCells = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the comment cells.
    ''' </summary>
    ''' <value>
    ''' The comment cells.
    ''' </value>
    Public Property CommentCells As List(Of KeyValuePair(Of Integer, String))
        Get
            Return _commentCells
        End Get
        Set(value As List(Of KeyValuePair(Of Integer, String)))
            _commentCells = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the valid cells.
    ''' </summary>
    ''' <value>
    ''' The valid cells.
    ''' </value>
    Public Property ValidCells As List(Of KeyValuePair(Of Integer, String))
        Get
            Return _validCells
        End Get
        Set(value As List(Of KeyValuePair(Of Integer, String)))
            _validCells = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the sheets nameC.
    ''' </summary>
    ''' <value>
    ''' The sheets name.
    ''' </value>
    Public Property SheetsNames As List(Of String)
        Get
            Return _sheetsNames
        End Get
        Set(value As List(Of String))
            _sheetsNames = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the cells reference and value.
    ''' </summary>
    Public Property CellsReferenceValue() As List(Of KeyValuePair(Of String, Double))
        Get
            Return _cellsReferenceValue
        End Get
        Set(value As List(Of KeyValuePair(Of String, Double)))
            _cellsReferenceValue = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the cells reference and text.
    ''' </summary>
    Public Property CellsReferenceText As List(Of KeyValuePair(Of String, String))
        Get
            Return _cellsReferenceText
        End Get
        Set(value As List(Of KeyValuePair(Of String, String)))
            _cellsReferenceText = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the cells reference and formula.
    ''' </summary>
    Public Property CellsReferenceFormula As List(Of KeyValuePair(Of String, String))
        Get
            Return _cellsReferenceFormula
        End Get
        Set(value As List(Of KeyValuePair(Of String, String)))
            _cellsReferenceFormula = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets sheets count.
    ''' </summary>
    ''' <value>
    ''' The sheets count.
    ''' </value>
    Public Property SheetsCount As Integer
        Get
            Return _sheetsCount
        End Get
        Set(value As Integer)
            _sheetsCount = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the cells reference and format.
    ''' </summary>
    Public Property CellsReferenceFormat As List(Of KeyValuePair(Of String, String))
        Get
            Return _cellsReferenceFormat
        End Get
        Set(value As List(Of KeyValuePair(Of String, String)))
            _cellsReferenceFormat = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets shape.
    ''' </summary>
    Public Property Shape As List(Of KeyValuePair(Of String, Microsoft.Office.Core.MsoShapeType))
        Get
            Return _Shape
        End Get
        Set(value As List(Of KeyValuePair(Of String, Microsoft.Office.Core.MsoShapeType)))
            _Shape = value
        End Set
    End Property
End Class
End Namespace
