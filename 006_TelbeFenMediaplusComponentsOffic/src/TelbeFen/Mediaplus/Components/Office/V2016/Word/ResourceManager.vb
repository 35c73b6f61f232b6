' Looks up language-specific names (styles, quick access toolbar, help, dialog title, last action,
' new document name) by taking one entry from a semicolon-separated resource string, chosen by the
' posLangue index. Every public getter hands a different CommonResources string to
' GetLocalResource and returns its result unchanged. A shared process id property and an enum are
' also exposed, and neither takes part in the lookups.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits
Namespace Global.TelbeFen.Mediaplus.Components.Office.V2016.Word

    Public Class ResourceManager

#Region "Variables"

        ''' <summary>
        ''' Shared, so a single value is seen by every caller in the process; it is 0 until
        ''' processId is set.
        ''' </summary>
        Private Shared _processid As Integer
#End Region

#Region "Enums"
        ''' <summary>
        ''' Values run from 0 to 2; nothing in this class reads them.
        ''' </summary>
        Public Enum Bookmarks
            MacNeice = 0
            OBrien = 1
            Yeats = 2
        End Enum

#End Region

#Region "Functions Public Shared Read Only"

        Public Shared Function GetTitleStyle(posLangue As Int32) As String
            Return ResourceManager.GetLocalResource(AssignedUnits.My.Resources.CommonResources.STYLE_TITLE_NAME, posLangue)
        End Function

        Public Shared Function GetTitleCharStyle(posLangue As Int32) As String
            Return ResourceManager.GetLocalResource(AssignedUnits.My.Resources.CommonResources.STYLE_TITLECHAR_NAME, posLangue)
        End Function

        Public Shared Function GetNormalStyle(posLangue As Int32) As String
            Return ResourceManager.GetLocalResource(AssignedUnits.My.Resources.CommonResources.STYLE_NORMAL_NAME, posLangue)
        End Function

        Public Shared Function GetQuickAccessToolbar(posLangue As Int32) As String
            Return ResourceManager.GetLocalResource(AssignedUnits.My.Resources.CommonResources.TOOLBAR_QUICKACCESS, posLangue)
        End Function

        Public Shared Function GetWordHelp(posLangue As Int32) As String
            Return ResourceManager.GetLocalResource(AssignedUnits.My.Resources.CommonResources.WORD_HELP, posLangue)
        End Function

#End Region

#Region "Properties"

        Public Shared Property processId() As Integer
            Set(value As Integer)
                _processid = value
            End Set
            Get
                Return _processid
            End Get
        End Property

#End Region

#Region "Internationnalisation"
        Public Shared Function GetDialogFindReplaceTitle(posLangue As Int32) As String
            Return ResourceManager.GetLocalResource(AssignedUnits.My.Resources.CommonResources.DIALOG_FINDREPLACE_TITLE, posLangue)
        End Function

        Public Shared Function GetLastAction(posLangue As Int32) As String
            Return ResourceManager.GetLocalResource(AssignedUnits.My.Resources.CommonResources.TOOL_LASTACTION_NAME, posLangue)
        End Function

        Public Shared Function GetNewDocumentName(posLangue As Int32) As String
            Return ResourceManager.GetLocalResource(AssignedUnits.My.Resources.CommonResources.DOCUMENT_NEW_DOCUMENT_NAME, posLangue)
        End Function

#End Region

        ''' <summary>
        ''' Splits on ';' and returns entry posLangue, so a resource "a;b;c" with posLangue 1 gives
        ''' "b". posLangue must be from 0 to the entry count minus 1, or an IndexOutOfRangeException
        ''' is thrown, and entries are returned untrimmed.
        ''' </summary>
        Private Shared Function GetLocalResource(resxValue As String, posLangue As Int32) As String
            Dim resxValues() As String = resxValue.Split(";"c)
            Return resxValues(posLangue)
        End Function

    End Class

End Namespace
