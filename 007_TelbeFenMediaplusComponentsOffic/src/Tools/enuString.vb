Namespace Tools
    ''' <summary>
    ''' Clés des chaînes de ressources d'une AU : le nom d'un membre (ToString) est la clé lue
    ''' par GetStringValue.
    ''' </summary>
    Public Enum enuString
        File_SourceName_1
        File_DestinationName_1
        Var_SlideMasterFinal
        Var_UntagedLayout
        Html_Response_SRF
        Html_Response_B
        Html_Response_C
    End Enum
End Namespace
