Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base

Partial Friend Class AU3x8408


#Region "Enum"

  ''' <summary>
  ''' Defines consecutive integer error codes: only the first is set, so each later member is one
  ''' higher (Test_Error is 74521648), and inserting or reordering members shifts every later value.
  ''' </summary>
  Friend Enum enuExceptionNumber As Integer
    AU3x8408_PreInit_Error = 74521644
    AU3x8408_Init_Error
    AU3x8408_InitComplete_Error
    AU3x8408_PreTest_Error
    AU3x8408_Test_Error
    AU3x8408_TestComplete_Error
    AU3x8408_IsThemeCorrectlyModified_Error
  End Enum

#End Region

End Class
