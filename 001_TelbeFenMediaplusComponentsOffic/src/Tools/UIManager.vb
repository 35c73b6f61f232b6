Option Strict Off
Option Explicit On 

Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Collections.Generic
Imports Accessibility
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports Office = Microsoft.Office.Core
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace Tools
''' <summary>
''' Classe de gestion de l'interface utilisateur.
''' </summary>
''' <remarks></remarks>
Public Class UIManager
    'Fonction pour recuperer un objet accessible avec son handle
    <DllImport("oleacc.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function AccessibleObjectFromWindow(ByVal Hwnd As Integer, _
                                                ByVal dwId As Integer, _
                                    ByRef riid As System.Guid, _
        <MarshalAs(UnmanagedType.IUnknown)> ByRef ppvObject As Object) _
                                    As Integer
    End Function

    'Fonction pour recuperer tous les enfants accessible d'un objet accessible
    <DllImport("oleacc.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function AccessibleChildren( _
                                    ByVal paccContainer As IAccessible, _
                                    ByVal iChildStart As Integer, _
                                    ByVal cChildren As Integer, _
            <Out(), MarshalAs(UnmanagedType.LPArray, _
            SizeParamIndex:=4)> ByVal rgvarChildren As Object(), _
                                    ByRef pcObtained As Integer _
                                    ) As UInteger
    End Function

    'Fonction pour recuperer les differents etats textuels d'un controle accessible
    <DllImport("oleacc.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function GetStateText(ByVal lStateBit As UInteger, _
                                            <Out()> ByVal lpszState As StringBuilder, _
                                            ByVal cchState As UInteger) As UInteger
    End Function

    'Fonction pour recuperer le role textuel d'un controle accessible
    <DllImport("oleacc.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function GetRoleText(ByVal lRole As UInteger, _
                                        <Out()> ByVal lpszRole As StringBuilder, _
                                        ByVal cchRoleMax As UInteger) As UInteger
    End Function

    'Enumeration des objets de l'interface utilisateur par nom
    Public Enum AccessibleUIItemType
        ''' <summary>
        ''' Only ListItem, ListItem1, Pane and Pane1 map to a role name. Window and Unknown map to
        ''' an empty string, so searching with them matches only a child whose role text is empty.
        ''' </summary>
        ListItem
        ListItem1
        Pane
        Pane1
        Window
        Unknown
    End Enum

    'Enumeration des states d'un controle accessible
    Public Enum AccessibleUIItemState
        ''' <summary>
        ''' Each value is a single bit, so getAccStateText can test and name them one at a time.
        ''' Only the bits listed here are ever reported.
        ''' </summary>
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

    'Enumeration des types de controles accessibles
    Public Enum OBJID
        ''' <summary>
        ''' Visual Basic hex literals without a suffix are Integer, so &amp;HFFFFFFFF is -1,
        ''' &amp;HFFFFFFFC is -4, and so on. Every lookup in this class passes WINDOW.
        ''' </summary>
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

    'Variable contenant le resultat de la recherche d'un enfant par nom
    Private piogetChildControl As IAccessible = Nothing

    ''' <summary>
    ''' Fonction qui retourne l'objet accessible contenu dans une fenetre
    ''' </summary>
    ''' <param name="Hwnd">Le handle du leader de la fenetre contenant l'element accessible</param>
    ''' <param name="lType">Le type du controle accessible</param>
    ''' <returns>Retourne l'objet accessible contenu dans une fenetre</returns>
    ''' <remarks></remarks>
    Public Function getAccessibleObjectFromWindow(ByVal Hwnd As IntPtr, _
                                ByVal lType As OBJID) As IAccessible
        Dim iRet As Integer
        ' This interface id asks for IAccessible, which the CType below relies on.
        Dim oGuid As New Guid("618736E0-3C3D-11CF-810C-00AA00389B71")
        Dim accControl As Object = Nothing
        TraceHelp.DebutTrace("UIManager", "getAccessibleObjectFromWindow")
        ' ToInt32 needs the handle value to fit in 32 bits. iRet is not read, so a failed lookup
        ' reaches the caller only as a Nothing result.
        iRet = AccessibleObjectFromWindow(Hwnd.ToInt32(), lType, oGuid, accControl)
        TraceHelp.FinTrace("UIManager", "getAccessibleObjectFromWindow")
        Return CType(accControl, IAccessible)
    End Function

    ''' <summary>
    ''' Fonction qui retourne la liste des enfants du conteneur passe en parametre
    ''' </summary>
    ''' <param name="oAccContainer">Le conteneur</param>
    ''' <returns>Retourne tous les enfants accessibles contenus dans un conteneur specifie</returns>
    ''' <remarks></remarks>
    Public Function getAccessibleChildrenList(ByVal oAccContainer As IAccessible) As Object()
        ' index de depart/ nombre d'objets ramenes 
        Dim liiChildStart As Integer
        Dim liCountObtained As Integer
        Dim lui As UInt32
        ' The array bound is accChildCount, so there is one slot more than there are children. For
        ' example, 3 children give indices 0 to 3. The last slot and any slots the call does not
        ' fill stay Nothing, and callers skip them by testing their type.
        Dim oAccChildList() As Object = New Object(oAccContainer.accChildCount) {}
        liiChildStart = 0
        TraceHelp.DebutTrace("UIManager", "getAccessibleChildrenList")
        lui = AccessibleChildren(oAccContainer, liiChildStart, oAccContainer.accChildCount, oAccChildList, liCountObtained)
        TraceHelp.FinTrace("UIManager", "getAccessibleChildrenList")
        Return oAccChildList
    End Function

    ''' <summary>
    ''' Fonction qui retourne un objet accessible ayant un nom specifique
    ''' </summary>
    ''' <param name="hwnd">le leader de la fenetre</param>
    ''' <param name="lTypeObject">le type de controle accessible</param>
    ''' <param name="sControlName">le nom du controle accessible</param>
    ''' <param name="eTypeControl">le type du controle accessible: List item/Pane</param>
    ''' <returns>Retourne un controle accessible</returns>
    ''' <remarks></remarks>
    Public Function getAccessibleChildByName(ByVal hwnd As IntPtr, _
                                            ByVal lTypeObject As OBJID, _
                                            ByVal sControlName As String, _
                                            ByVal eTypeControl As AccessibleUIItemType) As IAccessible
        Dim oAccChildList() As Object
        Dim oAccContainer As IAccessible
        Dim sNameChild As String = ""
        TraceHelp.DebutTrace("UIManager", "getAccessibleChildByName")
        oAccContainer = getAccessibleObjectFromWindow(hwnd, lTypeObject)
        oAccChildList = getAccessibleChildrenList(oAccContainer)
        ' This reset is required because getChildinList stops at once when the field is already
        ' set, and its result comes back only through this field. Because the field is shared,
        ' calls on one instance must not overlap.
        piogetChildControl = Nothing
        getChildinList(oAccChildList, sControlName, eTypeControl)
        TraceHelp.FinTrace("UIManager", "getAccessibleChildByName")
        Return piogetChildControl
    End Function

    ''' <summary>
    ''' Fonction qui retourne un controle accessible ayant un nom et un role donne, a partir d'une liste.
    ''' </summary>
    ''' <param name="oAccChildList">la liste des enfants accessibles</param>
    ''' <param name="sNameChild">le nom de l'enfant recherche</param>
    ''' <param name="eTypeControl">le type du controle accessibles</param>
    ''' <remarks></remarks>
    Private Sub getChildinList(ByVal oAccChildList() As Object, ByVal sNameChild As String, _
                                                              ByVal eTypeControl As AccessibleUIItemType)
        Dim oChild As IAccessible = Nothing
        Dim oSubChild As IAccessible = Nothing
        Dim sRoleName As String = ""
        Dim state As String = ""

        TraceHelp.DebutTrace("UIManager", "getChildinList")
        ' A match found deeper in the recursion ends every level above it through this check and
        ' the checks made after each recursive call.
        If (piogetChildControl IsNot Nothing) Then
            TraceHelp.FinTrace("UIManager", "getChildinList")
            Exit Sub
        End If

        For i As Integer = 0 To oAccChildList.Length - 1
            Try
                ' Entries that are not objects, such as simple elements and empty slots, are
                ' skipped, so a simple element is never matched by this search.
                If TypeOf oAccChildList(i) Is IAccessible Then
                    oChild = oAccChildList(i)
                    If oChild IsNot Nothing Then
                        ' Index 0 refers to the object itself. The role is compared as display
                        ' text from GetRoleText, not as a number.
                        sRoleName = getAccRoleText(Convert.ToUInt32(oChild.accRole(0)))
                        ' A child whose state texts include the invisible text from resources is
                        ' skipped together with all its descendants. A child with no name is not
                        ' searched further either.
                        If hasAccStatetext(oChild, My.Component.Resources.AuResources.GetStringValue("Var_UIInvisible_RoleName")) = False And oChild.accName(0) IsNot Nothing Then
                            ' Case is ignored. Chr(146) is replaced by an apostrophe in the
                            ' accessible name only, never in sNameChild.
                            If oChild.accName(0).ToLower.Replace(Chr(146), "'") = sNameChild.ToLower Then
                                ' A name match is not enough: the role text must also equal the
                                ' one mapped from eTypeControl. A child whose name matches but
                                ' whose role does not still has its own children searched.
                                If getAccessibleRoleText(eTypeControl).ToLower = sRoleName.ToLower Then
                                    piogetChildControl = oChild
                                    TraceHelp.FinTrace("UIManager", "getChildinList")
                                    Exit Sub
                                End If
                            End If
                            ' The search is depth-first: the first match in child order wins
                            ' before any later sibling is examined.
                            If oChild.accChildCount > 0 Then
                                getChildinList(getAccessibleChildrenList(oChild), sNameChild, eTypeControl)
                                If piogetChildControl IsNot Nothing Then
                                    TraceHelp.FinTrace("UIManager", "getChildinList")
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                ' A child that throws is skipped, so one failing element does not end the scan of
                ' its siblings.
            End Try
        Next
        TraceHelp.FinTrace("UIManager", "getChildinList")

    End Sub

    ''' <summary>
    ''' Fonction qui retourne les etats textuels d'un controle accessible
    ''' </summary>
    ''' <remarks></remarks>
    Private Function getAccStateText(ByVal lState As UInteger) As List(Of String)
        Dim lnMaxStateStrLen As Integer = 1024
        Dim lBuffer As New StringBuilder(lnMaxStateStrLen)
        Dim i As Integer
        Dim lBuffer1 As New StringBuilder(lnMaxStateStrLen)
        Dim lBuffer2 As New StringBuilder(lnMaxStateStrLen)
        Dim lBuffer3 As New StringBuilder(lnMaxStateStrLen)
        Dim lBuffer4 As New StringBuilder(lnMaxStateStrLen)
        Dim lBuffer5 As New StringBuilder(lnMaxStateStrLen)
        Dim lBuffer6 As New StringBuilder(lnMaxStateStrLen)
        Dim lBuffer7 As New StringBuilder(lnMaxStateStrLen)
        Dim lBuffer8 As New StringBuilder(lnMaxStateStrLen)
        Dim lBuffer9 As New StringBuilder(lnMaxStateStrLen)
        Dim lBuffer10 As New StringBuilder(lnMaxStateStrLen)
        Dim lBuffer11 As New StringBuilder(lnMaxStateStrLen)

        'Contient tous les fields de l'enumeration
        Dim itemtate As _FieldInfo() = GetType(AccessibleUIItemState).GetFields()
        'Contient les items states
        Dim laccStateText As List(Of String) = New List(Of String)

        TraceHelp.DebutTrace("UIManager", "getAccStateText")
        Dim e As _FieldInfo
        For Each e In itemtate
            ' IsLiteral keeps the enum's named constants and drops its instance value field.
            If e.IsLiteral = True Then
                ' For example, lState = &H8002 contains &H8000 and &H2, so two texts are added.
                i = CType(e.GetValue(Nothing), Integer)
                'le state est present
                If (lState And i) = i Then
                    Dim state As New StringBuilder(lnMaxStateStrLen)
                    ' One bit is passed per call. The text is lowercased so hasAccStatetext can
                    ' compare exactly.
                    GetStateText(CType(i, UInteger), state, lnMaxStateStrLen)
                    laccStateText.Add(state.ToString.ToLower)
                End If
            End If


        Next
        TraceHelp.FinTrace("UIManager", "getAccStateText")
        Return laccStateText
    End Function

    ''' <summary>
    ''' Fonction qui retourne le role du controle accessible
    ''' </summary>
    ''' <param name="role">le type du controle accessible</param>
    ''' <returns>Retourne le nom du role</returns>
    ''' <remarks></remarks>
    Private Function getAccessibleRoleText(ByVal role As AccessibleUIItemType) As String
        ' These resource role names must equal the text GetRoleText returns, ignoring case, or no
        ' child can ever match.
        Dim sRole As String = My.Component.Resources.AuResources.GetStringValue("Var_UIListItem_RoleName").ToString()
        Dim sRole1 As String = My.Component.Resources.AuResources.GetStringValue("Var_UIListItem1_RoleName").ToString()
        Dim sRolePane As String = My.Component.Resources.AuResources.GetStringValue("Var_UIPane_RoleName").ToString()
        Dim sRolePane1 As String = My.Component.Resources.AuResources.GetStringValue("Var_UIPane1_RoleName").ToString()
        Select Case role
            Case AccessibleUIItemType.ListItem : Return sRole
            Case AccessibleUIItemType.ListItem1 : Return sRole1
            Case AccessibleUIItemType.Pane : Return sRolePane
            Case AccessibleUIItemType.Pane1 : Return sRolePane1
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Fonction qui retourne le role textuel d'un controle
    ''' </summary>
    ''' <param name="lRole">le descripteur</param>
    ''' <returns>Retourne le nom du role textuel</returns>
    ''' <remarks></remarks>
    Private Function getAccRoleText(ByVal lRole As UInteger) As String
        Dim lnMaxRoleStrLen As Integer = 1024
        Dim lBuffer As New StringBuilder(lnMaxRoleStrLen)
        TraceHelp.DebutTrace("UIManager", "getAccRoleText")
        GetRoleText(lRole, lBuffer, lnMaxRoleStrLen)
        TraceHelp.FinTrace("UIManager", "getAccRoleText")
        Return lBuffer.ToString()
    End Function

    ''' <summary>
    ''' Fonction qui retourne l'objet accessible ayant le nom specifie en parametre
    ''' </summary>
    ''' <param name="sName">le nom de l'objet accessible</param>
    ''' <param name="parent">l'objet accessible</param>
    ''' <returns>Retourne un objet accessible</returns>
    ''' <remarks></remarks>
    Public Function FindAccessibleItem(ByVal sName As String, ByVal parent As IAccessible) As IAccessible
        Dim oAccChildList() As Object = Nothing
        Dim item As IAccessible = Nothing
        Dim tmpItem As IAccessible = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "FindAccessibleItem")
        ' Unlike getChildinList, this search applies no role or visibility filter and compares
        ' names exactly, with case.
        oAccChildList = getAccessibleChildrenList(parent)
        For i As Integer = 0 To oAccChildList.Length - 1
            Try
                ' COM objects are full accessible children. Other entries stand for simple
                ' elements, which can only be named through the parent.
                If Marshal.IsComObject(oAccChildList(i)) Then
                    item = CType(oAccChildList(i), IAccessible)
                    If getName(item) = sName Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "FindAccessibleItem")
                        Return item
                    End If
                    If item.accChildCount > 0 Then
                        tmpItem = FindAccessibleItem(sName, item)
                        If tmpItem IsNot Nothing Then
                            TraceHelp.FinTrace(Me.GetType().ToString(), "FindAccessibleItem")
                            Return tmpItem
                        End If
                        Continue For
                    End If
                Else
                    ' A simple element has no object of its own, so the parent holding it is
                    ' returned instead.
                    If (parent.accName(oAccChildList(i)) = sName) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "FindAccessibleItem")
                        Return parent
                    End If
                End If
            Catch ex As Exception
            End Try
        Next

        TraceHelp.FinTrace(Me.GetType().ToString(), "FindAccessibleItem")
        Return Nothing
    End Function

    ''' <summary>
    ''' Fonction qui verifie si un controle accessible contient l'etat textuel specifie en parametre
    ''' </summary>
    ''' <param name="oAccItem">le control accessible</param>
    ''' <param name="sStateText">l'etat textuel</param>
    ''' <returns>Retourne True si l'element accessible contient l'etat sinon retourne False</returns>
    ''' <remarks></remarks>
    Public Function hasAccStatetext(ByVal oAccItem As IAccessible, ByVal sStateText As String) As Boolean
        Dim laccStateText As List(Of String)
        TraceHelp.DebutTrace("UIManager", "hasAccStatetext")
        ' Index 0 asks for the state of the object itself, not of a child.
        laccStateText = getAccStateText(Convert.ToUInt32(oAccItem.accState(0)))
        ' Contains compares whole entries, so sStateText must equal a complete state text,
        ' ignoring case. A Nothing value throws here.
        If laccStateText.Contains(sStateText.ToLower) Then
            TraceHelp.FinTrace("UIManager", "hasAccStatetext")
            Return True
        End If
        TraceHelp.FinTrace("UIManager", "hasAccStatetext")
        Return False
    End Function

    ''' <summary>
    ''' Fonction qui verifie si la fenetre options de calendrier est visible
    ''' </summary>
    ''' <param name="lptr">le handle du leader de la fenetre</param>
    ''' <returns>Retourne True si la fenetre est visible</returns>
    ''' <remarks></remarks>
    Public Function isVisibleCalendarOptions(ByVal lptr As IntPtr) As Boolean
        Dim oAccCalendarOptions As IAccessible = Nothing
        TraceHelp.DebutTrace("UIManager", "isVisibleCalendarOptions")
        ' Each lookup starts again from the window, so the second try repeats the whole walk with
        ' the Pane1 role name.
        oAccCalendarOptions = getAccessibleChildByName(lptr, OBJID.WINDOW, _
                                            My.Component.Resources.AuResources.GetStringValue("var_calendar_optionsName"), _
                                                    AccessibleUIItemType.Pane)
        If (oAccCalendarOptions Is Nothing) Then
            oAccCalendarOptions = getAccessibleChildByName(lptr, OBJID.WINDOW, _
                                            My.Component.Resources.AuResources.GetStringValue("var_calendar_optionsName"), _
                                                    AccessibleUIItemType.Pane1)
        End If
        ' True means a pane with this name and one of the two pane roles was found, with no
        ' invisible state on it or on any of its ancestors.
        If oAccCalendarOptions IsNot Nothing Then
            TraceHelp.FinTrace("UIManager", "isVisibleCalendarOptions")
            Return True
        End If
        TraceHelp.FinTrace("UIManager", "isVisibleCalendarOptions")
        Return False
    End Function

    ''' <summary>
    ''' Fonction qui retourne le controle accessible de la fenetre 
    ''' Imprimer, journal de note
    ''' </summary>
    ''' <param name="lptr">le handle du leader de la fenetre</param>
    ''' <returns>Retourne un controle accessible</returns>
    ''' <remarks></remarks>
    Public Function getAccnotesJournalPane(ByVal lptr As IntPtr) As IAccessible
        Dim accJournalPane As IAccessible = Nothing
        TraceHelp.DebutTrace("UIManager", "getAccnotesJournalPane")
        ' A zero handle returns Nothing before any accessibility call is made.
        If (lptr.ToInt32() = 0) Then
            Return Nothing
        End If
        ' The Pane role is tried first, and Pane1 only if nothing matched.
        accJournalPane = getAccessibleChildByName(lptr, OBJID.WINDOW, _
                                            My.Component.Resources.AuResources.GetStringValue("var_NotesJournal_paneName"), _
                                                 AccessibleUIItemType.Pane)
        If accJournalPane Is Nothing Then
            accJournalPane = getAccessibleChildByName(lptr, OBJID.WINDOW, _
                                            My.Component.Resources.AuResources.GetStringValue("var_NotesJournal_paneName"), _
                                                 AccessibleUIItemType.Pane1)
        End If
        TraceHelp.FinTrace("UIManager", "getAccnotesJournalPane")
        Return accJournalPane
    End Function

    ''' <summary>
    ''' Fonction qui retourne le controle accessible de la fenetre 
    ''' Imprimer
    ''' </summary>
    ''' <param name="lptr">le handle du leader de la fenetre</param>
    ''' <returns>Retourne un controle accessible</returns>
    ''' <remarks></remarks>
    Public Function getAccPrintPane(ByVal lptr As IntPtr) As IAccessible
        Dim accPrintPane As IAccessible = Nothing
        TraceHelp.DebutTrace("UIManager", "getAccPrintPane")
        If (lptr.ToInt32() = 0) Then
            Return Nothing
        End If
        ' This is the same two-role lookup as getAccnotesJournalPane, using the print pane name.
        accPrintPane = getAccessibleChildByName(lptr, OBJID.WINDOW, _
                                            My.Component.Resources.AuResources.GetStringValue("var_print_paneName"), _
                                                AccessibleUIItemType.Pane)
        If (accPrintPane Is Nothing) Then
            accPrintPane = getAccessibleChildByName(lptr, OBJID.WINDOW, _
                                            My.Component.Resources.AuResources.GetStringValue("var_print_paneName"), _
                                                AccessibleUIItemType.Pane1)
        End If
        TraceHelp.FinTrace("UIManager", "getAccPrintPane")
        Return accPrintPane
    End Function

    ''' <summary>
    ''' Fonction qui verifie si le type d'impression se fait sous forme de memo
    ''' </summary>
    ''' <param name="accPrint">le control accessible</param>
    ''' <returns>Retourne True si le type d'impression est memo</returns>
    ''' <remarks></remarks>
    Public Function isMemoPrintSelected(ByVal accPrint As IAccessible) As Boolean
        Dim oAccControls() As Object = Nothing
        TraceHelp.DebutTrace("UIManager", "isMemoPrintSelected")
        If (accPrint Is Nothing) Then
            Return False
        End If
        ' The search starts from the children of accPrint, not from the window.
        oAccControls = getAccessibleChildrenList(accPrint)
        ' The field is reset so that an earlier result cannot cut the search below short.
        piogetChildControl = Nothing
        getChildinList(oAccControls, My.Component.Resources.AuResources.GetStringValue("var_memo_optionName"), AccessibleUIItemType.ListItem)
        If (piogetChildControl Is Nothing) Then
            ' No reset is needed here, because this call only runs while the field is still
            ' Nothing.
            getChildinList(oAccControls, My.Component.Resources.AuResources.GetStringValue("var_memo_optionName"), AccessibleUIItemType.ListItem1)
        End If
        If (piogetChildControl IsNot Nothing) Then
            TraceHelp.FinTrace("UIManager", "isMemoPrintSelected")
            Dim bselected As Boolean = False
            ' Either of two selected-state texts counts. Both are read with GetBaseStringValue
            ' rather than GetStringValue.
            bselected = hasAccStatetext(piogetChildControl, My.Component.Resources.AuResources.GetBaseStringValue("Var_UISelected_StateText"))
            If (bselected = False) Then
                bselected = hasAccStatetext(piogetChildControl, My.Component.Resources.AuResources.GetBaseStringValue("Var_UISelected1_StateText"))
                Return bselected
            End If
            Return bselected
        End If
        TraceHelp.FinTrace("UIManager", "isMemoPrintSelected")
        Return False
    End Function


    ''' <summary>
    ''' accName is tried with no argument first and then with index 0. If both throw, an empty
    ''' string is returned, so an unnamed item does not stop FindAccessibleItem.
    ''' </summary>
    Private Function getName(ByVal oacc As IAccessible) As String
        Try
            Return oacc.accName()
        Catch ex As Exception
            Try
                Return oacc.accName(0)
            Catch ex1 As Exception
                Return ""
            End Try
        End Try
    End Function

End Class
End Namespace
