' Finds open folder windows and browser frame windows by window class and reads the location each
' one shows. Both enumerators walk top-level windows with FindWindow and then FindWindowEx, and
' pass each handle to ShellGetPath. ShellGetPath asks the window for a shared item list by
' message, clones it, and turns it into a file-system path. When no path results, it falls back to
' the window caption for folder windows, or to text read from inside the item list for other
' windows. VarPtr and StrPtr supply the addresses used by the raw memory copies.
Namespace Tools
Public Class Folder
    Public Structure SHITEMID
        Dim cb As Integer
        Dim abID As Byte
    End Structure
    ''' <summary>
    ''' Pairs the location read by ShellGetPath with the handle of the window it came from.
    ''' </summary>
    Public Structure Infos
        Dim Path As String
        Dim hwnd As Long
    End Structure
    Private Const TRANSLATEURL_FL_USE_DEFAULT_PROTOCOL As Integer = 2
    Private Const S_OK As Long = 0
    Private Const WM_USER As Integer = &H400
    ''' <summary>
    ''' Sent with this process's id as wParam; a nonzero reply is a shared block handle that
    ''' ShellGetPath locks, copies from and frees.
    ''' </summary>
    Private Const CWM_GETPATH As Integer = WM_USER + 12
    Private Const CWM_SETPATH As Long = WM_USER + 16
    ''' <summary>
    ''' GetVersionEx reads dwOSVersionInfoSize, so it is set from the marshaled size before the
    ''' call; the fixed 128-character string keeps that size constant.
    ''' </summary>
    Public Structure OSVERSIONINFO
        Dim dwOSVersionInfoSize As Integer
        Dim dwMajorVersion As Integer
        Dim dwMinorVersion As Integer
        Dim dwBuildNumber As Integer
        Dim dwPlatformId As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Dim szCSDVersion As String
    End Structure
    Public Declare Function GetVersionEx Lib "kernel32" Alias "GetVersionExA" (ByRef lpVersionInformation As OSVERSIONINFO) As Integer
    Public Declare Function PostMessage Lib "user32" Alias "PostMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Private Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hwnd As Integer, lpdwProcessId As Integer) As Integer
    Private Declare Function GetCurrentProcessId Lib "kernel32" () As Integer
    Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Private Declare Function GetWindowText Lib "user32.dll" Alias "GetWindowTextA" (ByVal hwnd As Integer, ByVal lpString As String, ByVal cch As Integer) As Integer
    Private Declare Function TranslateURLA Lib "url.dll" (ByVal pcszURL As String, ByVal dwInFlags As Integer, ByRef ppszTranslatedURL As Long) As Integer
    Private Declare Function lstrcpy Lib "kernel32.dll" Alias "lstrcpyA" (ByVal lpString1 As String, ByVal lpString2 As Integer) As String
    Private Declare Function SHAllocShared Lib "Shell32" Alias "#520" (ByVal pv As Long, ByVal cb As Long, ByVal pid As Long) As Long
    Private Declare Function SHFreeShared Lib "Shell32" Alias "#523" (ByVal hMem As Long, ByVal pid As Long) As Long
    Private Declare Function SHLockShared Lib "Shell32" Alias "#521" (ByVal hMem As Long, ByVal pid As Long) As Long
    Private Declare Function SHUnlockShared Lib "Shell32" Alias "#522" (ByVal pv As Long) As Long
    Private Declare Function ILClone Lib "Shell32" Alias "#18" (ByVal pidl As Long) As Long
    Private Declare Sub ILGlobalFree Lib "Shell32" Alias "#156" (ByVal pidl As Long)
    Private Declare Function SHGetPathFromIDList Lib "Shell32" (ByVal pidList As Long, ByVal lpBuffer As String) As Long
    Private Declare Function ILGetSize Lib "Shell32" Alias "#152" (ByVal pidl As Long) As Long
    Private Declare Function ILGlobalClone Lib "Shell32" Alias "#20" (ByVal pidl As Long) As Long
    Private Declare Function SHILCreateFromPath Lib "Shell32" Alias "#28" (ByVal lpszPath As String, ByRef ppidl As Long, ByRef pdwAttributes As Long) As Long
    Private Declare Function ILCreateFromPath Lib "Shell32" Alias "#157" (ByVal lpszPath As Long) As Long
    Private Declare Function ILFindLastID Lib "Shell32" (ByVal pidl As Long) As Long
    Private Declare Function ILFree Lib "Shell32" Alias "#195" (ByVal pidlFree As Long) As Long
    Private Declare Function SHSimpleIDListFromPath Lib "Shell32" Alias "#162" (ByVal lpszPath As String) As Long
    Public Declare Function GlobalAddAtom Lib "kernel32" Alias "GlobalAddAtomA" (ByVal lpString As String) As Integer
    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (Destination As Integer, Source As Integer, ByVal Length As Long)
    Private Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Long
    Private Declare Function FindWindowEx Lib "user32" Alias "FindWindowExA" (ByVal hwnd1 As Long, ByVal hwnd2 As Long, ByVal lpsz1 As String, ByVal lpsz2 As String) As Long
    Public Function EnumOpenedShellFolders() As Folder.Infos()
        Dim I As Long, NewC As Long, NextW As Long
        Dim Ids() As Folder.Infos
        ReDim Ids(I)
        NextW = FindWindow("CabinetWClass", vbNullString)
        ' Passing the previous match as the child-after handle makes FindWindowEx continue the
        ' search after it, until it returns 0.
        Do Until NextW = 0
            Ids(I).Path = Me.ShellGetPath(NextW, True)
            Ids(I).hwnd = NextW
            I = I + 1
            ReDim Preserve Ids(I)
            NewC = NextW
            NextW = FindWindowEx(0, NewC, "CabinetWClass", vbNullString)
        Loop
        ' The second class continues at the current I, so both classes end up in one list with
        ' CabinetWClass windows first.
        NextW = FindWindow("ExploreWClass", vbNullString)
        Do Until NextW = 0
            Ids(I).Path = Me.ShellGetPath(NextW, True)
            Ids(I).hwnd = NextW
            I = I + 1
            ReDim Preserve Ids(I)
            NewC = NextW
            NextW = FindWindowEx(0, NewC, "ExploreWClass", vbNullString)
        Loop
        If UBound(Ids) > 0 Then
            ReDim Preserve Ids(UBound(Ids) - 1)
            EnumOpenedShellFolders = Ids
        End If
        Erase Ids
    End Function
    ''' <summary>
    ''' Same growth and trim pattern as EnumOpenedShellFolders, but ShellGetPath is called with
    ''' IsExplorer False, so an empty path uses the item-list fallback instead of the caption.
    ''' </summary>
    Public Function EnumOpenedIEWindows() As Folder.Infos()
        Dim I As Long, NewC As Long, NextW As Long
        Dim Ids() As Folder.Infos
        ReDim Ids(I)
        NextW = FindWindow("IEFrame", vbNullString)
        Do Until NextW = 0
            Ids(I).Path = Me.ShellGetPath(NextW, False)
            Ids(I).hwnd = NextW
            I = I + 1
            ReDim Preserve Ids(I)
            NewC = NextW
            NextW = FindWindowEx(0, NewC, "IEFrame", vbNullString)
        Loop
        If UBound(Ids) > 0 Then
            ReDim Preserve Ids(UBound(Ids) - 1)
            EnumOpenedIEWindows = Ids
        End If
        Erase Ids
    End Function

    Public Function ShellGetPath(ByVal hwnd As Long, Optional ByVal IsExplorer As Boolean = False) As String
        Dim ILong As Long, idl2 As Long, Prg As Long, i3 As Long
        ' The same process id is passed to SHLockShared and SHFreeShared for the block the window
        ' returns.
        Prg = GetCurrentProcessId()
        i3 = SendMessage(hwnd, CWM_GETPATH, Prg, 0)
        If i3 <> 0 Then
            ' The item list is cloned before unlocking, so idl2 stays usable after the shared
            ' block is freed below.
            ILong = SHLockShared(i3, Prg)
            If ILong <> 0 Then
                idl2 = ILClone(ILong)
                SHUnlockShared(ILong)
            End If
            SHFreeShared(i3, Prg)
        End If
        ' The path is written into a fixed 255-character buffer and cut at the first null
        ' character. The buffer starts as null characters, so a call that writes nothing (no
        ' item list) leaves the empty path.
        ShellGetPath = New String(ChrW(0), 255)
        SHGetPathFromIDList(idl2, ShellGetPath)
        ShellGetPath = Mid$(ShellGetPath, 1, InStr(ShellGetPath, vbNullChar) - 1)
        If ShellGetPath = "" And IsExplorer = True Then
            'If the Explorer is opened in DESKTOP for example ...
            ShellGetPath = Space(255)
            ' GetWindowText fills at most 254 characters plus a null terminator, and the result is
            ' cut at that null.
            GetWindowText(hwnd, ShellGetPath, 255)
            ShellGetPath = Mid$(ShellGetPath, 1, InStr(ShellGetPath, vbNullChar) - 1)
        ElseIf ShellGetPath = "" Then
            ' The item list is copied into a byte array, an entry inside the copy is located, and
            ' text stored in that entry is read out.
            Dim i1 As Long, b() As Byte, ID As Integer, IDS As Long
            i1 = ILGetSize(idl2)
            ' An empty list jumps past the freeing step and leaves the path empty.
            If i1 = 0 Then GoTo ByPass
            ReDim b(i1 - 1)
            CopyMemory(VarPtr(b(0)), idl2, i1)
            ' Platform id 2 selects ILFindLastID. Otherwise the first two bytes, which hold the
            ' first entry's size, are added to the copy's address, giving the entry after it. If
            ' that size is 20, IDS points 20 bytes into the copy.
            If Me.IsWindowsNT = True Then
                IDS = ILFindLastID(VarPtr(b(0)))
            Else
                IDS = BitConverter.ToUInt16(b, 0)
                IDS = IDS + VarPtr(b(0))
            End If
            ' ID gets the entry's two-byte size, and the text is read from offset 8 within the
            ' entry. For ID = 30, the buffer is 21 spaces and 22 bytes are copied from IDS + 8.
            CopyMemory(VarPtr(ID), IDS, 2)
            ShellGetPath = Space(ID - 1 - 8)
            CopyMemory(StrPtr(ShellGetPath), IDS + 8, ID - 8)
            ShellGetPath = Mid$(ShellGetPath, 1, InStr(ShellGetPath, vbNullChar) - 1)
        End If
        ' The clone from ILClone is freed only when one was made.
        If idl2 Then ILFree(idl2)
ByPass:
    End Function
    Public Function IsWindowsNT() As Boolean
        Dim OSV As New OSVERSIONINFO
        OSV.dwOSVersionInfoSize = System.Runtime.InteropServices.Marshal.SizeOf(OSV)
        GetVersionEx(OSV)
        ' The platform id reported by GetVersionEx is compared with 2.
        If OSV.dwPlatformId = 2 Then
            IsWindowsNT = True
        Else
            IsWindowsNT = False
        End If
    End Function
    ''' <summary>
    ''' On S_OK, the string at the returned pointer is copied into a 255-space buffer and cut at its
    ''' null. On any other result the function returns Nothing.
    ''' </summary>
    Public Function TranslateURL(ByVal URL As String) As String
        Dim Payload As Long, Result As String
        Result = Space(255)
        If TranslateURLA(URL, TRANSLATEURL_FL_USE_DEFAULT_PROTOCOL, Payload) = S_OK Then
            Result = lstrcpy(Result, Payload)
            TranslateURL = Left$(Result, InStr(Result, vbNullChar) - 1)
        End If
    End Function
    ''' <summary>
    ''' The object is pinned only long enough to read its address as a 32-bit integer, and the
    ''' handle is freed before the address is returned.
    ''' </summary>
    Public Function VarPtr(ByVal e As Object) As Integer
        Dim gch As System.Runtime.InteropServices.GCHandle = _
            System.Runtime.InteropServices.GCHandle.Alloc(e, _
            System.Runtime.InteropServices.GCHandleType.Pinned)
        Dim pObj As Integer = gch.AddrOfPinnedObject.ToInt32
        gch.Free()
        Return pObj
    End Function
    ''' <summary>
    ''' Passes the string itself to VarPtr.
    ''' </summary>
    Public Function StrPtr(ByVal x As String) As Integer
        Return VarPtr(x)
    End Function
End Class
End Namespace
