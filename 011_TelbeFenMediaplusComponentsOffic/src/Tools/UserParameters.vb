Namespace Tools
''' <summary>
''' Plain value holder with no validation or side effects; setters store any value, including
''' Nothing. Until they are set, the String fields return empty strings, the Boolean fields False
''' and NumberParagraph 0.
''' </summary>
Public Class UserParameters
    ''' <summary>
    ''' Each instance keeps its own copies of these fields, and no member is Shared, so changing one
    ''' UserParameters object never affects another.
    ''' </summary>
    Private pisOldDefaultPath As String = ""
    Private pisOldTemplatePath As String = ""
    Private pisOldPicturePath As String = ""
    Private pisOldMultimediaPath As String = ""
    Private pisOldSoundPath As String = ""
    ''' <summary>
    ''' DisplayToolTips is a String, unlike the Boolean display flags below, so callers must convert
    ''' it themselves.
    ''' </summary>
    Private pisDisplayToolTips As String = ""
    ''' <summary>
    ''' These four flags are independent of each other and of the String fields, so setting one
    ''' never changes another.
    ''' </summary>
    Private pibShowSpelling As Boolean
    Private pibShowGrammatical As Boolean
    Private pibDisplayVerticalScrollBar As Boolean
    Private pibDisplayScreenTips As Boolean
    ''' <summary>
    ''' NumberParagraph has no range, so negative values, Integer.MinValue and Integer.MaxValue are
    ''' stored and returned unchanged.
    ''' </summary>
    Private piiNumberParagraph As Integer = 0

    ''' <summary>
    ''' Each path property is a direct pass-through: Get returns exactly what Set last stored, so
    ''' after Set(Nothing) the getter yields Nothing rather than the initial empty string.
    ''' </summary>
    Public Property OldDefaultPath() As String
        Get
            Return pisOldDefaultPath
        End Get
        Set(ByVal value As String)
            pisOldDefaultPath = value
        End Set
    End Property

    Public Property OldTemplatePath() As String
        Get
            Return pisOldTemplatePath
        End Get
        Set(ByVal value As String)
            pisOldTemplatePath = value
        End Set
    End Property

    ''' <summary>
    ''' The properties are declared in a different order from the fields, with sound before
    ''' multimedia and picture, but each reads and writes only its own same-named field.
    ''' </summary>
    Public Property OldSoundPath() As String
        Get
            Return pisOldSoundPath
        End Get
        Set(ByVal value As String)
            pisOldSoundPath = value
        End Set
    End Property


    Public Property OldMultimediaPath() As String
        Get
            Return pisOldMultimediaPath
        End Get
        Set(ByVal value As String)
            pisOldMultimediaPath = value
        End Set
    End Property


    Public Property OldPicturePath() As String
        Get
            Return pisOldPicturePath
        End Get
        Set(ByVal value As String)
            pisOldPicturePath = value
        End Set
    End Property


    ''' <summary>
    ''' The text is kept verbatim, with no case or whitespace normalisation, so "True" and "true"
    ''' stay distinct values.
    ''' </summary>
    Public Property DisplayToolTips() As String
        Get
            Return pisDisplayToolTips
        End Get
        Set(ByVal value As String)
            pisDisplayToolTips = value
        End Set
    End Property


    Public Property ShowSpelling() As Boolean
        Get
            Return pibShowSpelling
        End Get
        Set(ByVal value As Boolean)
            pibShowSpelling = value
        End Set
    End Property

    Public Property ShowGrammatical() As Boolean
        Get
            Return pibShowGrammatical
        End Get
        Set(ByVal value As Boolean)
            pibShowGrammatical = value
        End Set
    End Property

    Public Property DisplayVerticalScrollBar() As Boolean
        Get
            Return pibDisplayVerticalScrollBar
        End Get
        Set(ByVal value As Boolean)
            pibDisplayVerticalScrollBar = value
        End Set
    End Property

    ''' <summary>
    ''' DisplayScreenTips is stored apart from DisplayToolTips, and setting either leaves the other
    ''' untouched.
    ''' </summary>
    Public Property DisplayScreenTips() As Boolean
        Get
            Return pibDisplayScreenTips
        End Get
        Set(ByVal value As Boolean)
            pibDisplayScreenTips = value
        End Set
    End Property

    Public Property NumberParagraph() As Integer
        Get
            Return piiNumberParagraph
        End Get
        Set(ByVal value As Integer)
            piiNumberParagraph = value
        End Set
    End Property
End Class
End Namespace
