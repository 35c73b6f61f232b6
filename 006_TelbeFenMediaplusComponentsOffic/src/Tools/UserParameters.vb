' Holds a snapshot of Word user settings as plain fields behind get/set properties, with no
' validation and no side effects on Word. In _AUModel, PreInit gets an instance from
' SaveUserParameters, and Init passes it to SaveParamDocument. TestComplete then passes it to
' RestoreParamDocument and RestoreUserParameters, so the values stored at save time are the ones
' restored. DisplayToolTips and disableBootToOfficeStart are typed String, so whatever text a
' caller stores comes back unchanged. WdViewType comes from the Word interop library imported
' here.
Imports Microsoft.Office.Interop.Word

Namespace Tools

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Class to hold the user parameters
    ''' </summary>
    ''' <remarks></remarks>
    ''' ----------------------------------------------------------------------------
    Public Class UserParameters

#Region " Variables "

        ''' <summary>
        ''' String fields with an initializer start as empty strings rather than Nothing, so a
        ''' getter read before any set returns an empty string.
        ''' </summary>
        Private pisInitialDefaultFilePath As String = String.Empty
        Private pisOldTemplatePath As String = ""

        ''' <summary>
        ''' Typed String, so the value is kept as text with no conversion.
        ''' </summary>
        Private pisDisplayToolTips As String = ""

        ''' <summary>
        ''' Boolean fields have no initializer and stay False until a caller sets them.
        ''' </summary>
        Private pibShowSpelling As Boolean
        Private pibShowGrammatical As Boolean

        Private pibDisplayVerticalScrollBar As Boolean
        Private pibDisplayScreenTips As Boolean

        ''' <summary>
        ''' Backing field for DefaultEnvelopeSize; the field name and the property name differ.
        ''' </summary>
        Private pisDefaultSize As String = ""
        Private pisUserAddress As String = ""
        Private pisSqlSecurity As String = ""
        Private pibShowPicturePlaceHolder As Boolean

        Private pisUserInitials As String = String.Empty
        Private pisUserName As String = String.Empty

        ''' <summary>
        ''' Backs MailingLabelDefaultLabelName.
        ''' </summary>
        Private pisDefaultLabelName As String = String.Empty
        ''' <summary>
        ''' Backs MailMergeMainDocumentType and starts at 0.
        ''' </summary>
        Private piiMainDocumentType As Int32 = 0

        ''' <summary>
        ''' This flag and the two visibility flags below follow the same pattern: False until set.
        ''' </summary>
        Private _isTaskPaneThesaurusVisible As Boolean

        Private _isTaskPaneResearchVisible As Boolean

        Private _isPanelInformationVisible As Boolean

        ''' <summary>
        ''' Starts at the zero value of WdViewType until InitialViewType is set.
        ''' </summary>
        Private _initialViewType As WdViewType

        ''' <summary>
        ''' Has no initializer, so disableBootToOfficeStart returns Nothing until it is set, unlike
        ''' the other string fields.
        ''' </summary>
        Private pisDisableBootToOfficeStart As String

        ''' <summary>
        ''' Backs WarnBeforeSavingPrintingSendingMarkup; False until set.
        ''' </summary>
        Private pibWarnBeforeSavingPrintingSendingMarkup As Boolean

#End Region

#Region " Properties "
        ''' <summary>
        ''' Plain pass-through; nothing else happens when the value changes.
        ''' </summary>
        Public Property WarnBeforeSavingPrintingSendingMarkup() As Boolean

            Get
                Return pibWarnBeforeSavingPrintingSendingMarkup
            End Get

            Set(value As Boolean)
                pibWarnBeforeSavingPrintingSendingMarkup = value
            End Set

        End Property

        ''' <summary>
        ''' Visual Basic resolves names without regard to case, so the lower-case first letter does
        ''' not matter to VB callers, though reflection or serialization by name sees it as written.
        ''' </summary>
        Public Property disableBootToOfficeStart() As String
            Get
                Return pisDisableBootToOfficeStart
            End Get
            Set(value As String)
                ' Accepts Nothing as well as any text.
                pisDisableBootToOfficeStart = value
            End Set
        End Property

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Get or set the initial default file path
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Public Property InitialDefaultFilePath() As String
            Get
                ' Returned as stored, with no check that the path exists or is well-formed.
                Return pisInitialDefaultFilePath
            End Get
            Set(value As String)
                ' Any string is accepted, including an empty one.
                pisInitialDefaultFilePath = value
            End Set
        End Property

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Get or set the user template path
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Public Property OldTemplatePath() As String
            Get
                ' Returns only what a caller last stored; nothing here reads Word's own template
                ' setting.
                Return pisOldTemplatePath
            End Get
            Set(value As String)
                pisOldTemplatePath = value
            End Set
        End Property

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Get or set the display tool tips
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Public Property DisplayToolTips() As String
            Get
                ' Returns the text last stored, or an empty string before any set.
                Return pisDisplayToolTips
            End Get
            Set(value As String)
                pisDisplayToolTips = value
            End Set
        End Property

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Get or set the Option CheckSpelling boolean
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Public Property ShowSpelling() As Boolean
            Get
                ' Only records a value; reading or setting it does not change Word's spelling
                ' option.
                Return pibShowSpelling
            End Get
            Set(value As Boolean)
                pibShowSpelling = value
            End Set
        End Property

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Get or set the Option CheckGrammar boolean
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Public Property ShowGrammatical() As Boolean
            Get
                ' Like ShowSpelling, this is only a stored flag and has no effect on Word from
                ' here.
                Return pibShowGrammatical
            End Get
            Set(value As Boolean)
                pibShowGrammatical = value
            End Set
        End Property

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Get or set the App View VerticalScrollBar boolean
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Public Property DisplayVerticalScrollBar() As Boolean
            Get
                ' A record only; this class never touches the scroll bar itself.
                Return pibDisplayVerticalScrollBar
            End Get
            Set(value As Boolean)
                pibDisplayVerticalScrollBar = value
            End Set
        End Property

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Get or set the App View ShowScreenTips boolean
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Public Property DisplayScreenTips() As Boolean
            Get
                Return pibDisplayScreenTips
            End Get
            Set(value As Boolean)
                ' Stored as given, with no event raised.
                pibDisplayScreenTips = value
            End Set
        End Property

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Get or set the DefaultEnvelopeSize
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Public Property DefaultEnvelopeSize() As String
            Get
                ' Returns pisDefaultSize, the only place that field is read.
                Return pisDefaultSize
            End Get
            Set(value As String)
                pisDefaultSize = value
            End Set
        End Property

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Get or set the UserAddress
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Public Property UserAddress() As String
            Get
                ' Kept exactly as stored; nothing trims or splits it.
                Return pisUserAddress
            End Get
            Set(value As String)
                pisUserAddress = value
            End Set
        End Property


        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Get or set the SqlSecurity value
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Public Property SqlSecurity() As String
            Get
                ' Typed String, so any text is accepted without checking it against a set of
                ' allowed values.
                Return pisSqlSecurity
            End Get
            Set(value As String)
                pisSqlSecurity = value
            End Set
        End Property

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Get or set ShowPicturePlaceHolder boolean value
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Public Property ShowPicturePlaceHolder() As Boolean
            Get
                ' False until set.
                Return pibShowPicturePlaceHolder
            End Get
            Set(value As Boolean)
                pibShowPicturePlaceHolder = value
            End Set
        End Property

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Get or set UserInitials
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Public Property UserInitials() As String
            Get
                ' Stored independently of UserName; nothing derives initials from the name.
                Return pisUserInitials
            End Get
            Set(value As String)
                pisUserInitials = value
            End Set
        End Property

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Get or set UserName
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Public Property UserName() As String
            Get
                ' Returns an empty string before any set.
                Return pisUserName
            End Get
            Set(value As String)
                pisUserName = value
            End Set
        End Property

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Get or set MailingLabelDefaultLabelName
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Public Property MailingLabelDefaultLabelName() As String
            Get
                ' Returns pisDefaultLabelName, which is an empty string until set.
                Return pisDefaultLabelName
            End Get
            Set(value As String)
                pisDefaultLabelName = value
            End Set
        End Property

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Get or set MailMergeMainDocumentType
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Public Property MailMergeMainDocumentType() As Int32
            Get
                Return piiMainDocumentType
            End Get
            Set(value As Int32)
                ' Any Int32 is accepted, including zero and negative values, since there is no
                ' range check.
                piiMainDocumentType = value
            End Set
        End Property

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets or sets a value indicating whether [is task pane thesaurus visible].
        ''' </summary>
        ''' Value to know if the TaskPaneThesaurus is visible
        ''' ----------------------------------------------------------------------------
        Public Property IsTaskPaneThesaurusVisible() As Boolean
            Get
                ' Like the two flags below, a plain record with no event raised on change.
                Return _isTaskPaneThesaurusVisible
            End Get
            Set(value As Boolean)
                _isTaskPaneThesaurusVisible = value
            End Set
        End Property

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets or sets a value indicating whether [is task pane research visible].
        ''' </summary>
        ''' Value to know if the TaskPaneResearch is visible
        ''' ----------------------------------------------------------------------------
        Public Property IsTaskPaneResearchVisible() As Boolean
            Get
                Return _isTaskPaneResearchVisible
            End Get
            Set(value As Boolean)
                _isTaskPaneResearchVisible = value
            End Set
        End Property

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets or sets a value indicating whether [is panel information visible].
        ''' </summary>
        ''' Value to know if the PanelInformation is visible
        ''' ----------------------------------------------------------------------------
        Public Property IsPanelInformationVisible() As Boolean
            Get
                Return _isPanelInformationVisible
            End Get
            Set(value As Boolean)
                _isPanelInformationVisible = value
            End Set
        End Property

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets or sets the initial type of the view.
        ''' </summary>
        ''' Value to know which is the initial view type
        ''' ----------------------------------------------------------------------------
        Public Property InitialViewType() As WdViewType
            Get
                ' Returns the stored WdViewType without checking that it is a defined member.
                Return _initialViewType
            End Get
            Set(value As WdViewType)
                _initialViewType = value
            End Set
        End Property

#End Region
    End Class

End Namespace
