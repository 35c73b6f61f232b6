' Defines the private error numbers, one per lifecycle phase or check, that the phase methods
' attach to the exceptions they wrap, numbered consecutively.
Partial Class AU3x8210
#Region "Private Enumerations"
    Private Enum enuExceptionNumber
        AU3x8210_PreInit_Error = 74521423
        AU3x8210_Init_Error = 74521424
        AU3x8210_InitComplete_Error = 74521425
        AU3x8210_PreTest_Error = 74521426
        AU3x8210_Test_Error = 74521427
        AU3x8210_TestComplete_Error = 74521428
        AU3x8210_IsFirstTab2CmModified_Error = 74521429
    End Enum
#End Region
End Class
