' Wraps Active Accessibility calls from oleacc.dll to find and inspect UI elements inside a
' window. A caller first gets a root IAccessible from a window handle with
' getAccessibleObjectFromWindow. FindAccessibleItem then walks that tree depth-first through
' getAccessibleChildrenList, matching names with getName. hasAccStatetext turns an element's state
' bits into text using getAccStateText and the AccessibleUIItemState flags. Each public method
' brackets its work with Tracehelp begin and end calls.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports System.Runtime.InteropServices
Namespace Tools
Public Class UIManager

    Public Enum AccessibleUIItemType

        ListItem
        Pane
        Pane1
        Window
        Unknown
    End Enum

    ''' <summary>
    ''' These are object identifiers passed as dwId to AccessibleObjectFromWindow. CLIENT (-4) asks
    ''' for the window's client area and WINDOW (0) for the window itself.
    ''' </summary>
    Public Enum OBJID

        WINDOW = 0
        SYSMENU = -1
        TITLEBAR = -2
        MENU = -3
        CLIENT = -4
        VSCROLL = -5
        HSCROLL = -6
        SIZEGRIP = -7
        CARET = -8
        CURSOR = -9
        ALERT = -10
        SOUND = -11
        NATIVEOM = -16
        QUERYCLASSNAMEIDX = -12
    End Enum

    ''' <summary>
    ''' getAccStateText tests these flags one by one, so only flags listed here can be reported.
    ''' Each value is a single bit.
    ''' </summary>
    Public Enum AccessibleUIItemState
        STATE_SYSTEM_FOCUSABLE = &H100000
        STATE_SYSTEM_SIZEABLE = &H20000
        STATE_SYSTEM_MOVEABLE = &H40000
        STATE_SYSTEM_INVISIBLE = &H8000
        STATE_SYSTEM_UNAVAILABLE = &H1
        STATE_SYSTEM_HASPOPUP = &H40000000
        STATE_SYSTEM_SELECTED = &H2
        STATE_SYSTEM_MULTISELECTABLE = &H1000000
        STATE_SYSTEM_SELECTABLE = &H200000
        STATE_SYSTEM_FOCUSED = &H4
        STATE_SYSTEM_OFFSCREEN = &H10000

    End Enum

#Region "declarations"

    Private piogetChildControl As Accessibility.IAccessible = Nothing

    <DllImport("oleacc.dll", SetLastError:=True, CharSet:=CharSet.Auto, _
    EntryPoint:="AccessibleObjectFromWindow")> _
    Private Shared Function AccessibleObjectFromWindow(ByVal Hwnd As Integer, ByVal dwId As Integer, ByRef riid As Guid, <MarshalAs(UnmanagedType.IUnknown)> ByRef ppvObject As Object) As Integer
    End Function

    ''' <summary>
    ''' Fills rgvarChildren with up to cChildren entries. Each entry is either a COM object for a
    ''' full child element or a simple child ID. pcObtained receives how many entries were written.
    ''' </summary>
    <DllImport("oleacc.dll", SetLastError:=True, CharSet:=CharSet.Auto, _
       EntryPoint:="AccessibleChildren")> _
       Private Shared Function AccessibleChildren( _
          ByVal paccContainer As Accessibility.IAccessible, _
          ByVal iChildStart As Integer, _
          ByVal cChildren As Integer, _
          <Out(), MarshalAs(UnmanagedType.LPArray, sizeparamindex:=4)> _
          ByVal rgvarChildren() As Object, _
          ByRef pcObtained As Integer) As UInteger
    End Function

    <DllImport("oleacc.dll", SetLastError:=True, CharSet:=CharSet.Auto, _
        EntryPoint:="GetStateText")> _
    Private Shared Function GetStateText(ByVal lStateBit As UInteger, <Out()> ByVal lpszState As System.Text.StringBuilder, ByVal cchState As Integer) As Integer
    End Function

    <DllImport("oleacc.dll", SetLastError:=True, CharSet:=CharSet.Auto, _
        EntryPoint:="GetRoleText")> _
    Private Shared Function GetRoleText(ByVal lRole As UInteger, <Out()> ByVal lpszRole As System.Text.StringBuilder, ByVal cchRoleMax As Integer) As Integer
    End Function


#End Region

#Region "public functions"

    ''' <summary>
    ''' Returns Nothing when AccessibleObjectFromWindow leaves ipObj unset, since DirectCast of
    ''' Nothing yields Nothing. Otherwise the result is cast to IAccessible.
    ''' </summary>
    Public Function getAccessibleObjectFromWindow _
    (ByVal Hwnd As IntPtr, ByVal lType As OBJID) _
    As Accessibility.IAccessible
        Dim ipObj As Object = Nothing
        Dim intVal As Integer
        ' This is the interface identifier requested from oleacc. The object it returns is cast to
        ' IAccessible below.
        Dim ipUnk As Guid = New Guid("618736E0-3C3D-11CF-810C-00AA00389B71")

        Tracehelp.DebutTrace("UIManager", "getAccessibleObjectFromWindow")
        intVal = AccessibleObjectFromWindow(Hwnd.ToInt32, lType, ipUnk, ipObj)
        Tracehelp.FinTrace("UIManager", "getAccessibleObjectFromWindow")
        Return DirectCast(ipObj, Accessibility.IAccessible)

    End Function

    Public Function getAccessibleChildrenList(ByVal oAccContainer As Accessibility.IAccessible) As Object()

        ' A VB upper bound of accChildCount gives accChildCount + 1 slots. The array is therefore
        ' one longer than the count requested, and the last slot stays Nothing when every child is
        ' returned.
        Dim rgChildren(oAccContainer.accChildCount) As Object
        Dim cStartChild As Integer = 0
        Dim cNumberObtained As Integer

        Tracehelp.DebutTrace("UIManager", "getAccessibleChildrenList")
        AccessibleChildren(oAccContainer, cStartChild, oAccContainer.accChildCount, rgChildren, cNumberObtained)
        Tracehelp.FinTrace("UIManager", "getAccessibleChildrenList")
        Return rgChildren
    End Function

    ''' <summary>
    ''' Depth-first search for the first descendant whose name equals sName. Returns Nothing if no
    ''' element matches.
    ''' </summary>
    Public Function FindAccessibleItem _
            (ByVal sName As String, ByVal parent As Accessibility.IAccessible) As Accessibility.IAccessible
        Dim oAcc As Accessibility.IAccessible = Nothing
        Dim iChildCount As Object()

        Dim oAcc1 As Accessibility.IAccessible = Nothing

        Tracehelp.DebutTrace(Me.GetType.ToString, "FindAccessibleItem")

        iChildCount = getAccessibleChildrenList(parent)

        For i = 0 To iChildCount.Length - 1
            Try
                ' Full child elements are COM objects. The child's own name is checked first, then
                ' the search recurses into it if it has children of its own.
                If Marshal.IsComObject(iChildCount(i)) Then
                    oAcc = CType(iChildCount(i), Accessibility.IAccessible)
                    If getName(oAcc) = sName Then
                        Tracehelp.FinTrace(Me.GetType.ToString, "FindAccessibleItem")
                        Return oAcc
                    ElseIf oAcc.accChildCount > 0 Then
                        oAcc1 = FindAccessibleItem(sName, oAcc)
                        If oAcc1 IsNot Nothing Then
                            Tracehelp.FinTrace(Me.GetType.ToString, "FindAccessibleItem")
                            Return oAcc1
                        End If
                    End If
                Else

                    ' A non-COM entry is a simple child ID with no IAccessible of its own. Its
                    ' name is read through the parent, and a match returns the parent rather than
                    ' the child.
                    If parent.accName(iChildCount(i)) = sName Then
                        Tracehelp.FinTrace(Me.GetType.ToString, "FindAccessibleItem")
                        Return parent
                    End If
                End If
            Catch ex As Exception

            End Try
        Next
        Tracehelp.FinTrace(Me.GetType.ToString, "FindAccessibleItem")
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the element's own name, first with Type.Missing and then with child ID 0 if that
    ''' throws. Returns an empty string if both attempts fail, so it never throws.
    ''' </summary>
    Private Function getName(ByVal oacc As Accessibility.IAccessible) As String
        Try
            Return oacc.accName(Type.Missing)
        Catch ex As Exception
            Try
                Return oacc.accName(0)
            Catch ex1 As Exception
                Return ""
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Converts a state bit mask into lowercase oleacc state texts, one per AccessibleUIItemState
    ''' flag whose bit is set. For example, lState = &amp;H100004 matches FOCUSABLE (&amp;H100000)
    ''' and FOCUSED (&amp;H4), giving two strings. Bits outside the enum are ignored.
    ''' </summary>
    Private Function getAccStateText(ByVal lState As UInteger) As List(Of String)
        Dim MAX_STR As Integer = 1024
        Dim sb_state As New System.Text.StringBuilder(MAX_STR)
        Dim sb_state1 As New System.Text.StringBuilder(MAX_STR)
        Dim sb_state2 As New System.Text.StringBuilder(MAX_STR)
        Dim sb_state3 As New System.Text.StringBuilder(MAX_STR)
        Dim sb_state4 As New System.Text.StringBuilder(MAX_STR)
        Dim sb_state5 As New System.Text.StringBuilder(MAX_STR)
        Dim sb_state6 As New System.Text.StringBuilder(MAX_STR)
        Dim sb_state7 As New System.Text.StringBuilder(MAX_STR)
        Dim sb_state8 As New System.Text.StringBuilder(MAX_STR)
        Dim sb_state9 As New System.Text.StringBuilder(MAX_STR)
        Dim sb_state10 As New System.Text.StringBuilder(MAX_STR)
        Dim sb_state11 As New System.Text.StringBuilder(MAX_STR)
        Dim aStates() As Reflection.FieldInfo = GetType(AccessibleUIItemState).GetFields
        Dim iStateIntVal As Integer
        Dim sActiveStates As New List(Of String)

        Tracehelp.DebutTrace("UIManager", "getAccStateText")

        For Each lstatefield As Reflection.FieldInfo In aStates
            ' IsLiteral skips the enum's hidden value__ instance field, leaving only the declared
            ' constants.
            If lstatefield.IsLiteral Then
                iStateIntVal = lstatefield.GetValue(Nothing)
                If (lState And iStateIntVal) = iStateIntVal Then
                    Dim sb As New System.Text.StringBuilder(MAX_STR)
                    GetStateText(iStateIntVal, sb, MAX_STR)
                    sActiveStates.Add(sb.ToString.ToLower)
                End If
            End If
        Next
        Tracehelp.FinTrace("UIManager", "getAccStateText")
        Return sActiveStates
    End Function

    Private Function getAccRoleText(ByVal lRole As UInteger) As String
        Dim MAX_STR As Integer = 1024
        Dim sb_role As New System.Text.StringBuilder(MAX_STR)
        Tracehelp.DebutTrace("UIManager", "getAccRoleText")
        GetRoleText(lRole, sb_role, MAX_STR)
        Tracehelp.FinTrace("UIManager", "getAccRoleText")
        Return sb_role.ToString

    End Function

    ''' <summary>
    ''' Returns True when the lowercased sStateText equals one of the element's state texts exactly.
    ''' The match is against oleacc's text, not the enum names, and a partial phrase does not match.
    ''' </summary>
    Public Function hasAccStatetext(ByVal oAccItem As Accessibility.IAccessible, ByVal sStateText As String) As Boolean

        Tracehelp.DebutTrace("UIManager", "hasAccStatetext")
        ' Child ID 0 reads the state of the element itself rather than the state of one of its
        ' simple children.
        If getAccStateText((CUInt(oAccItem.accState(0)))).Contains(sStateText.ToLower) Then

            Tracehelp.FinTrace("UIManager", "hasAccStatetext")
            Return True
        Else
            Tracehelp.FinTrace("UIManager", "hasAccStatetext")
            Return False
        End If
    End Function

#End Region


End Class
End Namespace
