' Holds gathered document data as plain collections: bookmark texts, styles, end positions and
' word counts keyed by bookmark name, plus a paragraph count and a sorted table of values. The
' class has no logic of its own. Callers fill and read the collections through properties that
' hand out the live instances, so a change made through any getter is seen by every other holder
' of this object.
Namespace Tools
Public Class DocumentManager

    ''' <summary>
    ''' Liste contenant mes bookmarks et mes styles
    ''' </summary>
    Private _bookmarkText As New Generic.Dictionary(Of String, String)

    ''' <summary>
    ''' Liste contenant les nombres de mots par bookmark
    ''' </summary>
    Private _bookmarkWordsCount As New Generic.List(Of Generic.KeyValuePair(Of String, Integer))

    ''' <summary>
    ''' Liste contenant les positions des fin de bookmark
    ''' </summary>
    Private _bookmarkEndPosition As New Generic.Dictionary(Of String, Integer)

    ''' <summary>
    ''' Liste contenant les paragraphes
    ''' </summary>
    Private _bookmarks As New Generic.Dictionary(Of String, String)

    ''' <summary>
    ''' Liste contenant mes bookmarks et mes styles
    ''' </summary>
    Private _bookmarkStyle As New Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Stored only; nothing here derives it from the bookmark collections.
    ''' </summary>
    Private _paragraphsCount As Integer

    Public Property Bookmarks() As Generic.Dictionary(Of String, String)
        Get
            Return _bookmarks
        End Get
        Set(ByVal value As Generic.Dictionary(Of String, String))
            ' Replaces the whole dictionary, so references obtained earlier still point at the old
            ' instance. A Nothing value is accepted and is then returned by the getter.
            _bookmarks = value
        End Set
    End Property
    Public Property BookmarkText() As Generic.Dictionary(Of String, String)
        Get
            Return _bookmarkText
        End Get
        Set(ByVal value As Generic.Dictionary(Of String, String))
            _bookmarkText = value
        End Set
    End Property
    Public Property BookmarkStyle() As Generic.Dictionary(Of String, String)
        Get
            Return _bookmarkStyle
        End Get
        Set(ByVal value As Generic.Dictionary(Of String, String))
            _bookmarkStyle = value
        End Set
    End Property
    Public Property BookmarkEndPosition() As Generic.Dictionary(Of String, Integer)
        Get
            Return _bookmarkEndPosition
        End Get
        Set(ByVal value As Generic.Dictionary(Of String, Integer))
            _bookmarkEndPosition = value
        End Set
    End Property
    ''' <summary>
    ''' A list of pairs rather than a dictionary, so one bookmark name may appear several times and
    ''' insertion order is kept.
    ''' </summary>
    Public Property BookmarkWordsCount() As Generic.List(Of Generic.KeyValuePair(Of String, Integer))
        Get
            Return _bookmarkWordsCount
        End Get
        Set(ByVal value As Generic.List(Of Generic.KeyValuePair(Of String, Integer)))
            _bookmarkWordsCount = value
        End Set
    End Property
    Public Property ParagraphsCount() As Integer
        Get
            Return _paragraphsCount
        End Get
        Set(ByVal value As Integer)
            _paragraphsCount = value
        End Set
    End Property

    ''' <summary>
    ''' Non-generic SortedList: keys stay in sorted order and must be comparable with each other,
    ''' and adding a duplicate key throws.
    ''' </summary>
    Private _TableValues As New SortedList
    Public Property TableValues() As SortedList
        Get
            Return _TableValues
        End Get
        Set(ByVal value As SortedList)
            _TableValues = value
        End Set
    End Property
End Class
End Namespace
