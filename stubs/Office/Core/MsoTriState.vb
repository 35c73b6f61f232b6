' Stand-in for Office's shared object model (Microsoft.Office.Core): Office can't run here.
Namespace Global.Microsoft.Office.Core

    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
        msoCTrue = 1
        msoTriStateMixed = -2
        msoTriStateToggle = -3
    End Enum

End Namespace
