Imports System.Text
Imports System.Runtime.InteropServices
Imports TelbeFen.Common.Exceptions

Namespace Tools

    ''' <summary>
    ''' Fenêtres de Windows (user32) : recherche, premier plan et fermeture des boîtes de
    ''' dialogue de PowerPoint et des fenêtres qu'il ouvre.
    ''' </summary>
    Public Class DialogBox

        ''' <summary>
        ''' Declare Auto lets the runtime choose the ANSI or Unicode entry point, and passing
        ''' Nothing for either FindWindow argument makes that argument match any window.
        ''' </summary>
        Private Declare Auto Function FindWindow Lib "user32.dll" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
        Private Declare Auto Function FindWindowEx Lib "user32.dll" (ByVal parentHandle As IntPtr, ByVal childAfter As IntPtr, ByVal lclassName As String, ByVal windowTitle As String) As IntPtr
        Private Declare Auto Function SetForegroundWindow Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean
        Private Declare Auto Function IsWindowVisible Lib "user32.dll" (ByVal hwnd As IntPtr) As Boolean
        Private Declare Auto Function GetWindowText Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal lpString As StringBuilder, ByVal cch As Integer) As Integer
        Private Declare Auto Function GetClassName Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Integer) As Integer
        Private Declare Auto Function SendMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer
        Private Declare Auto Function GetWindowThreadProcessId Lib "user32.dll" (ByVal hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
        ''' <summary>
        ''' EnumWindows calls the delegate once per top-level window and stops early only when the
        ''' delegate returns False.
        ''' </summary>
        Private Declare Auto Function EnumWindows Lib "user32.dll" (ByVal lpEnumFunc As EnumWindowProcess, ByVal lParam As IntPtr) As Boolean
        Private Delegate Function EnumWindowProcess(ByVal Handle As IntPtr, ByVal Parameter As IntPtr) As Boolean

        ''' <summary>
        ''' SendMessage with this message asks the window to close, and the owning application may
        ''' still show a prompt or refuse.
        ''' </summary>
        Private Const WM_CLOSE As Integer = &H10

        ''' <summary>Boîte Rechercher/Remplacer de PowerPoint ouverte.</summary>
        Public Enum enuFindReplaceDialogBox
            nodialog = 0
            findDialog = 1
            replaceDialog = 2
        End Enum

        ''' <summary>
        ''' These numbers are set on the WindowsApplicationException thrown by the matching method,
        ''' so a logged number shows which method failed.
        ''' </summary>
        Friend Enum enuExceptionNumber
            DialogBox_setForeGroundHwnd = 74532312
            DialogBox_CloseWindows = 74532313
        End Enum

        ''' <summary>Ressources de l'AU en cours (titres des boîtes de dialogue).</summary>
        Public Shared Property getResources As Client.Plugin.Base.V1.ResourceManager

        Public Function findHwndWindow(ByVal windowName As String, ByVal windowClass As String) As IntPtr
            ' The class comes first in the Win32 call, reversing this method's parameter order;
            ' the result is IntPtr.Zero when no window matches.
            Return FindWindow(windowClass, windowName)
        End Function

        Public Function findHwndWindowEx(ByVal parentHandle As IntPtr, ByVal windowName As String, ByVal windowClass As String) As IntPtr
            ' Searching starts at the first child because childAfter is zero, and an empty title
            ' becomes Nothing so any title matches; only the first matching child is returned.
            Return FindWindowEx(parentHandle, IntPtr.Zero, windowClass, If(windowName = "", Nothing, windowName))
        End Function

        Public Sub setForeGroundHwnd(ByVal parentHandle As IntPtr)
            Tracehelp.DebutTrace("DialogBox", "setForeGroundHwnd")
            Try
                ' The Boolean result is not checked, so a refused foreground request passes
                ' silently and only a thrown exception reaches the Catch.
                SetForegroundWindow(parentHandle)
            Catch ex As Exception
                Dim auex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction DialogBox.setForeGroundHwnd pour la ramener une fenêtre au premier plan", ex)
                auex.ErrorNumber = enuExceptionNumber.DialogBox_setForeGroundHwnd
                Trace.TraceError("Error : " & auex.ToString())
                ' FinTrace runs before the rethrow so the DebutTrace entry is closed on the error
                ' path too.
                Tracehelp.FinTrace("DialogBox", "setForeGroundHwnd")
                Throw auex
            End Try
            Tracehelp.FinTrace("DialogBox", "setForeGroundHwnd")
        End Sub

        ''' <summary>Vrai quand une fenêtre visible de cette classe porte ce titre.</summary>
        Public Function IsWindowOpened(ByVal windowClass As String, ByVal caption As String) As Boolean
            Dim hwnd As IntPtr = FindWindow(windowClass, caption)
            ' AndAlso skips IsWindowVisible when no window was found.
            Return hwnd <> IntPtr.Zero AndAlso IsWindowVisible(hwnd)
        End Function

        Public Function IsVisibleWindow(ByVal hwnd As IntPtr) As Boolean
            Return IsWindowVisible(hwnd)
        End Function

        ''' <summary>Vrai quand une fenêtre de Word a ce document pour titre.</summary>
        Public Function IsWordDocumentOpened(ByVal fileName As String) As Boolean
            ' The match is a lower-case substring test, e.g. "C:\x\Rapport.docx" gives "rapport",
            ' which matches the title "Rapport - Word"; an empty name matches every Word window.
            Dim name As String = IO.Path.GetFileNameWithoutExtension(fileName).ToLower()
            Return TopWindows(Function(h) WindowClass(h) = "OpusApp" AndAlso WindowText(h).ToLower().Contains(name)).Count > 0
        End Function

        ''' <summary>Boîte Rechercher ou Remplacer ouverte dans le processus de cette fenêtre.</summary>
        Public Function hasFindReplaceDialogBoxOpened(ByVal mainWindow As IntPtr) As enuFindReplaceDialogBox
            ' The first dialog carrying either caption decides the result, in the order
            ' EnumWindows reports windows, and the Replace caption is tested before Find for each
            ' window.
            For Each h As IntPtr In ProcessDialogs(mainWindow)
                Dim text As String = WindowText(h)
                ' getResources is shared and must be set before this call; captions are compared
                ' by exact, case-sensitive equality.
                If text = getResources.GetStringValue("Var_Caption_ReplaceDialog") Then Return enuFindReplaceDialogBox.replaceDialog
                If text = getResources.GetStringValue("Var_Caption_FindDialog") Then Return enuFindReplaceDialogBox.findDialog
            Next
            Return enuFindReplaceDialogBox.nodialog
        End Function

        Public Sub CloseFindReplaceDialogBox(ByVal mainWindow As IntPtr)
            Dim names As String() = {getResources.GetStringValue("Var_Caption_ReplaceDialog"), getResources.GetStringValue("Var_Caption_FindDialog")}
            ' The Where filter is lazy, and CloseWindows runs it to completion through ToList
            ' before sending any close message.
            CloseWindows(ProcessDialogs(mainWindow).Where(Function(h) names.Contains(WindowText(h))))
        End Sub

        ''' <summary>Ferme les fenêtres visibles du processus de PowerPoint autres que sa fenêtre principale.</summary>
        Public Sub CloseAllPowerPointWindows(ByVal mainWindow As IntPtr)
            ' Every visible top-level window of the process is closed, not only dialogs.
            CloseWindows(ProcessDialogs(mainWindow))
        End Sub

        ''' <summary>Ferme la boîte "Package pour CD-ROM" (et ses options) restée ouverte.</summary>
        Public Sub ClosePackageCDROMBdd(ByVal resources As Client.Plugin.Base.V1.ResourceManager)
            Dim names As String() = {resources.GetStringValue("Var_Caption_Options_CDROM"), resources.GetStringValue("Var_Caption_CDROM")}
            ' Both the options box and the main box are matched by title among top-level NUIDialog
            ' windows, so either one left open is closed.
            CloseWindows(TopWindows(Function(h) WindowClass(h) = "NUIDialog" AndAlso names.Contains(WindowText(h))))
        End Sub

        ''' <summary>Ferme le document Word ouvert par l'exercice.</summary>
        Public Sub CloseWordBdd(ByVal resources As Client.Plugin.Base.V1.ResourceManager)
            ' This uses the same lower-case substring rule as IsWordDocumentOpened, so each Word
            ' window whose title contains the destination file name receives a close request.
            Dim name As String = IO.Path.GetFileNameWithoutExtension(resources.GetStringValue("File_DestinationName_1")).ToLower()
            CloseWindows(TopWindows(Function(h) WindowClass(h) = "OpusApp" AndAlso WindowText(h).ToLower().Contains(name)))
        End Sub

        Private Sub CloseWindows(ByVal windows As IEnumerable(Of IntPtr))
            Try
                ' ToList fixes the set of windows before the first close, so windows closing
                ' during the loop do not change which handles are visited.
                For Each h As IntPtr In windows.ToList()
                    ' The SendMessage result is ignored; a window that declines to close raises no
                    ' error.
                    SendMessage(h, WM_CLOSE, IntPtr.Zero, IntPtr.Zero)
                Next
            Catch ex As Exception
                Dim auex As New WindowsApplicationException("Une erreur est survenue durant la fermeture des fenêtres", ex)
                auex.ErrorNumber = enuExceptionNumber.DialogBox_CloseWindows
                Trace.TraceError("Error : " & auex.ToString())
                Throw auex
            End Try
        End Sub

        ''' <summary>Fenêtres visibles du processus de la fenêtre principale, elle exceptée.</summary>
        Private Function ProcessDialogs(ByVal mainWindow As IntPtr) As List(Of IntPtr)
            Dim pid As Integer
            ' The process id of the main window fills pid through the ByRef parameter, and every
            ' enumerated window is compared against it.
            GetWindowThreadProcessId(mainWindow, pid)
            Return TopWindows(Function(h)
                                  Dim owner As Integer
                                  GetWindowThreadProcessId(h, owner)
                                  ' The main window is excluded, and hidden windows are skipped,
                                  ' so only visible windows of the same process remain.
                                  Return owner = pid AndAlso h <> mainWindow AndAlso IsWindowVisible(h)
                              End Function)
        End Function

        Private Function TopWindows(ByVal match As Func(Of IntPtr, Boolean)) As List(Of IntPtr)
            Dim found As New List(Of IntPtr)
            ' The lambda adds to the captured list and always returns True, so every top-level
            ' window is tested; EnumWindows returns only after the enumeration ends, so the list
            ' is complete when returned.
            EnumWindows(Function(h, p)
                            If match(h) Then found.Add(h)
                            Return True
                        End Function, IntPtr.Zero)
            Return found
        End Function

        Private Function WindowText(ByVal h As IntPtr) As String
            ' Titles longer than the 256-character buffer are truncated, so such a window would
            ' not equal a longer expected caption.
            Dim sb As New StringBuilder(256)
            GetWindowText(h, sb, sb.Capacity)
            Return sb.ToString()
        End Function

        Private Function WindowClass(ByVal h As IntPtr) As String
            Dim sb As New StringBuilder(256)
            ' Window class names are limited to 256 characters, so this buffer holds any class
            ' name.
            GetClassName(h, sb, sb.Capacity)
            Return sb.ToString()
        End Function

    End Class

End Namespace
