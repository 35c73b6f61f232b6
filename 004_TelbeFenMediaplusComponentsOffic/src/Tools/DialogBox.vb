Imports System.Runtime.InteropServices
Imports System.Text

Namespace Tools

    ''' <summary>
    ''' Boîtes de dialogue d'Access : trouve et ferme la boîte « Rechercher et remplacer » que
    ''' l'utilisateur a laissée ouverte sur la fenêtre principale d'Access (API Windows).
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

        ''' <summary>
        ''' The visible dialog windows owned by the application's main window: Find and Replace is
        ''' the one Access opens there.
        ''' </summary>
        Private Function getFindReplaceDialogs(ByVal hwndApplication As IntPtr) As List(Of IntPtr)
            Dim dialogs As New List(Of IntPtr)
            ' Sans fenêtre principale, aucune boîte de dialogue ne lui appartient.
            If hwndApplication = IntPtr.Zero Then Return dialogs
            Dim hwnd As IntPtr = FindWindowEx(IntPtr.Zero, IntPtr.Zero, DIALOG_CLASS, Nothing)
            While hwnd <> IntPtr.Zero
                If GetWindow(hwnd, GW_OWNER) = hwndApplication AndAlso IsWindowVisible(hwnd) Then
                    dialogs.Add(hwnd)
                End If
                hwnd = FindWindowEx(IntPtr.Zero, hwnd, DIALOG_CLASS, Nothing)
            End While
            Return dialogs
        End Function

        ''' <summary>
        ''' Vrai si la boîte « Rechercher et remplacer » est ouverte sur la fenêtre d'Access.
        ''' </summary>
        Public Function hasFindReplaceDialogBoxOpened(ByVal hwndApplication As IntPtr) As Boolean
            TraceHelp.DebutTrace("DialogBox", "hasFindReplaceDialogBoxOpened")
            Dim opened As Boolean = getFindReplaceDialogs(hwndApplication).Count > 0
            TraceHelp.FinTrace("DialogBox", "hasFindReplaceDialogBoxOpened", opened.ToString)
            Return opened
        End Function

        ''' <summary>
        ''' Ferme la boîte « Rechercher et remplacer » ouverte sur la fenêtre d'Access.
        ''' </summary>
        Public Sub CloseFindReplaceDialogBox(ByVal hwndApplication As IntPtr)
            TraceHelp.DebutTrace("DialogBox", "CloseFindReplaceDialogBox")
            For Each hwnd As IntPtr In getFindReplaceDialogs(hwndApplication)
                PostMessage(hwnd, WM_CLOSE, IntPtr.Zero, IntPtr.Zero)
            Next
            TraceHelp.FinTrace("DialogBox", "CloseFindReplaceDialogBox")
        End Sub

    End Class

End Namespace
