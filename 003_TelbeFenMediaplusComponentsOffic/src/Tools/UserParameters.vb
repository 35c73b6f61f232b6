' Holds a user's settings as read-write properties, each passing straight through to its private
' field with no validation or change notification: a default file path, tooltip settings and the
' Excel comment display mode.
Imports TelbeFen.Common.Exceptions

Namespace Tools
Public Class UserParameters

    Private pisInitialDefaultFilePath As String = ""
    Private piiShowToolTips As Integer = 0
    Private pisDisplayToolTips As String = ""
    ''' <summary>
    ''' Has no initializer, so it keeps the enum's default value until CommentStatus is set.
    ''' </summary>
    Private pieCommentStatus As Global.Microsoft.Office.Interop.Excel.XlCommentDisplayMode

    ''' <summary>
    ''' Sets nothing, so a new instance starts with empty strings and zero.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Property InitialDefaultFilePath() As String
        Get
            Return pisInitialDefaultFilePath
        End Get
        Set(ByVal value As String)
            pisInitialDefaultFilePath = value
        End Set
    End Property

    Public Property ShowToolTips() As Integer
        Get
            Return piiShowToolTips
        End Get
        Set(ByVal value As Integer)
            piiShowToolTips = value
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

    Public Property CommentStatus() As Global.Microsoft.Office.Interop.Excel.XlCommentDisplayMode
        Get
            Return pieCommentStatus
        End Get
        Set(ByVal value As Global.Microsoft.Office.Interop.Excel.XlCommentDisplayMode)
            pieCommentStatus = value
        End Set
    End Property

End Class
End Namespace
