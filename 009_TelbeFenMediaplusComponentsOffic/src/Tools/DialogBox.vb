Imports System.Runtime.InteropServices

Namespace Tools

    ''' <summary>
    ''' Boîtes de dialogue de Word : met une fenêtre au premier plan (API Windows).
    ''' </summary>
    Public Class DialogBox

        Private Declare Auto Function SetForegroundWindow Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean

        ''' <summary>
        ''' Ressources de l'unité en cours, fixées par PreInit.CommonTasks avant toute boîte.
        ''' </summary>
        Public Shared Property getResources As Client.Plugin.Base.V1.ResourceManager

        ''' <summary>
        ''' Met la fenêtre au premier plan.
        ''' </summary>
        Public Sub setForeGroundHwnd(ByVal lHandle As IntPtr)
            SetForegroundWindow(lHandle)
        End Sub

    End Class

End Namespace
