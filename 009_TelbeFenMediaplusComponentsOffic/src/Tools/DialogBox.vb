Imports System.Runtime.InteropServices

Namespace Tools

    ''' <summary>
    ''' Boîtes de dialogue de Word : trouve et ferme la boîte « Rechercher et remplacer » que
    ''' l'utilisateur a laissée ouverte sur la fenêtre principale de Word, et met une fenêtre au
    ''' premier plan (API Windows).
    ''' </summary>
    Public Class DialogBox

        Private Const GW_OWNER As Integer = 4
        Private Const WM_CLOSE As Integer = &H10
        ''' <summary>Classe Windows des boîtes de dialogue.</summary>
        Private Const DIALOG_CLASS As String = "#32770"

        Private Declare Auto Function FindWindowEx Lib "user32.dll" (ByVal hwndParent As IntPtr, ByVal hwndChildAfter As IntPtr, ByVal lpszClass As String, ByVal lpszWindow As String) As IntPtr
        Private Declare Auto Function GetWindow Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal wCmd As Integer) As IntPtr
        Private Declare Auto Function IsWindowVisible Lib "user32.dll" (ByVal hwnd As IntPtr) As Boolean
        Private Declare Auto Function PostMessage Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
        Private Declare Auto Function SetForegroundWindow Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean

        ''' <summary>
        ''' Ressources de l'unité en cours, fixées par PreInit.CommonTasks avant toute boîte.
        ''' </summary>
        Public Shared Property getResources As Client.Plugin.Base.V1.ResourceManager

        ''' <summary>
        ''' Les boîtes « Rechercher et remplacer » visibles (titre dans la langue de Word) dont la
        ''' fenêtre de Word est propriétaire.
        ''' </summary>
        Private Function getFindReplaceDialogs(ByVal hwndApplication As IntPtr) As List(Of IntPtr)
            Dim dialogs As New List(Of IntPtr)
            Dim title As String = Global.TelbeFen.Mediaplus.Components.Office.V2013.Word.ResourceManager.GetDialogFindReplaceTitle(My.Component.ApplicationManager.GetUILanguage())
            Dim hwnd As IntPtr = FindWindowEx(IntPtr.Zero, IntPtr.Zero, DIALOG_CLASS, title)
            While hwnd <> IntPtr.Zero
                If GetWindow(hwnd, GW_OWNER) = hwndApplication AndAlso IsWindowVisible(hwnd) Then
                    dialogs.Add(hwnd)
                End If
                hwnd = FindWindowEx(IntPtr.Zero, hwnd, DIALOG_CLASS, title)
            End While
            Return dialogs
        End Function

        ''' <summary>
        ''' Vrai si la boîte « Rechercher et remplacer » est ouverte sur la fenêtre de Word.
        ''' </summary>
        Public Function isFindReplaceDialogBoxOpened(ByVal hwndApplication As IntPtr) As Boolean
            TraceHelp.DebutTrace("DialogBox", "isFindReplaceDialogBoxOpened")
            Dim opened As Boolean = getFindReplaceDialogs(hwndApplication).Count > 0
            TraceHelp.FinTrace("DialogBox", "isFindReplaceDialogBoxOpened", opened.ToString)
            Return opened
        End Function

        ''' <summary>
        ''' Ferme la boîte « Rechercher et remplacer » ouverte sur la fenêtre de Word.
        ''' </summary>
        Public Sub CloseFindReplaceDialogBox(ByVal hwndApplication As IntPtr)
            TraceHelp.DebutTrace("DialogBox", "CloseFindReplaceDialogBox")
            For Each hwnd As IntPtr In getFindReplaceDialogs(hwndApplication)
                PostMessage(hwnd, WM_CLOSE, IntPtr.Zero, IntPtr.Zero)
            Next
            TraceHelp.FinTrace("DialogBox", "CloseFindReplaceDialogBox")
        End Sub

        ''' <summary>
        ''' Met la fenêtre au premier plan.
        ''' </summary>
        Public Sub setForeGroundHwnd(ByVal lHandle As IntPtr)
            SetForegroundWindow(lHandle)
        End Sub

    End Class

End Namespace
