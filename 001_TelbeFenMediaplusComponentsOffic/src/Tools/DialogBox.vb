' Automates dialog windows of the application process returned by
' My.Component.ApplicationManager.getProcess through Win32 calls. It collects that process's
' top-level thread windows and the descendants of a parent handle, sorts out modal ones by style
' bits and title, and then reads or drives their controls by sending messages. GetChildWindows and
' EnumWindow share a list passed through a GCHandle. The List predicates read two instance fields,
' the exclusion list and the searched title, which must be filled before the Find/FindAll calls
' that use them. Control lookups walk sibling chains with GetWindow and match text through GetText
' after removing '&' accelerator marks, while arrangeIcons moves three list-view items by staging
' their positions in memory allocated inside the application process.
Option Explicit On

Imports System.Text
Imports System.Runtime.InteropServices
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook
Imports TelbeFen.Common.Exceptions
Imports System.Threading


Namespace Tools

    Public Class DialogBox


        ''' <summary>
        ''' Two instance fields read by the List predicates, which receive only a handle.
        ''' listModalDialogsTeniExclude holds lower-cased title fragments from the
        ''' var_dialogboxnames resource. titleWindow holds the trimmed title that getHwndWindow sets
        ''' just before findTitleWindow or findExactTitleWindow run.
        ''' </summary>
        Private listModalDialogsTeniExclude As New List(Of String)(), titleWindow As String
        ''' <summary>
        ''' GetWindow takes enuWindowCommand values: GW_CHILD and then repeated GW_HWNDNEXT walk a
        ''' parent's direct children in z-order, and the zero handle returned after the last sibling
        ''' ends each control loop below.
        ''' </summary>
        Private Declare Auto Function GetWindow Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal wCmd As Int32) As IntPtr
        Private Declare Auto Function GetWindowText Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal lpString As StringBuilder, ByVal cch As Integer) As Integer
        Private Declare Auto Function GetWindowTextLength Lib "user32.dll" (ByVal hwnd As IntPtr) As Integer
        Private Declare Auto Function GetWindowLong Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer
        Private Declare Auto Function IsWindowVisible Lib "user32.dll" (ByVal hwnd As IntPtr) As Boolean
        ''' <summary>
        ''' GetParent is declared with an Integer handle, so getParentHwnd narrows the IntPtr with
        ''' ToInt32 before calling it.
        ''' </summary>
        Private Declare Auto Function GetParent Lib "user32.dll" (ByVal hWnd As Integer) As IntPtr
        ''' <summary>
        ''' Two overloads: the IntPtr lParam form serves plain messages, and the StringBuilder form
        ''' lets WM_GETTEXT write into a marshalled text buffer.
        ''' </summary>
        Private Declare Auto Function SendMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer
        Private Declare Auto Function SendMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As StringBuilder) As Integer
        Private Declare Auto Function SetForegroundWindow Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean
        Private Declare Auto Function FindWindow Lib "user32.dll" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
        Private Declare Auto Function FindWindowEx Lib "user32.dll" (ByVal parentHandle As IntPtr, _
                                                                     ByVal childAfter As IntPtr, _
                                                                     ByVal lclassName As String, _
                                                                     ByVal windowTitle As String) As IntPtr

        Private Declare Auto Function GetDesktopWindow Lib "user32.dll" () As IntPtr

        ''' <summary>
        ''' Writes the window class name into the builder; callers pass a capacity of 256 and
        ''' compare the result with names such as "#32770", "SysListView32" or "AfxWndW".
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="GetClassName", CharSet:=CharSet.Auto)>
        Private Shared Function GetClassName(ByVal hWnd As IntPtr, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Integer) As Integer
        End Function

        Private Declare Auto Function ShowWindow Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
        Private Declare Auto Function GetForegroundWindow Lib "user32.dll" () As IntPtr

        ''' <summary>
        ''' Calls the delegate for every descendant of the parent, at any depth, not only its direct
        ''' children.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="EnumChildWindows", CharSet:=CharSet.Auto)>
        Private Shared Function EnumChildWindows(ByVal hwndPArent As IntPtr, ByVal enumFunc As EnumWindowProcess, ByVal param As IntPtr) As Boolean
        End Function

        ''' <summary>
        ''' Calls the delegate for each top-level window owned by one thread; GetChildWindows uses
        ''' it to reach dialogs that are not children of the main window.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="EnumThreadWindows", CharSet:=CharSet.Auto)>
        Private Shared Function EnumThreadWindows(ByVal dwThreadId As UInt32, ByVal lpfn As EnumWindowProcess, ByVal lParam As IntPtr) As Boolean
        End Function

        <DllImport("user32.dll", EntryPoint:="GetWindowThreadProcessId", CharSet:=CharSet.Auto)>
        Private Shared Function GetWindowThreadProcessId(ByVal hWnd As IntPtr, ByRef lpdwProcessId As Integer) As IntPtr
        End Function

        'Variables used to arrang icons in screen desktop
        Private Const LVM_FIRST = &H1000
        Private Const LVM_GETITEMCOUNT = LVM_FIRST + 4
        Private Const LVM_SETITEMPOSITION = (LVM_FIRST + 15)
        Private Const LVM_GETITEMPOSITION = (LVM_FIRST + 16)
        Private Const LVM_SETITEMPOSITION32 = LVM_FIRST + 49
        Private Const WM_COMMAND = &H111
        Private Const IDM_TOGGLEAUTOARRANGE = &H7081
        ''' <summary>
        ''' Declared with a ByRef POINTAPI buffer, so each call copies exactly one x/y pair between
        ''' this process and the address that arrangeIcons allocates with VirtualAllocEx.
        ''' </summary>
        Private Declare Function ReadProcessMemory Lib "kernel32.dll" (ByVal hProcess As IntPtr, ByVal lpBaseAddress As IntPtr, ByRef lpBuffer As POINTAPI, ByVal nSize As Integer, ByRef lpNumberOfBytesWritten As Integer) As Integer
        Private Declare Function WriteProcessMemory Lib "kernel32.dll" (ByVal hProcess As IntPtr, ByVal lpBaseAddress As IntPtr, ByRef lpBuffer As POINTAPI, ByVal nSize As Integer, ByRef lpNumberOfBytesWritten As Integer) As Integer
        Public Declare Function OpenProcess Lib "kernel32.dll" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As IntPtr
        Public Declare Function VirtualAllocEx Lib "kernel32.dll" (ByVal hProcess As IntPtr, ByVal lpAddress As Integer, ByVal dwSize As Integer, ByVal flAllocationType As Integer, ByVal flProtect As Integer) As IntPtr
        Public Declare Function VirtualFreeEx Lib "kernel32.dll" (ByVal hProcess As IntPtr, ByVal lpAddress As IntPtr, ByVal dwSize As Integer, ByVal dwFreeType As Integer) As Integer
        Public Declare Function CloseHandle Lib "kernel32.dll" (ByVal hObject As IntPtr) As Integer
        ''' <summary>
        ''' Access rights requested by OpenProcess in arrangeIcons: VM operation for
        ''' VirtualAllocEx/VirtualFreeEx, and read and write for the point copies. PROCESS_VM_READ
        ''' (&amp;H10) is also the message value that closeWindow sends.
        ''' </summary>
        Const PROCESS_VM_OPERATION = &H8
        Const PROCESS_VM_READ = &H10
        Const PROCESS_VM_WRITE = &H20
        ''' <summary>
        ''' Commit and reserve together give a usable read/write page in one VirtualAllocEx call;
        ''' MEM_RELEASE frees it and requires a size of 0.
        ''' </summary>
        Const MEM_COMMIT = &H1000
        Const MEM_RESERVE = &H2000
        Const MEM_RELEASE As Integer = &H8000
        Const PAGE_READWRITE = &H4

        ''' <summary>
        ''' Point layout that the list-view position messages use: two 32-bit Integers. Len
        ''' therefore gives 8 bytes, which is the size allocated and copied in arrangeIcons.
        ''' </summary>
        Private Structure POINTAPI
            Dim x As Integer
            Dim y As Integer
        End Structure

        Private Enum enuWindowCommand
            GW_HWNDFIRST = 0
            GW_HWNDLAST = 1
            GW_HWNDNEXT = 2
            GW_HWNDPREV = 3
            GW_OWNER = 4
            GW_CHILD = 5
            GW_ENABLEDPOPUP = 6
        End Enum
        ''' <summary>
        ''' Declared As Long so WS_POPUP (&amp;H80000000L) stays a positive 64-bit value.
        ''' GetWindowLong returns a signed Integer, which modalWindow widens into a Long with sign
        ''' extension. A style of &amp;H94C80000 becomes &amp;HFFFFFFFF94C80000, and ANDing it with
        ''' &amp;H80000000 still leaves &amp;H80000000, which is non-zero, so the popup bit is
        ''' detected.
        ''' </summary>
        Private Enum enuWindowMessage As Long
            GWL_STYLE = (-16)
            WS_EX_DLGMODALFRAME = &H1
            GWL_EXSTYLE = (-20)
            WM_CLOSE = &H10
            WM_GETTEXT = 13
            WM_SETTEXT = 12
            WS_POPUP = &H80000000L
        End Enum


        ''' <summary>
        ''' showHwndWindow passes these values unchanged as ShowWindow's nCmdShow argument.
        ''' </summary>
        Public Enum enuWindowShowStyle
            Hide = 0
            ShowNormal = 1
            ShowMinimized = 2
            ShowMaximized = 3
        End Enum

        ''' <summary>
        ''' ErrorNumber set on the WindowsApplicationException that wraps any other exception in the
        ''' matching method. A WindowsApplicationException raised inside that method is rethrown
        ''' unchanged after the exit trace, so it keeps its own number.
        ''' </summary>
        Friend Enum enuExceptionNumber
            DialogBox_closeWindow = 42506867
            DialogBox_getHwndWindow = 42506868
            DialogBox_GetText = 42506869
            DialogBox_isCheckedOption = 42506870
            DialogBox_isCheckedPrintWorkingDays = 42506871
            DialogBox_isMemoPrintSyle = 42506872
            DialogBox_SetCheckState = 42506873
            DialogBox_setForeGroundHwnd = 42506874
            DialogBox_UncheckPrintWorkingDays = 42506875
        End Enum

        ''' <summary>
        ''' Constant that represents the checkState of a CommandButton
        ''' </summary>
        ''' <remarks></remarks>
        Private Enum enuCheckState
            UNCHECKED = 0       ' Initial / unchecked state; button is released.
            CHECKED = 1         ' Checked state; button has been checked.
            INDETERMINATE = 2   ' Third state(requires the AllowGrayed property be set to True); button is grayed.
        End Enum

#Region "Window Enum Process"


        ''' <summary>
        ''' Callback shape for EnumChildWindows and EnumThreadWindows: the handle found plus the
        ''' caller's parameter, here a GCHandle pointer to a List(Of IntPtr). Returning True
        ''' continues the enumeration and False stops it.
        ''' </summary>
        Delegate Function EnumWindowProcess(ByVal Handle As IntPtr, ByVal Parameter As IntPtr) As Boolean

        ''' <summary>
        ''' Reports whether the application's main window has a visible modal dialog that is not on
        ''' the exclusion list. The exclusion list is rebuilt only when the resource value is not
        ''' the literal "null"; otherwise the list left by an earlier call, or the empty initial
        ''' one, is used. Refresh comes before MainWindowHandle because a Process object caches that
        ''' handle.
        ''' </summary>
        Function hasDialogBoxOpened() As Boolean
            TraceHelp.DebutTrace(Me.GetType.ToString, "hasDialogBoxOpened")
            ' Entries are split on ';' and lower-cased so that findExcludeDialogBox can match
            ' without regard to case; "Imprimer;Rappel" gives {"imprimer", "rappel"}.
            Dim sListModalDialogs() As String = My.Component.Resources.AuResources.GetStringValue("var_dialogboxnames").Split(";")

            If My.Component.Resources.AuResources.GetStringValue("var_dialogboxnames") <> "null" Then

                listModalDialogsTeniExclude = New List(Of String)()
                For i As Integer = 0 To sListModalDialogs.Length - 1 Step 1
                    listModalDialogsTeniExclude.Add(sListModalDialogs(i).ToLower())
                Next
            End If


            My.Component.ApplicationManager.getProcess.Refresh()
            Return hasChildModalWindows(My.Component.ApplicationManager.getProcess.MainWindowHandle)
        End Function
        ''' <summary>
        ''' True only when at least one visible modal child exists and at least one of them matches
        ''' no exclusion fragment. With modal titles "Imprimer" and "Enregistrer sous" and
        ''' exclusions {"imprimer"}, TrueForAll fails on the second title, so the result is True;
        ''' with only "Imprimer" open, the result is False. A zero parent handle gives False.
        ''' </summary>
        Function hasChildModalWindows(ByVal ParentHandle As IntPtr) As Boolean
            If Not ParentHandle = IntPtr.Zero Then

                Dim childsWindows As List(Of IntPtr) = GetChildWindows(ParentHandle).FindAll(AddressOf modalWindow)
                If childsWindows.Count > 0 Then
                    If Not childsWindows.TrueForAll(AddressOf findExcludeDialogBox) Then
                        Return True
                    End If
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Description : Find if hwnd : windowStyle = 50000001 & windowExStyle = 441 | windowStyle = 14C80000 & windowExStyle = D
        ''' Class code is ThunderDFrame for word, powerpoint, and thunderRT6FormDC for Excel
        ''' </summary>
        ''' <param name="lptr"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function modalWindow(ByVal lptr As IntPtr) As Boolean
            ' For a visible window, the WS_EX_DLGMODALFRAME extended style alone marks it modal;
            ' otherwise a WS_POPUP style with a non-empty title does. A popup without a title
            ' gives False, and so does a hidden window. A visible window with neither bit also
            ' gives False, because it reaches End Function, which returns the Boolean default.
            Dim windowStyle As Long, windowExStyle As Long
            Dim sTitle As String

            Dim ownerHwnd As IntPtr
            If IsWindowVisible(lptr) Then

                ' on récuperer le style de la fenêtre de notre applications WINWORD
                '(WS_VISIBLE ou WS_GROUP ou WS_SYSMENU ou WS_BORDER)
                windowExStyle = GetWindowLong(lptr, enuWindowMessage.GWL_EXSTYLE)
                If Convert.ToBoolean(windowExStyle And enuWindowMessage.WS_EX_DLGMODALFRAME) Then
                    Return True
                Else

                    windowStyle = GetWindowLong(lptr, enuWindowMessage.GWL_STYLE)

                    If Convert.ToBoolean(windowStyle And enuWindowMessage.WS_POPUP) Then

                        'Search for application modal window
                        sTitle = GetText(lptr)

                        If sTitle <> "" Then

                            Return True
                        Else
                            Return False
                        End If
                    End If

                End If


            Else

                Return False

            End If


        End Function

        ''' <summary>
        ''' Gathers handles into one list. When lookInThreads is True, it first adds the top-level
        ''' windows of every thread of the application process, then all descendants of
        ''' ParentHandle. The list reaches the native callback through a GCHandle so EnumWindow can
        ''' recover it from the IntPtr parameter. The Finally frees that handle even when an
        ''' enumeration throws, since an allocated GCHandle keeps the list alive. Handles keep
        ''' enumeration order, which matters to getHwndWindow because Find returns the first match.
        ''' </summary>
        Public Function GetChildWindows(ByVal ParentHandle As IntPtr, Optional lookInThreads As Boolean = True) _
                        As List(Of IntPtr)
            '<-------------------------
            '    *******************************************
            '   * Cette fonction permet de retourner tous les handles des
            '    dialogbox du processus de la DialogBox parent

            '    (ex enumChildWindows(...))
            '  *****************************************
            '----------------------------------->
            Dim result As New List(Of IntPtr)
            Dim listHandle As GCHandle = GCHandle.Alloc(result)
            Try
                If lookInThreads Then
                    ' Thread windows are added first, so they come before the parent's descendants
                    ' in the list.
                    For Each obj As ProcessThread In My.Component.ApplicationManager.getProcess.Threads
                        EnumThreadWindows(CUInt(obj.Id), AddressOf EnumWindow, GCHandle.ToIntPtr(listHandle))
                    Next
                End If
                EnumChildWindows(ParentHandle, AddressOf EnumWindow, GCHandle.ToIntPtr(listHandle))
            Finally
                If listHandle.IsAllocated Then
                    listHandle.Free()
                End If

            End Try
            Return result
        End Function

        ''' <summary>
        ''' Recovers the list from the GCHandle, appends each handle and returns True to keep
        ''' enumerating. If the target is Nothing, the function reaches End Function without a
        ''' Return, yields False and so stops the enumeration.
        ''' </summary>
        Private Function EnumWindow(ByVal Handle As IntPtr, ByVal Parameter As IntPtr) As Boolean
            '<-------------------------
            '    *******************************************
            '   * Cette fonction permet de retourner tous les handles des
            '    dialogbox du processus de la DialogBox parent

            '    (ex enumChildWindows(...))
            '  *****************************************
            '----------------------------------->
            Dim result As List(Of IntPtr) = DirectCast(GCHandle.FromIntPtr(Parameter).Target, List(Of IntPtr))

            If result IsNot Nothing Then
                result.Add(Handle)

                Return True
            End If
        End Function
        ''' <summary>
        ''' Ferme les boîtes de dialogue exclues ; True quand au moins une a été fermée.
        ''' </summary>
        Function closeExcludeDialogBox(ByVal ParentHandle As IntPtr) As Boolean
            ' Closes every visible modal child whose title contains an exclusion fragment and
            ' returns True when at least one was closed. The exclusion list is cleared first here,
            ' so a "null" resource value leaves it empty and nothing gets closed.
            Dim childsWindows As List(Of IntPtr) = GetChildWindows(ParentHandle).FindAll(AddressOf modalWindow)
            If Not childsWindows Is Nothing Then
                Dim sListModaulDialogs() As String = My.Component.Resources.AuResources.GetStringValue("var_dialogboxnames").Split(";")
                listModalDialogsTeniExclude = New List(Of String)()
                If My.Component.Resources.AuResources.GetStringValue("var_dialogboxnames") <> "null" Then

                    For i As Integer = 0 To sListModaulDialogs.Length - 1 Step 1
                        listModalDialogsTeniExclude.Add(sListModaulDialogs(i).ToLower())
                    Next

                End If
                Dim childsWindowsCloseExclude As List(Of IntPtr) = childsWindows.FindAll(AddressOf findExcludeDialogBox)

                ' closeWindow waits 500 ms for each window, so closing three dialogs blocks the
                ' caller for about 1.5 s.
                childsWindowsCloseExclude.ForEach(AddressOf closeWindow)
                Return childsWindowsCloseExclude.Count > 0
            End If
            Return False
        End Function

        ''' <summary>
        ''' Case-insensitive substring test of the window text against each fragment, fetching the
        ''' text again for every fragment; an empty exclusion list gives False.
        ''' </summary>
        Private Function findExcludeDialogBox(ByVal handle As IntPtr) As Boolean

            For Each item As String In listModalDialogsTeniExclude
                If GetText(handle).ToLower().Contains(item) Then
                    Return True
                End If
            Next
            Return False
        End Function
        '*************************************
#End Region

        ''' <summary>
        ''' Finds the first child of parentHandle whose text, with '&amp;' removed, contains
        ''' sTextDialog. It then sends message 391 to the next sibling in z-order, the control
        ''' placed after that label, and returns True only when the reply is 0. It returns False
        ''' when no child text matches. A label "&amp;Style :" matches sTextDialog "Style" because
        ''' "Style :" contains it.
        ''' </summary>
        Public Function isMemoPrintStyle(ByVal parentHandle As IntPtr, ByVal sTextDialog As String) As Boolean
            Dim ResultMemo As Integer
            Dim ResultHWDN As IntPtr, eTextDialog As String = ""
            Dim wParam As New IntPtr(0)
            Dim lParam As New IntPtr(0)
            Dim NameButton As String = ""
            TraceHelp.DebutTrace("DialogBox", "isMemoPrintStyle")
            Try
                ResultHWDN = GetWindow(parentHandle, enuWindowCommand.GW_CHILD)
                While (ResultHWDN.ToInt32 <> 0)
                    If GetText(ResultHWDN).Replace("&", "").Contains(sTextDialog) Then
                        Dim hWndButtonStyle As IntPtr = GetWindow(ResultHWDN, enuWindowCommand.GW_HWNDNEXT)
                        ResultMemo = SendMessage(hWndButtonStyle, 391, wParam, lParam)
                        If ResultMemo = 0 Then Return True Else Return False
                    End If
                    ResultHWDN = GetWindow(ResultHWDN, enuWindowCommand.GW_HWNDNEXT)
                End While
            Catch Ex As WindowsApplicationException
                TraceHelp.FinTrace("DialogBox", "isMemoPrintStyle")
                Throw
            Catch ex As Exception
                Dim auex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction DialogBox.isMemoPrintStyle pour la vérification de l'élément sélectionné dans la boite de dialogue d'impression", ex)
                Trace.TraceError("Error : " & auex.ToString())
                TraceHelp.FinTrace("DialogBox", "isMemoPrintStyle")
                auex.ErrorNumber = enuExceptionNumber.DialogBox_isMemoPrintSyle
                Throw auex
            End Try
            TraceHelp.FinTrace("DialogBox", "isMemoPrintStyle")
            Return False
        End Function

        ''' <summary>
        ''' Scans the direct children of parentHandle for the first one whose text without '&amp;'
        ''' contains sNameOption, and sends message 240 to it. A reply of 1, the value of
        ''' enuCheckState.CHECKED, gives True, while 0 or 2 (INDETERMINATE) give False. Only the
        ''' first matching child is examined, so a checked control further along the chain is not
        ''' seen.
        ''' </summary>
        Public Function isCheckedOption(ByVal parentHandle As IntPtr, ByVal sNameOption As String) As Boolean
            Dim ResultMemo As Integer, eTextDialog As String = ""
            Dim wParam As New IntPtr(0)
            Dim lParam As New IntPtr(0)
            Dim NameButton As String = ""
            TraceHelp.DebutTrace("DialogBox", "isCheckedOption")
            Try
                Dim ResultHWDN As IntPtr = GetWindow(parentHandle, enuWindowCommand.GW_CHILD)
                While (ResultHWDN.ToInt32 <> 0)
                    If GetText(ResultHWDN).Replace("&", "").Contains(sNameOption) Then
                        'lire le message pour confirmer sur la case à cocher est coché
                        ResultMemo = SendMessage(ResultHWDN, 240, wParam, lParam)
                        If ResultMemo = 1 Then
                            Return True
                        Else
                            Return False
                        End If

                    End If

                    ResultHWDN = GetWindow(ResultHWDN, enuWindowCommand.GW_HWNDNEXT)

                End While
            Catch Ex As WindowsApplicationException
                TraceHelp.FinTrace("DialogBox", "isCheckedOption")
                Throw
            Catch ex As Exception
                Dim auex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction DialogBox.isCheckedOption pour la vérification de l'état de la case à cocher dans une boite de dialogue", ex)
                Trace.TraceError("Error : " & auex.ToString())
                TraceHelp.FinTrace("DialogBox", "isCheckedOption")
                auex.ErrorNumber = enuExceptionNumber.DialogBox_isCheckedOption
                Throw auex
            End Try
            TraceHelp.FinTrace("DialogBox", "isCheckedOption")
            Return False
        End Function

        Public Sub CkeckOption(ByVal windowHandle As IntPtr)
            SetCheckState(windowHandle, enuCheckState.CHECKED)
        End Sub

        Public Sub UnckeckOption(ByVal windowHandle As IntPtr)
            SetCheckState(windowHandle, enuCheckState.UNCHECKED)
        End Sub
        ''' <summary>
        ''' Sends message 241 with the enuCheckState value as wParam, so the control receives 0 or 1
        ''' from the two public wrappers; the reply is ignored.
        ''' </summary>
        Private Sub SetCheckState(ByVal windowHandle As IntPtr, ByVal checkState As enuCheckState)
            Try
                SendMessage(windowHandle, 241, checkState, IntPtr.Zero)
            Catch Ex As WindowsApplicationException
                TraceHelp.FinTrace("DialogBox", "SetCheckState")
                Throw
            Catch ex As Exception
                Dim auex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction DialogBox.SetCheckState pour définir de l'état de la case à cocher dans une boite de dialogue", ex)
                Trace.TraceError("Error : " & auex.ToString())
                TraceHelp.FinTrace("DialogBox", "SetCheckState")
                auex.ErrorNumber = enuExceptionNumber.DialogBox_SetCheckState
                Throw auex
            End Try
        End Sub


        Public Sub UncheckPrintWorkingDays(ByVal parentHandle As IntPtr, ByVal optionName As String)
            '
            'Une subroutine qui permet de décocher la case à cocher Imprimer s'il y a des jours ouvrés et confirmer avec le bouton OK 
            'appelé par la subroutine : APPTPrintInfos.echangeOutlook.auPrintInfo.printEndOfPrintDialogFromOutlook
            '

            Dim windowsTitle As StringBuilder = New StringBuilder(256)
            ' Both handles start at zero and are filled independently. Zero means not found, and
            ' each later action runs only when its handle is non-zero.
            Dim checkBuxUnCheckePrintWorkingDays As IntPtr = 0
            Dim okButtonHwnd As IntPtr = 0
            TraceHelp.DebutTrace("DialogBox", "UncheckPrintWorkingDays")
            Try
                ' The outer loop visits each direct child of parentHandle, and only children of
                ' class "#32770", the standard Windows dialog class, are searched one level
                ' deeper.
                Dim hwnd = GetWindow(parentHandle, enuWindowCommand.GW_CHILD)
                While (hwnd.ToInt32 <> 0)
                    GetClassName(hwnd, windowsTitle, 256)
                    If windowsTitle.ToString = "#32770" Then
                        Dim childHwnd As IntPtr = GetWindow(hwnd, enuWindowCommand.GW_CHILD)
                        ' The inner loop stops at the first control whose text matches either
                        ' optionName or "OK", so one #32770 container supplies at most one of the
                        ' two handles. The other must come from a later container, and a later
                        ' match of the same kind replaces an earlier one. If a container lists
                        ' "OK" before the option, only okButtonHwnd is set from it.
                        While (childHwnd.ToInt32 <> 0)
                            If GetText(childHwnd).Replace("&", "").Contains(optionName) Then
                                checkBuxUnCheckePrintWorkingDays = childHwnd
                                Exit While
                            Else
                                If GetText(childHwnd).Replace("&", String.Empty).Contains("OK") Then

                                    okButtonHwnd = childHwnd
                                    Exit While
                                End If


                            End If
                            childHwnd = GetWindow(childHwnd, enuWindowCommand.GW_HWNDNEXT)
                        End While
                    End If
                    hwnd = GetWindow(hwnd, enuWindowCommand.GW_HWNDNEXT)

                    ' Stops early once both handles are known; otherwise the walk ends at the last
                    ' sibling with whatever was found.
                    If checkBuxUnCheckePrintWorkingDays.ToInt32 <> 0 AndAlso okButtonHwnd.ToInt32 <> 0 Then
                        Exit While
                    End If
                End While
                ' The option is unchecked before message 245 goes to the OK control, so the new
                ' state is already set when the dialog is confirmed. If no OK control was found,
                ' the option is still unchecked but nothing is confirmed.
                If checkBuxUnCheckePrintWorkingDays.ToInt32 <> 0 Then
                    UnckeckOption(checkBuxUnCheckePrintWorkingDays)

                End If
                If okButtonHwnd.ToInt32 <> 0 Then
                    SendMessage(okButtonHwnd, 245, IntPtr.Zero, IntPtr.Zero)

                End If
            Catch Ex As WindowsApplicationException
                TraceHelp.FinTrace("DialogBox", "UncheckPrintWorkingDays")
                Throw
            Catch ex As Exception
                Dim auex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction DialogBox.UncheckPrintWorkingDays pour décocher une case à cocher dans la boite de dialogue d'impression", ex)
                Trace.TraceError("Error : " & auex.ToString())
                TraceHelp.FinTrace("DialogBox", "UncheckPrintWorkingDays")
                auex.ErrorNumber = enuExceptionNumber.DialogBox_UncheckPrintWorkingDays
                Throw auex
            End Try

        End Sub

        ''' <summary>
        ''' Tries each direct #32770 child of parentHandle in turn and returns True at the first one
        ''' where isCheckedOption finds a checked control matching sNameOption. isCheckedOption
        ''' stops at its first text match, so an unchecked match in one container still lets the
        ''' next container be tested. Returns False when no container qualifies.
        ''' </summary>
        Public Function isCheckedPrintWorkingDays(ByVal parentHandle As IntPtr, ByVal sNameOption As String) As Boolean
            Dim ResultMemo As Integer, eTextDialog As String = ""
            Dim wParam As New IntPtr(0)
            Dim lParam As New IntPtr(0)
            Dim windowsTitle As StringBuilder = New StringBuilder(256)
            Dim sTitle As String = ""
            Dim info As Int32
            TraceHelp.DebutTrace("DialogBox", "isCheckedPrintWorkingDays")
            Try
                Dim hwnd = GetWindow(parentHandle, enuWindowCommand.GW_CHILD)
                While (hwnd.ToInt32 <> 0)
                    info = GetClassName(hwnd, windowsTitle, 256)
                    If windowsTitle.ToString = "#32770" Then
                        If isCheckedOption(hwnd, sNameOption) Then
                            Return True
                        End If
                    End If
                    hwnd = GetWindow(hwnd, enuWindowCommand.GW_HWNDNEXT)
                End While
            Catch Ex As WindowsApplicationException
                TraceHelp.FinTrace("DialogBox", "isCheckedPrintWorkingDays")
                Throw
            Catch ex As Exception
                Dim auex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction DialogBox.isCheckedPrintWorkingDays pour la vérification de l'élément sélectionné dans la boite de dialogue d'impression", ex)
                Trace.TraceError("Error : " & auex.ToString())
                TraceHelp.FinTrace("DialogBox", "isCheckedPrintWorkingDays")
                auex.ErrorNumber = enuExceptionNumber.DialogBox_isCheckedPrintWorkingDays
                Throw auex
            End Try
            TraceHelp.FinTrace("DialogBox", "isCheckedPrintWorkingDays")
            Return False
        End Function

        ''' <summary>
        ''' Returns the first window whose title matches windowName, or IntPtr.Zero (what List.Find
        ''' gives when nothing matches). With parentHandle 0, the search starts from the
        ''' application's main window and also covers the top-level windows of its threads; with a
        ''' given parent, only that window's descendants are searched. isModalWindow keeps only
        ''' windows accepted by modalWindow.
        ''' </summary>
        Function getHwndWindow(ByVal windowName As String, _
                               ByVal isModalWindow As Boolean, _
                               Optional ByVal parentHandle As Integer = 0, _
                               Optional ByVal findExactTitle As Boolean = False, _
                               Optional ByVal windowClass As String = "") As IntPtr
            '
            'La fonction permettant de retourner le handle de la dialog box ;
            'Si le parentHandle est renseigné , c'est pour chercher le handle dans l'indentifiant de tous les process actifs.
            'Sinon, la recherche du handle se limite au processus en cours.
            '

            TraceHelp.DebutTrace("DialogBox", "getHwndWindow")
            Try
                Dim childsHandle As List(Of IntPtr)
                Dim _parentHandle As IntPtr
                If parentHandle = 0 Then
                    '
                    'On vérifie si le process de l'application est toujours là; si oui on récupère le handle de sa dialog box principal
                    '
                    If Not My.Component.ApplicationManager.getProcess Is Nothing Then
                        My.Component.ApplicationManager.getProcess.Refresh()
                    End If
                    _parentHandle = My.Component.ApplicationManager.getProcess.MainWindowHandle
                Else
                    _parentHandle = CType(parentHandle, IntPtr)
                End If
                '
                'On verifie si elle est une fenetre modal ; si non , on récupère toutes les sous dialog box 
                '

                If Not isModalWindow Then
                    If parentHandle = 0 Then
                        childsHandle = GetChildWindows(_parentHandle)
                    Else
                        childsHandle = GetChildWindows(_parentHandle, False)
                    End If
                Else
                    'si oui , on recupere toutes les sous dialog box modals
                    If parentHandle = 0 Then
                        childsHandle = GetChildWindows(_parentHandle).FindAll(AddressOf modalWindow)
                    Else
                        childsHandle = GetChildWindows(_parentHandle, False).FindAll(AddressOf modalWindow)
                    End If
                End If
                'On remet les espaces dans le titre de la fenetre cherchée en supprimant les espaces gauches et droites 
                'car on se base sur les titres des fenetres sans & ; et on supprime les espaces droites et gauches 
                'du GetText de WindowName car il se peut que le titre de la fenetre a des espaces supplémentaires.                         
                '
                titleWindow = windowName.Trim
                ' Une classe donnée ne garde que les fenêtres de cette classe
                If windowClass <> "" Then
                    ' The class filter compares without regard to case and runs before the title
                    ' match, so a title match in another class cannot hide a later window of the
                    ' requested class.
                    childsHandle = childsHandle.FindAll(Function(h) getWindowClassName(h).ToLower() = windowClass.ToLower())
                End If
                ' Both predicates read titleWindow, so it is set just before this point.
                ' windowName " Imprimer " becomes "Imprimer". A window titled "&Imprimer - Mémo"
                ' normalises to "imprimer - mémo", which contains "imprimer" and matches here, but
                ' it fails findExactTitleWindow.
                If Not findExactTitle Then
                    Return childsHandle.Find(AddressOf findTitleWindow)
                Else
                    Return childsHandle.Find(AddressOf findExactTitleWindow)

                End If
            Catch Ex As WindowsApplicationException
                TraceHelp.FinTrace("DialogBox", "getHwndWindow")
                Throw
            Catch ex As Exception
                Dim auex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction DialogBox.getHwndWindow pour la récupération du Handle d'une fenêtre", ex)
                Trace.TraceError("Error : " & auex.ToString())
                TraceHelp.FinTrace("DialogBox", "getHwndWindow")
                auex.ErrorNumber = enuExceptionNumber.DialogBox_getHwndWindow
                Throw auex
            End Try
        End Function


        ''' <summary>
        ''' Looks up the first title match through the other overload, using a partial title test
        ''' and no class filter, then accepts it only if its class equals windowClass without regard
        ''' to case. Only that first match is tested, so if it has another class the result is
        ''' IntPtr.Zero even when a later window would fit both. The other overload's windowClass
        ''' argument filters before the title match instead.
        ''' </summary>
        Public Function getHwndWindow(ByVal windowName As String, _
                             ByVal windowClass As String, _
                             ByVal isModalWindow As Boolean, _
                             Optional ByVal parentHandle As Integer = 0) As IntPtr

            TraceHelp.DebutTrace("DialogBox", "closeWindow")
            Try

                Dim windowHandle As IntPtr = getHwndWindow(windowName, isModalWindow, parentHandle)
                If Not windowHandle.ToInt32 = 0 Then
                    If getWindowClassName(windowHandle).ToLower() = windowClass.ToLower() Then
                        Return windowHandle
                    End If
                End If
                Return IntPtr.Zero
            Catch Ex As WindowsApplicationException
                TraceHelp.FinTrace("DialogBox", "closeWindow")
                Throw
            Catch ex As Exception
                Dim auex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction DialogBox.getHwndWindow pour la récupération du Handle d'une fenêtre", ex)
                Trace.TraceError("Error : " & auex.ToString())
                TraceHelp.FinTrace("DialogBox", "closeWindow")
                auex.ErrorNumber = enuExceptionNumber.DialogBox_getHwndWindow
                Throw auex
            End Try
        End Function

        ''' <summary>
        ''' Substring test: both texts lose '&amp;', are trimmed and lower-cased, and the window
        ''' must be visible, so a hidden window never matches even when its title does.
        ''' </summary>
        Private Function findTitleWindow(ByVal lptr As IntPtr) As Boolean
            If IsWindowVisible(lptr) Then
                If GetText(lptr).Replace("&", "").ToLower().Trim().Contains(titleWindow.Replace("&", "").Trim().ToLower) Then
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Same normalisation as findTitleWindow but requires equality, so "Imprimer" does not
        ''' match a window titled "Imprimer - Mémo".
        ''' </summary>
        Private Function findExactTitleWindow(ByVal lptr As IntPtr) As Boolean
            If IsWindowVisible(lptr) Then
                If GetText(lptr).Replace("&", "").ToLower.Trim = titleWindow.Replace("&", "").Trim.ToLower Then
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Sends a message whose value, &amp;H10 from PROCESS_VM_READ, equals
        ''' enuWindowMessage.WM_CLOSE, then blocks the calling thread for 500 ms. SendMessage waits
        ''' for the target window to process the message before the sleep starts.
        ''' </summary>
        Public Sub closeWindow(ByVal lPtr As IntPtr)

            Dim wParam As New IntPtr(0)
            Dim lParam As New IntPtr(0)

            TraceHelp.DebutTrace("DialogBox", "closeWindow")

            Try
                SendMessage(lPtr, PROCESS_VM_READ, wParam, lParam)
                Threading.Thread.Sleep(500)
            Catch Ex As WindowsApplicationException
                TraceHelp.FinTrace("DialogBox", "closeWindow")
                Throw
            Catch ex As Exception
                Dim auex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction DialogBox.closeWindow pour la fermeture d'une fenêtre à partir de son Handle", ex)
                Trace.TraceError("Error : " & auex.ToString())
                TraceHelp.FinTrace("DialogBox", "closeWindow")
                auex.ErrorNumber = enuExceptionNumber.DialogBox_closeWindow
                Throw auex
            End Try

            TraceHelp.FinTrace("DialogBox", "closeWindow")
        End Sub

        ''' <summary>
        ''' ShowWindow's Boolean tells whether the window was visible before the call, not whether
        ''' this call succeeded.
        ''' </summary>
        Public Function showHwndWindow(ByVal lptr As IntPtr, ByVal eState As enuWindowShowStyle) As Boolean
            Return ShowWindow(lptr, eState)
        End Function

        ''' <summary>
        ''' Handle de la fenêtre du bureau, racine des recherches de fenêtres
        ''' </summary>
        Public Function desktopWindow() As IntPtr
            Return GetDesktopWindow()
        End Function

        Public Function getForegroundHwnd() As IntPtr
            Return GetForegroundWindow()
        End Function

        ''' <summary>
        ''' Class names are at most 256 characters, which matches the buffer given here; the count
        ''' that GetClassName returns is not used.
        ''' </summary>
        Public Function getWindowClassName(ByVal lhwnd As IntPtr) As String
            Dim windowsClassName As StringBuilder = New StringBuilder(256)
            Dim info As Int32 = GetClassName(lhwnd, windowsClassName, 256)
            Return windowsClassName.ToString()
        End Function

        ''' <summary>
        ''' Reads a window's text in one of two ways. When GetWindowTextLength reports 0, it sends
        ''' WM_GETTEXT with wParam 256, the builder's capacity, and returns the trimmed result,
        ''' which can still be empty. Otherwise it sizes a buffer at length + 1 for the terminating
        ''' null and returns the text untrimmed; a length of 7 gives a capacity of 8, enough for all
        ''' seven characters. A handle whose 32-bit value is zero or negative returns an empty
        ''' string without any native call.
        ''' </summary>
        Public Function GetText(ByVal hWnd As System.IntPtr) As String
            Dim ResultHWND As Integer, wParam As New IntPtr(256)
            Dim byteMessage As New StringBuilder("", 256), eTextDialog As String = " "

            TraceHelp.DebutTrace("DialogBox", "GetText")

            Try
                If hWnd.ToInt32 <= 0 Then Return ""
                Dim TextLength = GetWindowTextLength(hWnd)
                If TextLength = 0 Then
                    ResultHWND = SendMessage(hWnd, enuWindowMessage.WM_GETTEXT, wParam, byteMessage)
                    eTextDialog = byteMessage.ToString.Trim
                    Return eTextDialog
                Else
                    Dim sb As New StringBuilder("", TextLength + 1)
                    GetWindowText(hWnd, sb, sb.Capacity)
                    Return sb.ToString
                End If
            Catch Ex As WindowsApplicationException
                TraceHelp.FinTrace("DialogBox", "GetText")
                Throw
            Catch ex As Exception
                Dim auex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction DialogBox.GetText pour la récupération du titre d'une fenêtre à partir de son Handle", ex)
                Trace.TraceError("Error : " & auex.ToString())
                TraceHelp.FinTrace("DialogBox", "GetText")
                auex.ErrorNumber = enuExceptionNumber.DialogBox_GetText
                Throw auex
            End Try


        End Function

        ''' <summary>
        ''' The Boolean that SetForegroundWindow returns is discarded, so a refused activation
        ''' raises nothing here.
        ''' </summary>
        Public Sub setForeGroundHwnd(ByVal parentHandle As IntPtr)
            TraceHelp.DebutTrace("DialogBox", "setForeGroundHwnd")
            Try

                SetForegroundWindow(parentHandle)

            Catch Ex As WindowsApplicationException
                TraceHelp.FinTrace("DialogBox", "setForeGroundHwnd")
                Throw
            Catch ex As Exception
                Dim auex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction DialogBox.setForeGroundHwnd pour la ramener une fenêtre au premier plan", ex)
                Trace.TraceError("Error : " & auex.ToString())
                TraceHelp.FinTrace("DialogBox", "setForeGroundHwnd")
                auex.ErrorNumber = enuExceptionNumber.DialogBox_setForeGroundHwnd
                Throw auex
            End Try
            TraceHelp.FinTrace("DialogBox", "setForeGroundHwnd")

        End Sub

        Public Function getParentHwnd(ByVal lptr As IntPtr) As IntPtr
            Return GetParent(lptr.ToInt32)
        End Function

        ''' <summary>
        ''' FindWindow searches the top-level windows for an exact class and title match and returns
        ''' zero when none matches.
        ''' </summary>
        Public Function findHwndWindow(ByVal windowName As String, ByVal windowClass As String) As IntPtr
            If Not My.Component.ApplicationManager.getProcess Is Nothing Then
                My.Component.ApplicationManager.getProcess.Refresh()
            End If
            Return FindWindow(windowClass, windowName)
        End Function


        ''' <summary>
        ''' FindWindowEx searches the direct children of parentHandle, or the top-level windows when
        ''' that handle is zero. Since childAfter is IntPtr.Zero, the search starts at the first
        ''' child, and only the first match is returned.
        ''' </summary>
        Public Function findHwndWindowEx(ByVal parentHandle As IntPtr, ByVal windowName As String, ByVal windowClass As String) As IntPtr
            If Not My.Component.ApplicationManager.getProcess Is Nothing Then
                My.Component.ApplicationManager.getProcess.Refresh()
            End If
            Return FindWindowEx(parentHandle, IntPtr.Zero, windowClass, windowName)
        End Function


        Public Function IsWindowVisibleHwnd(ByVal lptr As IntPtr) As Boolean
            Return IsWindowVisible(lptr)
        End Function


        Public Function sendHwndMessage(ByVal lptr As IntPtr, ByVal msg As Integer, ByVal wparam As IntPtr, ByVal lparam As IntPtr) As Integer
            Return SendMessage(lptr, msg, wparam, lparam)
        End Function

        ''' <summary>
        ''' Polls up to 10 times, 300 ms apart (about 3 seconds at most), for a visible
        ''' SysListView32 control among the descendants of the application's main window whose
        ''' parent has class "AfxWndW". Each attempt uses a fresh list and GCHandle. On success it
        ''' waits another 300 ms before returning the handle; after ten misses it returns
        ''' IntPtr.Zero.
        ''' </summary>
        Public Function getListIconHandle() As IntPtr

            Dim previousListHandle As List(Of IntPtr)


            For t As Integer = 1 To 10
                previousListHandle = New List(Of IntPtr)()
                Dim listHandle As GCHandle = GCHandle.Alloc(previousListHandle)
                EnumChildWindows(My.Component.ApplicationManager.getProcess.MainWindowHandle, AddressOf EnumWindow, GCHandle.ToIntPtr(listHandle))
                If listHandle.IsAllocated Then
                    listHandle.Free()
                End If
                For Each _handle As IntPtr In previousListHandle
                    If IsWindowVisibleHwnd(_handle) AndAlso _
                    getWindowClassName(_handle) = "SysListView32" _
                    AndAlso getWindowClassName(getParentHwnd(_handle)) = "AfxWndW" Then
                        Threading.Thread.Sleep(300)
                        Return _handle
                    End If
                Next
                Threading.Thread.Sleep(300)

            Next

            Return IntPtr.Zero

        End Function
        ''' <summary>
        ''' Moves list-view items 0, 1 and 2 by fixed offsets. The control reads and writes the
        ''' pointer given to its position messages in its own process, so the point is staged in an
        ''' 8-byte buffer allocated inside the application process. LVM_GETITEMPOSITION fills the
        ''' buffer, ReadProcessMemory copies it here, the offset is added, WriteProcessMemory puts
        ''' it back and LVM_SETITEMPOSITION32 applies it. Nothing happens when no list view is
        ''' found.
        ''' </summary>
        Public Sub arrangeIcons()
            Dim listIcon As IntPtr
            Dim Arr(0 To 2) As POINTAPI
            Dim pointer As IntPtr
            Dim hProcess As IntPtr
            Dim lenTmp As Integer
            Dim lpNumberOfBytesWritten As Integer
            listIcon = getListIconHandle()
            If Not listIcon = IntPtr.Zero Then
                ' Len of a POINTAPI is 8 (two 4-byte Integers), and that one buffer is reused for
                ' all three items.
                lenTmp = Len(Arr(0))
                ' bInheritHandle 0 keeps the handle out of child processes. The process id comes
                ' from the same getProcess whose main window holds the list view found above.
                hProcess = OpenProcess(PROCESS_VM_OPERATION Or PROCESS_VM_READ Or PROCESS_VM_WRITE, 0, My.Component.ApplicationManager.getProcess.Id)
                pointer = VirtualAllocEx(hProcess, 0, lenTmp, MEM_COMMIT Or MEM_RESERVE, PAGE_READWRITE)
                '
                ' Get a POINTAPI -> Arr(0)
                '
                SendMessage(listIcon, LVM_GETITEMPOSITION, New IntPtr(0), pointer)
                ReadProcessMemory(hProcess, pointer, Arr(0), lenTmp, lpNumberOfBytesWritten)
                ' Item 0 at (10, 20) moves to (210, 50); item 1 shifts by (+100, +140) and item 2
                ' by (+20, +80).
                Arr(0).x = Arr(0).x + 200
                Arr(0).y = Arr(0).y + 30
                ''
                '' Set the POINTAPI
                ''
                WriteProcessMemory(hProcess, pointer, Arr(0), lenTmp, lpNumberOfBytesWritten)
                SendMessage(listIcon, LVM_SETITEMPOSITION32, New IntPtr(0), pointer)
                ''
                '' Get a POINTAPI -> Arr(1)
                ''
                SendMessage(listIcon, LVM_GETITEMPOSITION, New IntPtr(1), pointer)
                ReadProcessMemory(hProcess, pointer, Arr(1), lenTmp, lpNumberOfBytesWritten)
                Arr(1).x = Arr(1).x + 100
                Arr(1).y = Arr(1).y + 140

                ''
                '' Set the POINTAPI
                ''
                WriteProcessMemory(hProcess, pointer, Arr(1), lenTmp, lpNumberOfBytesWritten)
                SendMessage(listIcon, LVM_SETITEMPOSITION32, New IntPtr(1), pointer)

                ''
                '' Get a POINTAPI -> Arr(2)
                ''
                SendMessage(listIcon, LVM_GETITEMPOSITION, New IntPtr(2), pointer)
                ReadProcessMemory(hProcess, pointer, Arr(2), lenTmp, lpNumberOfBytesWritten)

                Arr(2).x = Arr(2).x + 20
                Arr(2).y = Arr(2).y + 80

                ''
                '' Set the POINTAPI
                ''
                WriteProcessMemory(hProcess, pointer, Arr(2), lenTmp, lpNumberOfBytesWritten)
                SendMessage(listIcon, LVM_SETITEMPOSITION32, New IntPtr(2), pointer)
                ' MEM_RELEASE with size 0 frees the whole allocation, and the process handle from
                ' OpenProcess is then closed.
                VirtualFreeEx(hProcess, pointer, 0, MEM_RELEASE)
                CloseHandle(hProcess)

            End If
        End Sub


    End Class
End Namespace
