' Holds user settings as a plain property bag: five previous folder paths, a tooltip setting kept
' as a string, four display and proofing switches, a paragraph number, and a template name exposed
' as Theme. Each property only reads or writes its backing field, with no validation or side
' effects. Values are therefore stored exactly as given, including Nothing or negative numbers.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Namespace Tools
Public Class UserParameters

    ''' <summary>
    ''' Path fields start as empty strings, so an unset path reads as "" rather than Nothing.
    ''' </summary>
    Private pisOldDefaultPath As String = ""
    Private pisOldTemplatePath As String = ""
    Private pisOldPicturePath As String = ""
    Private pisOldMultimediaPath As String = ""
    Private pisOldSoundPath As String = ""

    ''' <summary>
    ''' This setting is stored as text, unlike the Boolean DisplayScreenTips, so callers must agree
    ''' on its string form.
    ''' </summary>
    Private pisDisplayToolTips As String = ""

    ''' <summary>
    ''' These switches stay False until they are set.
    ''' </summary>
    Private pibShowSpelling As Boolean
    Private pibShowGrammatical As Boolean
    Private pibDisplayVerticalScrollBar As Boolean
    Private pibDisplayScreenTips As Boolean

    ''' <summary>
    ''' Starts at 0, and the setter enforces no range.
    ''' </summary>
    Private piiNumberParagraph As Int32 = 0
    Private pisTemplateName As String = ""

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

    Public Property DisplayScreenTips() As Boolean
        Get
            Return pibDisplayScreenTips
        End Get
        Set(ByVal value As Boolean)
            pibDisplayScreenTips = value
        End Set
    End Property

    Public Property NumberParagraph() As Int32
        Get
            Return piiNumberParagraph
        End Get
        Set(ByVal value As Int32)
            piiNumberParagraph = value
        End Set
    End Property

    ''' <summary>
    ''' Theme reads and writes pisTemplateName. There is no separate template name property, so both
    ''' names refer to the same value.
    ''' </summary>
    Public Property Theme() As String
        Get
            Return pisTemplateName
        End Get
        Set(ByVal value As String)
            pisTemplateName = value
        End Set
    End Property

End Class
End Namespace
