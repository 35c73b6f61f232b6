Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits
Namespace Global.TelbeFen.Mediaplus.Components.Office.V2013.Word
Public Class ResourceManager

    Public Enum Bookmarks
        MacNeice
        OBrien
        Yeats
    End Enum

    ''' <summary>
    ''' This is shared by every caller in the process and holds whatever value was last assigned.
    ''' </summary>
    Private Shared _processid As Integer

    ''' <summary>
    ''' posLangue must be a valid index into the resource's semicolon list, as for every getter in
    ''' this class.
    ''' </summary>
    Public Shared Function GetTitleStyle(ByVal posLangue As Integer) As String

        Return GetLocalResource(AssignedUnits.My.Resources.CommonResources.STYLE_TITLE_NAME, posLangue)

    End Function

    Public Shared Function GetTitleCharStyle(ByVal posLangue As Integer) As String

        Return GetLocalResource(AssignedUnits.My.Resources.CommonResources.STYLE_TITLECHAR_NAME, posLangue)

    End Function

    Public Shared Function GetNormalStyle(ByVal posLangue As Integer) As String

        Return GetLocalResource(AssignedUnits.My.Resources.CommonResources.STYLE_NORMAL_NAME, posLangue)

    End Function

    ''' <summary>
    ''' Gets or sets current session processId
    ''' </summary>
    ''' <value>current Word.Application processId</value>
    ''' <returns>current Word.Application processId</returns>
    Public Shared Property processId() As Integer
        Get
            Return _processid
        End Get
        Set(value As Integer)
            _processid = value
        End Set
    End Property

    Public Shared Function GetQuickAccessToolbar(ByVal posLangue As Integer) As String

        Return GetLocalResource(AssignedUnits.My.Resources.CommonResources.TOOLBAR_QUICKACCESS, posLangue)

    End Function

    Public Shared Function GetWordHelp(ByVal posLangue As Integer) As String

        Return GetLocalResource(AssignedUnits.My.Resources.CommonResources.WORD_HELP, posLangue)

    End Function


    Public Shared Function GetDialogFindReplaceTitle(ByVal posLangue As Integer) As String

        Return GetLocalResource(AssignedUnits.My.Resources.CommonResources.DIALOG_FINDREPLACE_TITLE, posLangue)

    End Function

    Public Shared Function GetLastAction(ByVal posLangue As Integer) As String

        Return GetLocalResource(AssignedUnits.My.Resources.CommonResources.TOOL_LASTACTION_NAME, posLangue)

    End Function

    Public Shared Function GetCantUndoTool(ByVal posLangue As Integer) As String

        Return GetLocalResource(AssignedUnits.My.Resources.CommonResources.TOOL_CANTUNDO_NAME, posLangue)

    End Function

    Public Shared Function GetNewDocumentName(ByVal posLangue As Integer) As String

        Return GetLocalResource(AssignedUnits.My.Resources.CommonResources.DOCUMENT_NEW_DOCUMENT_NAME, posLangue)

    End Function

    ''' <summary>
    ''' Each resource holds one entry per language, separated by semicolons, and posLangue picks one
    ''' by zero-based index: "A;B;C" with 1 gives "B". An index outside the list throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Private Shared Function GetLocalResource(ByVal resxValue As String, ByVal posLangue As Integer) As String

        Dim values As String() = resxValue.Split(";"c)

        Return values(posLangue)

    End Function

End Class
End Namespace
