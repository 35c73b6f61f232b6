' Finds controls inside a window through Active Accessibility (oleacc.dll) and reads their roles
' and states, so callers can tell whether a named pane exists or a list item is selected, and can
' run a button's default action. A search starts from the root IAccessible of a window handle,
' expands each level with AccessibleChildren and walks the tree depth-first. getChildinList
' matches on name plus role text and leaves its result in the shared field piogetChildControl, so
' callers clear that field before a search and read it afterwards. Expected names, role texts and
' state texts come from resources, and most lookups retry with a second resource when the first
' gives nothing.
Imports System
Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Threading.Thread
Imports System.Runtime.InteropServices
Imports System.Globalization.CultureInfo

Imports Accessibility
Imports System.Data.SqlTypes

Namespace Tools
Public Class UIManager

#Region "Enum"

    ''' <summary>
    ''' Accessibility state bits. getAccStateText walks the literal fields of this enum by
    ''' reflection, so only the states listed here can ever be reported, and adding a member adds it
    ''' to every report.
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

    ''' <summary>
    ''' Object identifiers passed as dwId to AccessibleObjectFromWindow. These hex literals are
    ''' 32-bit VB Integers, so &amp;HFFFFFFFF is -1 and CLIENT (&amp;HFFFFFFFC) is -4.
    ''' </summary>
    Public Enum OBJID
        WINDOW = &H0
        SYSMENU = &HFFFFFFFF
        TITLEBAR = &HFFFFFFFE
        MENU = &HFFFFFFFD
        CLIENT = &HFFFFFFFC
        VSCROLL = &HFFFFFFFB
        HSCROLL = &HFFFFFFFA
        SIZEGRIP = &HFFFFFFF9
        CARET = &HFFFFFFF8
        CURSOR = &HFFFFFFF7
        ALERT = &HFFFFFFF6
        SOUND = &HFFFFFFF5
        NATIVEOM = &HFFFFFFF0
        QUERYCLASSNAMEIDX = &HFFFFFFF4
    End Enum

    ''' <summary>
    ''' Kinds of control a name search can require. getAccessibleRoleText maps ListItem, ListItem1,
    ''' Pane and Pane1 to role texts read from resources, and the numbered member supplies a second
    ''' wording that is tried when the first fails. Window and Unknown map to an empty string.
    ''' </summary>
    Enum AccessibleUIItemType
        ListItem
        ListItem1
        Pane
        Pane1
        Window
        Unknown
    End Enum

#End Region

#Region "Attributes"
    ''' <summary>
    ''' Holds the result of getChildinList and is shared by all of its recursive calls: once it is
    ''' set, every pending level stops. Callers must reset it to Nothing before a search, and two
    ''' searches on one instance must not overlap.
    ''' </summary>
    Private piogetChildControl As Accessibility.IAccessible = Nothing

#End Region

#Region "Constructeur"

    Sub New()

    End Sub

#End Region

#Region "API functions"

    ''' <summary>
    ''' Returns an HRESULT. The object comes back through ppvObject, which
    ''' getAccessibleObjectFromWindow casts to IAccessible.
    ''' </summary>
    Private Declare Auto Function AccessibleObjectFromWindow Lib "oleacc.dll" (ByVal Hwnd As Integer, ByVal dwId As Integer, ByRef riid As Guid, <MarshalAs(UnmanagedType.IUnknown)> ByRef ppvObject As Object) As Integer

    ''' <summary>
    ''' Fills rgvarChildren with up to cChildren entries starting at iChildStart and reports in
    ''' pcObtained how many it wrote. Each entry is either a child IAccessible or a simple child ID
    ''' that only its container can describe.
    ''' </summary>
    Private Declare Auto Function AccessibleChildren Lib "oleacc.dll" (ByVal paccContainer As Accessibility.IAccessible, ByVal iChildStart As Integer, ByVal cChildren As Integer, <Out(), MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=4)> ByVal rgvarChildren() As Object, ByRef pcObtained As Integer) As UInteger

    'Récupérer l'état d'un élément UI
    Private Declare Auto Function GetStateText Lib "oleacc.dll" (ByVal lStateBit As UInteger, <Out()> ByVal lpszState As System.Text.StringBuilder, ByVal cchState As UInteger) As UInteger

    'Récupérer le role d'un élément UI 
    Private Declare Auto Function GetRoleText Lib "oleacc.dll" (ByVal lRole As UInteger, <Out()> ByVal lpszRole As System.Text.StringBuilder, ByVal cchRoleMax As UInteger) As UInteger

#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Récuperer le root accessible (Parent) d'une fenetre ayant un nom et une classe connue
    ''' </summary>
    ''' <param name="Hwnd"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getAccessibleObjectFromWindow(ByVal Hwnd As IntPtr, ByVal lType As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools.UIManager.OBJID) As Accessibility.IAccessible
        Dim ipogetAccessibleObjectFromWindow As Object
        Dim piRefid As Guid

        ipogetAccessibleObjectFromWindow = Nothing
        ' Interface identifier passed as riid. The object that comes back is then cast to
        ' IAccessible.
        piRefid = New Guid("618736E0-3C3D-11CF-810C-00AA00389B71")

        TraceHelp.DebutTrace("UIManager", "getAccessibleObjectFromWindow")

        ' Only the out parameter is used here. When the call yields no object, it stays Nothing,
        ' and DirectCast then returns Nothing instead of throwing.
        AccessibleObjectFromWindow(Hwnd.ToInt32(), lType, piRefid, ipogetAccessibleObjectFromWindow)

        TraceHelp.FinTrace("UIManager", "getAccessibleObjectFromWindow")

        Return DirectCast(ipogetAccessibleObjectFromWindow, Accessibility.IAccessible)

    End Function

    ''' <summary>
    ''' Récupérer la liste d'enfant accessibles d'un conteneur accessible
    ''' </summary>
    ''' <param name="oAccContainer"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getAccessibleChildrenList(ByVal oAccContainer As Accessibility.IAccessible) As Object()
        ' VB sizes an array by its upper bound, so this one has accChildCount + 1 slots. The last
        ' slot, and any slot the call leaves unfilled, stays Nothing, which the callers' type
        ' checks skip.
        Dim iopoDatas(oAccContainer.accChildCount) As Object
        Dim ipiChildStart As Integer = 0
        Dim iuiObtained As Integer

        TraceHelp.DebutTrace("UIManager", "getAccessibleChildrenList")
        ' iuiObtained is never read, so the whole array is returned however many entries the call
        ' filled.
        AccessibleChildren(oAccContainer, ipiChildStart, oAccContainer.accChildCount, iopoDatas, iuiObtained)
        TraceHelp.FinTrace("UIManager", "getAccessibleChildrenList")

        Return iopoDatas

    End Function

    ''' <summary>
    ''' Returns the first descendant of the window's root object whose name equals sControlName
    ''' (ignoring case) and whose role text matches eTypeControl, or Nothing when no descendant
    ''' matches.
    ''' </summary>
    Public Function getAccessibleChildByName(ByVal hwnd As IntPtr, ByVal lTypeObject As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools.UIManager.OBJID, ByVal sControlName As String, ByVal eTypeControl As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools.UIManager.AccessibleUIItemType) As Accessibility.IAccessible
        Dim iopoAccParent As Accessibility.IAccessible
        Dim iopoDatasList() As Object

        TraceHelp.DebutTrace("UIManager", "getAccessibleChildByName")

        'Objet Accessible Root de la fenetre
        iopoAccParent = Me.getAccessibleObjectFromWindow(hwnd, lTypeObject)

        'Récupération de la liste des contrôles accessibles de la fenetre
        iopoDatasList = Me.getAccessibleChildrenList(iopoAccParent)

        ' Cleared first because getChildinList returns immediately when the field still holds a
        ' control from an earlier search.
        piogetChildControl = Nothing
        Me.getChildinList(iopoDatasList, sControlName, eTypeControl)

        TraceHelp.FinTrace("UIManager", "getAccessibleChildByName")

        Return piogetChildControl

    End Function

    ''' <summary>
    ''' Depth-first search that fills piogetChildControl. A child that is invisible or has no name
    ''' is skipped along with its whole subtree. A name match ends the search when the role also
    ''' matches; otherwise that node is not descended. A name mismatch leads into the node's own
    ''' children. An exception while inspecting one child drops only that child.
    ''' </summary>
    Private Sub getChildinList(ByVal oAccChildList() As Object, ByVal sNameChild As String, ByVal eTypeControl As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools.UIManager.AccessibleUIItemType)
        Dim ioAccChild As Accessibility.IAccessible = Nothing
        Dim sAccRoleText As String = ""

        TraceHelp.DebutTrace("UIManager", "getChildinList")

        ' Lets this call end at once when a sibling's recursion has already found the control.
        If piogetChildControl IsNot Nothing Then

            TraceHelp.FinTrace("UIManager", "getChildinList")
            Exit Sub

        End If

        For i As Integer = 0 To oAccChildList.Length - 1
            Try
                'Vérifier si l'objet est de type Accessibility.IAccessible
                If TypeOf oAccChildList(i) Is Accessibility.IAccessible Then
                    ioAccChild = DirectCast(oAccChildList(i), Accessibility.IAccessible)
                    ' Child ID 0 asks the object about itself for role, state and name. The role
                    ' code is turned into localized role text, which is compared below.
                    If ioAccChild IsNot Nothing Then
                        'Promouvoir vers une inteface COM
                        sAccRoleText = getAccRoleText(Convert.ToUInt32(ioAccChild.accRole(0)))

                        ' ne pas prendre en compte les noeuds invisibles ni les noeuds sans nom associé
                        If Not hasAccStatetext(ioAccChild, My.Component.Resources.AuResources.GetStringValue("Var_UIInvisible_RoleName")) And ioAccChild.accName(0) IsNot Nothing Then

                            ' Only the accessible name has Chr(146) replaced with a plain
                            ' apostrophe. Both sides are lowercased, so "Print" and "PRINT" match,
                            ' but sNameChild itself is not normalized for that character.
                            If ioAccChild.accName(0).ToLower.Replace(Chr(146), "'") = sNameChild.ToLower Then

                                ' For example, with eTypeControl Pane the resource
                                ' Var_UIPane_RoleName is compared with the child's role text, both
                                ' lowercased. With Window or Unknown the expected text is empty,
                                ' so only a child with empty role text would match.
                                If getAccessibleRoleText(eTypeControl).ToLower = sAccRoleText.ToLower Then

                                    piogetChildControl = ioAccChild

                                    TraceHelp.FinTrace("UIManager", "getChildinList")
                                    Exit Sub

                                End If

                            Else

                                ' Recursion happens only here, after a name mismatch. The shared
                                ' field then tells whether the subtree held the control.
                                If ioAccChild.accChildCount > 0 Then

                                    Me.getChildinList(Me.getAccessibleChildrenList(ioAccChild), sNameChild, eTypeControl)

                                    If piogetChildControl IsNot Nothing Then

                                        TraceHelp.FinTrace("UIManager", "getChildinList")
                                        Exit Sub

                                    End If

                                End If

                            End If

                        End If

                    End If

                End If

            Catch ex As Exception
                'pour gérer les erreurs pendant l'invocation de la fonction accName 
            End Try

        Next
        TraceHelp.FinTrace("UIManager", "getChildinList")

    End Sub

    ''' <summary>
    ''' Retourne dans une liste d'états le statestring d'un descendant IAccessible via son tag state (nombre de type entier)
    ''' </summary>
    ''' <param name="lState">Description de l'état recherché</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getAccStateText(ByVal lState As UInteger) As List(Of String)
        Dim iiNumCharState As Integer = 1024
        Dim iosbAccState As New System.Text.StringBuilder(iiNumCharState)
        Dim ipiTagState As Integer
        Dim iostate As System.Reflection.FieldInfo()
        Dim ipoAccStates As New List(Of String)

        TraceHelp.DebutTrace("UIManager", "getAccStateText")

        iostate = GetType(TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools.UIManager.AccessibleUIItemState).GetFields
        For Each fi As System.Runtime.InteropServices._FieldInfo In iostate
            ' GetFields also returns the enum's instance field value__, and IsLiteral keeps only
            ' the constants.
            If fi.IsLiteral Then
                ipiTagState = CInt(fi.GetValue(Nothing))
                ' A state is reported when all bits of a member are set. For example, lState =
                ' &H100004 matches FOCUSABLE (&H100000) and FOCUSED (&H4), giving two lowercased
                ' texts. Bits that no member covers, such as &H10, are ignored.
                If (lState And ipiTagState) = ipiTagState Then
                    iosbAccState = New System.Text.StringBuilder(iiNumCharState)
                    GetStateText(ipiTagState, iosbAccState, iiNumCharState)
                    ipoAccStates.Add(iosbAccState.ToString.ToLower)
                End If
            End If
        Next

        TraceHelp.FinTrace("UIManager", "getAccStateText")

        Return ipoAccStates

    End Function

    ''' <summary>
    ''' Convertit le role code en role string pour les différents types du control mis en uvre
    ''' </summary>
    ''' <param name="role"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getAccessibleRoleText(ByVal role As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools.UIManager.AccessibleUIItemType) As String
        Dim isRoleName As String
        Dim isListItemRoleName As String = My.Component.Resources.AuResources.GetStringValue("Var_UIListItem_RoleName").ToString
        Dim isListItemRoleName1 As String = My.Component.Resources.AuResources.GetStringValue("Var_UIListItem1_RoleName").ToString
        Dim isPaneRoleName As String = My.Component.Resources.AuResources.GetStringValue("Var_UIPane_RoleName").ToString
        Dim isPaneRoleName1 As String = My.Component.Resources.AuResources.GetStringValue("Var_UIPane1_RoleName").ToString

        ' Any AccessibleUIItemType outside the four list and pane kinds falls to the empty string.
        Select Case role
            Case AccessibleUIItemType.ListItem
                isRoleName = isListItemRoleName
            Case AccessibleUIItemType.ListItem1
                isRoleName = isListItemRoleName1
            Case AccessibleUIItemType.Pane
                isRoleName = isPaneRoleName
            Case AccessibleUIItemType.Pane1
                isRoleName = isPaneRoleName1
            Case Else
                isRoleName = ""
        End Select

        Return isRoleName

    End Function
    ''' <summary>
    ''' Retourner le rolestring d'une interface accessible via son role code (nombre entier)
    ''' </summary>
    ''' <param name="lRole"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getAccRoleText(ByVal lRole As UInteger) As String
        Dim iiNumCharRole As Integer = 1024
        Dim iosbAccRole As New System.Text.StringBuilder(iiNumCharRole)

        TraceHelp.DebutTrace("UIManager", "getAccRoleText")

        ' Writes the localized role text into the builder, up to 1024 characters. The return value
        ' is not used.
        GetRoleText(lRole, iosbAccRole, iiNumCharRole)

        TraceHelp.FinTrace("UIManager", "getAccRoleText")

        Return iosbAccRole.ToString

    End Function

    ''' <summary>
    ''' Rechercher un element accessible dans une liste d'elements via son Nom
    ''' </summary>
    ''' <param name="sName"></param>
    ''' <param name="parent"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindAccessibleItem(ByVal sName As String, ByVal parent As Accessibility.IAccessible) As Accessibility.IAccessible
        Dim ioAccChild As Accessibility.IAccessible = Nothing
        Dim dListTmp() As Object = Nothing
        Dim ioFindAccItem As Accessibility.IAccessible = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "FindAccessibleItem")

        dListTmp = getAccessibleChildrenList(parent)
        ' Searches the children of parent depth-first. A COM child is compared through getName and
        ' searched recursively on a mismatch. The first hit at any depth is returned; Nothing is
        ' returned when there is none.
        For i As Integer = 0 To dListTmp.Length - 1
            ' An exception on one entry only skips that entry, and the loop goes on.
            Try
                If Marshal.IsComObject(dListTmp(i)) Then
                    ioAccChild = CType(dListTmp(i), Accessibility.IAccessible)
                    ' Exact, case-sensitive comparison, unlike the lowercased match in
                    ' getChildinList.
                    If getName(ioAccChild) = sName Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "FindAccessibleItem")
                        Return ioAccChild
                    Else
                        If ioAccChild.accChildCount > 0 Then
                            ioFindAccItem = Me.FindAccessibleItem(sName, ioAccChild)
                            If ioFindAccItem IsNot Nothing Then
                                TraceHelp.FinTrace(Me.GetType.ToString, "FindAccessibleItem")
                                Return ioFindAccItem
                            End If

                        End If
                    End If
                Else
                    ' Entries that are not COM objects are simple child IDs with no IAccessible of
                    ' their own. Their name is read through parent, and a match returns parent
                    ' itself.
                    If parent.accName(dListTmp(i)) = sName Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "FindAccessibleItem")
                        Return parent
                    End If
                End If
            Catch ex As Exception
                'Ne rien faire
            End Try
        Next

        TraceHelp.FinTrace(Me.GetType.ToString, "FindAccessibleItem")
        Return Nothing
    End Function

    ''' <summary>
    ''' True when the object's own state includes a state whose text equals sStateText, ignoring
    ''' case. List.Contains needs a whole entry to match, not a substring.
    ''' </summary>
    Public Function hasAccStatetext(ByVal oAccItem As Accessibility.IAccessible, ByVal sStateText As String) As Boolean

        TraceHelp.DebutTrace("UIManager", "hasAccStatetext")

        If getAccStateText(Convert.ToUInt32(oAccItem.accState(0))).Contains(sStateText.ToLower) Then
            TraceHelp.FinTrace("UIManager", "hasAccStatetext")
            Return True
        Else
            TraceHelp.FinTrace("UIManager", "hasAccStatetext")
            Return False
        End If

    End Function

    ''' <summary>
    ''' Looks for the calendar options pane by its resource name, first with the Pane role text and
    ''' then with Pane1, and reports whether either search found it.
    ''' </summary>
    Public Function isVisibleCalendarOptions(ByVal lptr As IntPtr) As Boolean
        Dim ioAccCalOptionsPane As Accessibility.IAccessible = Nothing
        TraceHelp.DebutTrace("UIManager", "isVisibleCalendarOptions")

        ioAccCalOptionsPane = getAccessibleChildByName(lptr, OBJID.WINDOW, My.Component.Resources.AuResources.GetStringValue("var_calendar_optionsName"), AccessibleUIItemType.Pane)

        If ioAccCalOptionsPane Is Nothing Then
            ioAccCalOptionsPane = getAccessibleChildByName(lptr, OBJID.WINDOW, My.Component.Resources.AuResources.GetStringValue("var_calendar_optionsName"), AccessibleUIItemType.Pane1)
        End If

        If ioAccCalOptionsPane IsNot Nothing Then
            TraceHelp.FinTrace("UIManager", "isVisibleCalendarOptions")
            Return True
        Else
            TraceHelp.FinTrace("UIManager", "isVisibleCalendarOptions")
            Return False
        End If

    End Function

#Region "Print Memo"

    Public Function getAccnotesJournalPane(ByVal lptr As IntPtr) As Accessibility.IAccessible
        Dim ioAccPrintPane As Accessibility.IAccessible = Nothing

        TraceHelp.DebutTrace("UIManager", "getAccnotesJournalPane")

        ' A zero handle returns Nothing without any search.
        If lptr.ToInt32 = 0 Then
            Return Nothing
        Else
            ioAccPrintPane = getAccessibleChildByName(lptr, OBJID.WINDOW, My.Component.Resources.AuResources.GetStringValue("var_NotesJournal_paneName"), AccessibleUIItemType.Pane)

            If ioAccPrintPane Is Nothing Then
                ioAccPrintPane = getAccessibleChildByName(lptr, OBJID.WINDOW, My.Component.Resources.AuResources.GetStringValue("var_NotesJournal_paneName"), AccessibleUIItemType.Pane1)
            End If
            TraceHelp.FinTrace("UIManager", "getAccnotesJournalPane")
            Return ioAccPrintPane
        End If

    End Function

    ''' <summary>
    ''' Same two-step lookup as getAccnotesJournalPane, using the print pane's resource name.
    ''' </summary>
    Public Function getAccPrintPane(ByVal lptr As IntPtr) As Accessibility.IAccessible
        Dim ioAccPrintPane As Accessibility.IAccessible = Nothing

        TraceHelp.DebutTrace("UIManager", "getAccPrintPane")

        If lptr.ToInt32 = 0 Then
            Return Nothing
        Else
            ioAccPrintPane = getAccessibleChildByName(lptr, OBJID.WINDOW, My.Component.Resources.AuResources.GetStringValue("var_print_paneName"), AccessibleUIItemType.Pane)

            If ioAccPrintPane Is Nothing Then
                ioAccPrintPane = getAccessibleChildByName(lptr, OBJID.WINDOW, My.Component.Resources.AuResources.GetStringValue("var_print_paneName"), AccessibleUIItemType.Pane1)
            End If
            TraceHelp.FinTrace("UIManager", "getAccPrintPane")
            Return ioAccPrintPane
        End If

    End Function

    ''' <summary>
    ''' Finds the memo option list item below accPrint (role ListItem, then ListItem1). Returns True
    ''' when its state texts include either of two selected-state texts from resources. Returns
    ''' False when accPrint is Nothing or the item is not found.
    ''' </summary>
    Public Function isMemoPrintSelected(ByVal accPrint As IAccessible) As Boolean
        Dim aiopoAccChildList() As Object = Nothing

        TraceHelp.DebutTrace("UIManager", "isMemoPrintSelected")

        If accPrint Is Nothing Then
            Return False
        Else

            aiopoAccChildList = getAccessibleChildrenList(accPrint)

            ' Cleared because getChildinList reuses this field and returns at once if it still
            ' holds a control.
            piogetChildControl = Nothing
            'Avec l'internationalisation les libellés changent, tout dépend de la version de langue donc essayer les deux cas
            getChildinList(aiopoAccChildList, My.Component.Resources.AuResources.GetStringValue("var_memo_optionName"), AccessibleUIItemType.ListItem)
            ' The second search runs only after the first failed, so the field is still Nothing
            ' and the search starts fresh.
            If piogetChildControl Is Nothing Then
                getChildinList(aiopoAccChildList, My.Component.Resources.AuResources.GetStringValue("var_memo_optionName"), AccessibleUIItemType.ListItem1)
            End If

            If piogetChildControl IsNot Nothing Then

                TraceHelp.FinTrace("UIManager", "isMemoPrintSelected")

                Dim piogetisMemoPrintSelected As Boolean = False
                piogetisMemoPrintSelected = hasAccStatetext(piogetChildControl, My.Component.Resources.AuResources.GetBaseStringValue("Var_UISelected_StateText"))
                If Not piogetisMemoPrintSelected Then
                    piogetisMemoPrintSelected = hasAccStatetext(piogetChildControl, My.Component.Resources.AuResources.GetBaseStringValue("Var_UISelected1_StateText"))
                    Return piogetisMemoPrintSelected
                Else
                    Return piogetisMemoPrintSelected
                End If

            Else

                TraceHelp.FinTrace("UIManager", "isMemoPrintSelected")
                Return False

            End If
        End If

    End Function
#End Region

    ''' <summary>
    ''' Finds an item named btnName below the window root, then searches again for the same name
    ''' below that item, and runs the default action of the second match. The name must therefore
    ''' appear at two nested levels. Nothing happens when any step finds nothing.
    ''' </summary>
    Public Sub closeDialogBox(ByVal lptr As IntPtr, ByVal btnName As String)
        Dim ioSelection As Accessibility.IAccessible = Nothing
        Dim oAccPane As Accessibility.IAccessible = Nothing
        Dim oTargetAcc As Accessibility.IAccessible = Nothing

        ioSelection = getAccessibleObjectFromWindow(lptr, OBJID.WINDOW)
        If ioSelection IsNot Nothing Then
            oAccPane = FindAccessibleItem(btnName, ioSelection)
        End If
        If oAccPane IsNot Nothing Then
            oTargetAcc = FindAccessibleItem(btnName, oAccPane)
        End If
        If oTargetAcc IsNot Nothing Then
            ' Child ID 0 targets the object itself rather than one of its simple children.
            oTargetAcc.accDoDefaultAction(0)
        End If

    End Sub
#End Region

#Region "Functions"

    ''' <summary>
    ''' Tries accName with the child argument omitted, then with child ID 0, and returns an empty
    ''' string when both throw, so FindAccessibleItem can compare names without handling COM errors.
    ''' </summary>
    Private Function getName(ByVal oacc As Accessibility.IAccessible) As String
        Try
            Return oacc.accName(System.Reflection.Missing.Value)
        Catch ex As Exception
            Try
                Return oacc.accName(0)
            Catch ex2 As Exception
                Return ""
            End Try
        End Try
    End Function
#End Region

End Class
End Namespace
