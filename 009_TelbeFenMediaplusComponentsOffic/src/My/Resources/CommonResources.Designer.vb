Namespace My.Resources

    ''' <summary>
    ''' Libellés de Word par langue (CommonResources.resx), lus par le ResourceManager du composant.
    ''' </summary>
    Friend Module CommonResources

        Private pioResourceManager As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If pioResourceManager Is Nothing Then
                    pioResourceManager = New Global.System.Resources.ResourceManager("TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.CommonResources", GetType(CommonResources).Assembly)
                End If
                Return pioResourceManager
            End Get
        End Property

        Friend ReadOnly Property STYLE_TITLE_NAME() As String
            Get
                Return ResourceManager.GetString("STYLE_TITLE_NAME")
            End Get
        End Property

        Friend ReadOnly Property STYLE_TITLECHAR_NAME() As String
            Get
                Return ResourceManager.GetString("STYLE_TITLECHAR_NAME")
            End Get
        End Property

        Friend ReadOnly Property STYLE_NORMAL_NAME() As String
            Get
                Return ResourceManager.GetString("STYLE_NORMAL_NAME")
            End Get
        End Property

        Friend ReadOnly Property TOOLBAR_QUICKACCESS() As String
            Get
                Return ResourceManager.GetString("TOOLBAR_QUICKACCESS")
            End Get
        End Property

        Friend ReadOnly Property WORD_HELP() As String
            Get
                Return ResourceManager.GetString("WORD_HELP")
            End Get
        End Property

        Friend ReadOnly Property DIALOG_FINDREPLACE_TITLE() As String
            Get
                Return ResourceManager.GetString("DIALOG_FINDREPLACE_TITLE")
            End Get
        End Property

        Friend ReadOnly Property TOOL_LASTACTION_NAME() As String
            Get
                Return ResourceManager.GetString("TOOL_LASTACTION_NAME")
            End Get
        End Property

        Friend ReadOnly Property TOOL_CANTUNDO_NAME() As String
            Get
                Return ResourceManager.GetString("TOOL_CANTUNDO_NAME")
            End Get
        End Property

        Friend ReadOnly Property DOCUMENT_NEW_DOCUMENT_NAME() As String
            Get
                Return ResourceManager.GetString("DOCUMENT_NEW_DOCUMENT_NAME")
            End Get
        End Property

    End Module

End Namespace
