' Drives dialog windows of the Excel process through Microsoft Active Accessibility (oleacc). It
' finds top-level windows by title and class through pioDlg and keeps those whose getParentWindow
' result is the process main window. It then wraps a window as an IAccessible and walks its child
' tree. Tree searches match by name, with visibility and French role labels in
' getAccessibleChildByName (which keeps its hit in a shared field) or by name alone in
' FindAccessibleItem and FindAccessibleItem2. The Evaluate and Solver methods read controls at
' fixed child positions and press controls through their default action, with Solver names taken
' from solverParam.
Imports System
Imports System.Runtime.InteropServices
Imports System.Text
Imports Accessibility
Imports Microsoft.Office.Interop.Excel
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1

Namespace Tools

Public Class AccessibleDialog

#Region "Membres"
    ''' <summary>
    ''' objet daccessibilité
    ''' </summary>
    Private piogetChildControl As IAccessible = Nothing
    ''' <summary>
    ''' ressources
    ''' </summary>
    Private pioResources As Client.Plugin.Base.V1.ResourceManager
    ''' <summary>
    ''' dialog
    ''' </summary>
    Private pioDlg As New DialogBox()
    ''' <summary>
    ''' Supplies the Solver window title, the control names and the CheckAction text used by
    ''' GetSolverInfo and CloseSolverBdd, and receives CorrectValue from GetSolverInfo; callers must
    ''' fill it before using those methods.
    ''' </summary>
    Public solverParam As SolverParameters
#End Region

    ''' <summary>
    ''' The resource manager supplies the window title used by getFormulaCheckErrors and the window
    ''' class used by the Solver methods.
    ''' </summary>
    Public Sub New(ByVal resources As Client.Plugin.Base.V1.ResourceManager)
        pioResources = resources
    End Sub

#Region "API"

    ''' <summary>
    ''' Hwnd is declared as Integer, so callers narrow their IntPtr handles with ToInt32 before the
    ''' call.
    ''' </summary>
    <DllImport("oleacc.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function AccessibleObjectFromWindow(ByVal Hwnd As Integer, ByVal dwId As Integer, _
                                ByRef riid As Guid, <MarshalAsAttribute(UnmanagedType.IUnknown)> _
                                ByRef ppvObject As Object) As Integer
    End Function

    ''' <summary>
    ''' Fills rgvarChildren with one entry per child: an IAccessible for children that have their
    ''' own object, or a plain child id for simple elements. pcObtained receives how many entries
    ''' were written.
    ''' </summary>
    <DllImport("oleacc.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function AccessibleChildren(ByVal paccContainer As IAccessible, _
    ByVal iChildStart As Integer, ByVal cChildren As Integer, <Out(), MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=4)> _
    ByVal rgvarChildren As Object(), ByRef pcObtained As Integer) As UInteger
    End Function

    ''' <summary>
    ''' Writes the label of a single state bit into lpszState, limited to cchState characters.
    ''' </summary>
    <DllImport("oleacc.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function GetStateText(ByVal lStateBit As UInteger, <Out()> _
    ByVal lpszState As StringBuilder, ByVal cchState As Integer) As Long
    End Function

    ''' <summary>
    ''' Writes the label of a role value into lpszRole. The text follows the system language, which
    ''' is why role matching elsewhere compares against French strings.
    ''' </summary>
    <DllImport("oleacc.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function GetRoleText(ByVal lRole As UInteger, <Out()> _
    ByVal lpszRole As StringBuilder, ByVal cchRoleMax As Integer) As Long
    End Function

#End Region

#Region "Avancé - Utilisation objets accessibilité"

    ''' <summary>
    ''' types d'objets reconnus
    ''' </summary>
    Public Enum AccessibleUIItemType
        ''' <summary>
        ''' Each value maps to a French role label in getAccessibleRoleText; getChildinList compares
        ''' that label with the role text reported for each child.
        ''' </summary>
        CheckBox
        Client
        ComboBox
        Dialog
        EditableText
        Image
        GridDropDownButton
        List
        ListItem
        MenuBar
        MenuItem
        PageTab
        Pane
        PropertyPage
        PushButton
        SplitButton
        ToolBar
        DropDown
        Window
        TitleBar
        ScrollBar
        Grip
        Unknown
    End Enum
    ''' <summary>
    ''' structure accessibilité
    ''' </summary>
    Public Enum OBJID As Integer
        ''' <summary>
        ''' &amp;HFFFFFFFF is Integer -1 in VB, so the ids count down from there: SYSMENU = -1,
        ''' TITLEBAR = -2, MENU = -3, CLIENT = -4, SIZEGRIP = -7, QUERYCLASSNAMEIDX = -12, NATIVEOM
        ''' = -16.
        ''' </summary>
        WINDOW = 0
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
#End Region
    ''' <summary>
    ''' Récupère l'object accessible à partir d'une fenêtre
    ''' </summary>
    Public Function getAccessibleObjectFromWindow(ByVal Hwnd As IntPtr, ByVal lType As OBJID) As IAccessible

        Dim piAccessible As Object = Nothing
        Dim piGuid As Guid

        ' The interface requested from oleacc is identified by this fixed GUID, and the object it
        ' returns is cast to IAccessible below.
        piGuid = New Guid("618736E0-3C3D-11CF-810C-00AA00389B71")

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "getAccessibleObjectFromWindow")

        ' The returned status is discarded; if no object comes back, piAccessible stays Nothing
        ' and the DirectCast below yields Nothing.
        AccessibleObjectFromWindow(Hwnd.ToInt32, lType, piGuid, piAccessible)
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "getAccessibleObjectFromWindow")

        Return DirectCast(piAccessible, IAccessible)

    End Function

    ''' <summary>
    ''' Récupération de la liste des enfants d'un objet accessible
    ''' </summary>
    Public Function getAccessibleChildrenList(ByVal oAccContainer As IAccessible) As Object()

        ' Upper bound accChildCount - 1 gives exactly accChildCount slots; a container with no
        ' children gives an empty array, and slots beyond those filled stay Nothing.
        Dim oChildsList(oAccContainer.accChildCount - 1) As Object
        Dim obtained As Integer
        Dim piiChildStart As Integer = 0

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "getAccessibleChildrenList")

        ' The count obtained is not returned, so callers see a fixed-size array and must tolerate
        ' entries that are Nothing or plain child ids.
        AccessibleChildren(oAccContainer, piiChildStart, oAccContainer.accChildCount, oChildsList, obtained)
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "getAccessibleChildrenList")

        Return oChildsList

    End Function

    ''' <summary>
    ''' Récupération d'un objet enfant à partir de son nom 
    ''' </summary>
    Public Function getAccessibleChildByName(ByVal hwnd As IntPtr, ByVal lTypeObject As OBJID, ByVal sControlName As String, ByVal eTypeControl As AccessibleUIItemType) As IAccessible

        Dim piAccessibleObjectFromWindow As IAccessible
        Dim piChildsList As Object()

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "getAccessibleChildByName")
        ' Only the direct children of the window object are listed here; getChildinList descends
        ' further from them.
        piAccessibleObjectFromWindow = getAccessibleObjectFromWindow(hwnd, lTypeObject)
        ' récupération dela liste des enfants
        piChildsList = getAccessibleChildrenList(piAccessibleObjectFromWindow)
        ' piogetChildControl is both the result and the stop flag of the recursive search, so it
        ' must be cleared before each new search or a previous hit would end it at once.
        piogetChildControl = Nothing

        ' The result is read from the shared field after the call, not from a return value.
        getChildinList(piChildsList, sControlName, eTypeControl)
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "getAccessibleChildByName")

        Return piogetChildControl

    End Function

    ''' <summary>
    ''' Méthode privée de recherche récursive des controles enfants
    ''' </summary>
    Private Sub getChildinList(ByVal oAccChildList() As Object, ByVal sNameChild As String, ByVal eTypeControl As AccessibleUIItemType)

        ' Holds each child cast to IAccessible; entries that are plain child ids fail the TypeOf
        ' test and are skipped.
        Dim piAccessibleChildObject As IAccessible = Nothing
        Dim piChildRoleText As String = ""

        ' Every exit path below calls FinTrace, keeping DebutTrace and FinTrace paired at each
        ' recursion level.
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "getChildinList")
        ' si il existe de l'objet accessible recherché on sort
        If Not piogetChildControl Is Nothing Then
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "getChildinList")
            Exit Sub
        End If
        ' déballage de la liste jusqu'a trouver un objet accssbl portant le nom recherché
        For it As Integer = 0 To oAccChildList.Length - 1
            ' Any COM error while reading a child's role, state or name is swallowed, so that
            ' child is skipped and the loop moves to the next one.
            Try
                If TypeOf oAccChildList(it) Is IAccessible Then
                    piAccessibleChildObject = DirectCast(oAccChildList(it), IAccessible)
                    If Not piAccessibleChildObject Is Nothing Then
                        ' Role and state are read with child id 0, meaning the object itself, not
                        ' one of its simple children.
                        piChildRoleText = getAccRoleText(Convert.ToUInt32(piAccessibleChildObject.accRole(0)))
                        '  L'objet accessible trouvé a t'il le nom recherché et dans quel état se trouve t'il?
                        If Not getAccStateText(Convert.ToUInt32(piAccessibleChildObject.accState(0))).Contains("invisible") And Not piAccessibleChildObject.accName(0) Is Nothing Then

                            ' Both names are lowercased, and the typographic apostrophe (U+2019) is
                            ' replaced by an apostrophe, so a name holding it still matches a
                            ' sNameChild written with "'". The role must also equal the French
                            ' label from getAccessibleRoleText.
                            If piAccessibleChildObject.accName(0).ToLower().Replace(ChrW(8217), "'") = sNameChild.ToLower And _
                            getAccessibleRoleText(eTypeControl).ToLower() = piChildRoleText.ToLower() Then
                                piogetChildControl = piAccessibleChildObject
                                TraceHelp.FinTrace(Me.[GetType]().ToString(), "getChildinList")
                                Exit Sub
                            Else
                                ' Si que l'objet trouvé n'est pas celui recherché est ce qu'il possède des enfants?
                                If piAccessibleChildObject.accChildCount > 0 Then
                                    ' Descent happens only into visible, named children that did
                                    ' not match; an invisible or unnamed child is never searched
                                    ' below.
                                    getChildinList(getAccessibleChildrenList(piAccessibleChildObject), sNameChild, eTypeControl)
                                    '  l'enfant est il trouvé?
                                    If Not piogetChildControl Is Nothing Then
                                        TraceHelp.FinTrace(Me.[GetType]().ToString(), "getChildinList")
                                        Exit Sub
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "getChildinList")

    End Sub

    ''' <summary>
    ''' Récupération du libéllé d'une propriété "état" d'un objet accessibilité
    ''' </summary>
    Private Function getAccStateText(ByVal lState As UInteger) As String

        ' A 1024-character buffer is allocated for each label; the branches reuse them by
        ' position.
        Dim nLength As Int32 = 1024
        Dim bldState As New System.Text.StringBuilder(nLength)
        Dim bldState2 As New System.Text.StringBuilder(nLength)
        Dim bldState3 As New System.Text.StringBuilder(nLength)
        Dim bldState4 As New System.Text.StringBuilder(nLength)
        Dim bldState5 As New System.Text.StringBuilder(nLength)
        Dim bldState6 As New System.Text.StringBuilder(nLength)
        Dim bldState7 As New System.Text.StringBuilder(nLength)

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "getAccStateText")
        ' GetStateText turns one state bit into a label, so the combined values handled here are
        ' split into single bits and their labels joined with commas. For example, 131072 + 262144
        ' + 1048576 = 1441792 gives three labels. Any other multi-bit value is split bit by bit in
        ' the last branch.
        If (lState = (131072 + 262144 + 1048576)) Then

            ' The labels come out in a fixed order, the 1048576 label first, whatever order the
            ' bits are summed in.
            GetStateText(1048576, bldState, nLength)
            GetStateText(131072, bldState2, nLength)
            GetStateText(262144, bldState3, nLength)
            Return bldState.ToString() + "," + bldState2.ToString() + "," + bldState3.ToString()
        ElseIf (lState = (32768 + 1048576)) Then
            GetStateText(1048576, bldState, nLength)
            GetStateText(32768, bldState4, nLength)
            Return bldState.ToString() + "," + bldState4.ToString()
        ElseIf (lState = (1 + 1048576)) Then
            GetStateText(1048576, bldState, nLength)
            GetStateText(1, bldState5, nLength)
            Return bldState.ToString() + "," + bldState5.ToString()
        ElseIf (lState = (1 + 1073741824)) Then
            GetStateText(1073741824, bldState6, nLength)
            GetStateText(1, bldState5, nLength)
            Return bldState6.ToString() + "," + bldState5.ToString()
        Else
            ' For a zero state the loop adds nothing, so the label that GetStateText gives for 0
            ' is the whole result.
            If lState = 0 Then
                GetStateText(lState, bldState7, nLength)
            End If
            ' Example: lState = 3 sets bits 0 and 1, so the label for 1 and then the label for 2
            ' are appended, giving "label1,label2".
            For iBit As Integer = 0 To 31
                If (lState And (1UI << iBit)) <> 0 Then
                    ' bldState is cleared before each call because the same buffer is reused for
                    ' every bit.
                    bldState.Length = 0
                    GetStateText(1UI << iBit, bldState, nLength)
                    If bldState7.Length > 0 Then bldState7.Append(",")
                    bldState7.Append(bldState.ToString())
                End If
            Next
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "getAccStateText")

            Return bldState7.ToString()

        End If

    End Function

    ''' <summary>
    ''' Récupération du libéllé d'une propriété "role" d'un objet accessibilité
    ''' </summary>
    Private Function getAccRoleText(ByVal lRole As UInteger) As String

        ' GetRoleText fills at most 1024 characters; the result is the text as the system reports
        ' it, later lowercased by the caller for comparison.
        Dim nLength As Int32 = 1024
        Dim bldRole As New System.Text.StringBuilder(nLength)
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "getAccRoleText")
        GetRoleText(lRole, bldRole, nLength)
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "getAccRoleText")

        Return bldRole.ToString()

    End Function

    ''' <summary>
    ''' Returns the French role label that getChildinList compares with GetRoleText output, so
    ''' matching by role works only where those labels are what the system produces.
    ''' </summary>
    Private Function getAccessibleRoleText(ByVal role As AccessibleUIItemType) As String

        Select Case role
            Case AccessibleUIItemType.CheckBox
                Return "case à cocher"
            Case AccessibleUIItemType.Client
                Return "client"
            Case AccessibleUIItemType.ComboBox
                Return "boîte combinée"
            Case AccessibleUIItemType.Dialog
                Return "boîte de dialogue"
            Case AccessibleUIItemType.DropDown
                Return "liste déroulante"
            Case AccessibleUIItemType.EditableText
                Return "texte modifiable"
            Case AccessibleUIItemType.GridDropDownButton
                Return "poignée de redimensionnement"
            Case AccessibleUIItemType.Grip
                Return "poignée"
            Case AccessibleUIItemType.Image
                Return "image"
            Case AccessibleUIItemType.List
                Return "liste"
            Case AccessibleUIItemType.ListItem
                Return "élément de liste"
            Case AccessibleUIItemType.MenuBar
                Return "barre de menus"
            Case AccessibleUIItemType.MenuItem
                Return "élément de menu"
            Case AccessibleUIItemType.PageTab
                Return "liste d'onglets"
            Case AccessibleUIItemType.Pane
                Return "volet"
            Case AccessibleUIItemType.PropertyPage
                Return "liste de propriétés"
            Case AccessibleUIItemType.PushButton
                Return "bouton poussoir"
            Case AccessibleUIItemType.ScrollBar
                Return "barre de défilement"
            Case AccessibleUIItemType.SplitButton
                Return "bouton partagé"
            Case AccessibleUIItemType.TitleBar
                Return "barre de titre"
            Case AccessibleUIItemType.ToolBar
                Return "barre d'outils"
            Case AccessibleUIItemType.Window
                Return "fenêtre"
            Case AccessibleUIItemType.Unknown
                Return "objet inconnu"
            ' Any value outside the enum gives an empty label, which matches only a child whose
            ' role text is also empty.
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Une erreur est elle affichée dans Excel?
    ''' </summary>
    Public Function getFormulaCheckErrors() As Boolean

        Dim hListeWindow As List(Of IntPtr) = Nothing

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "getFormulaCheckErrors")
        ' The title comes from the plug-in resources and the class from ResourceManager, so both
        ' must match the dialog exactly for it to be listed.
        hListeWindow = pioDlg.getHwndWindowList(pioResources.GetStringValue("Var_BddTitle"), ResourceManager.GetFormulaBddClass())
        ' The list is walked backwards so that RemoveAt does not shift the windows not yet
        ' checked.
        For it As Integer = hListeWindow.Count - 1 To 0 Step -1
            ' A window is kept only if getParentWindow, given the main window handle and that
            ' window, returns the main window handle; this keeps dialogs belonging to this Excel
            ' process.
            If pioDlg.getParentWindow(My.Component.ApplicationManager.GetProcess.MainWindowHandle.ToInt32, DirectCast(hListeWindow(it), IntPtr).ToInt32()) _
            <> My.Component.ApplicationManager.GetProcess.MainWindowHandle.ToInt32() Then
                hListeWindow.RemoveAt(it)
            End If
        Next
        ' True means at least one matching window is open, so the result is simply whether any
        ' window survived the filter.
        If hListeWindow.Count = 0 Then
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "getFormulaCheckErrors")
            Return False
        Else
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "getFormulaCheckErrors")
            Return True
        End If

    End Function

    ''' <summary>
    ''' retourne les infos de la cellule / formule saisie
    ''' </summary>
    Public Function GetEvaluateFormulaInfo(ByRef sCellule As String, ByRef sFormule As String) As Boolean


        Dim hListeWindow As List(Of IntPtr) = Nothing
        Dim piAccFromWindow As IAccessible = Nothing
        Dim piAccClient As IAccessible = Nothing

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "GetEvaluateFormulaInfo")

        ' The Evaluate dialog title depends on the UI language of the application, unlike the
        ' title in getFormulaCheckErrors.
        hListeWindow = pioDlg.getHwndWindowList(ResourceManager.GetDialogEvaluateTitle(My.Component.ApplicationManager.GetUILanguage()), ResourceManager.GetFormulaBddClass())
        For it As Integer = hListeWindow.Count - 1 To 0 Step -1
            If pioDlg.getParentWindow(My.Component.ApplicationManager.GetProcess.MainWindowHandle.ToInt32, DirectCast(hListeWindow(it), IntPtr).ToInt32()) _
            <> My.Component.ApplicationManager.GetProcess.MainWindowHandle.ToInt32() Then
                hListeWindow.RemoveAt(it)
            End If
        Next
        If hListeWindow.Count = 0 Then
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "GetEvaluateFormulaInfo")
            Return False
        End If

        ' Only the first surviving window is used when several match.
        piAccFromWindow = getAccessibleObjectFromWindow(hListeWindow(0), OBJID.WINDOW)
        ' Fixed position: entry 3 among the window object's children is taken as the client area,
        ' and its children hold the fields read below.
        piAccClient = DirectCast(getAccessibleChildrenList(piAccFromWindow)(3), IAccessible)

        Dim aoChildren() As Object = getAccessibleChildrenList(piAccClient)
        ' A 100 ms pause comes after listing the children and before their names are read.
        System.Threading.Thread.Sleep(100)

        piAccClient = DirectCast(aoChildren(1), IAccessible)
        ' accName(1) reads the name of child id 1 inside that entry, not of the entry itself;
        ' entry 1 supplies the cell and entry 3 the formula through the ByRef parameters.
        sCellule = piAccClient.accName(1)
        piAccClient = DirectCast(aoChildren(3), IAccessible)
        sFormule = piAccClient.accName(1)
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "GetEvaluateFormulaInfo")

        ' True means both ByRef values were set; False is returned earlier, with them untouched,
        ' when no Evaluate window belongs to the process.
        Return True

    End Function

    ''' <summary>
    ''' Ferme la boite de diqlogue Evaluate
    ''' </summary>
    Public Sub CloseEvaluateBdd()

        Dim hListeWindow As List(Of IntPtr) = Nothing

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "CloseEvaluateBdd")
        ' Same title, class and parent filter as GetEvaluateFormulaInfo, so both methods target
        ' the same window.
        hListeWindow = pioDlg.getHwndWindowList(ResourceManager.GetDialogEvaluateTitle(My.Component.ApplicationManager.GetUILanguage()), ResourceManager.GetFormulaBddClass())
        For it As Integer = hListeWindow.Count - 1 To 0 Step -1
            If pioDlg.getParentWindow(My.Component.ApplicationManager.GetProcess.MainWindowHandle.ToInt32, DirectCast(hListeWindow(it), IntPtr).ToInt32()) _
            <> My.Component.ApplicationManager.GetProcess.MainWindowHandle.ToInt32() Then
                hListeWindow.RemoveAt(it)
            End If
        Next
        ' The window is closed only when exactly one match remains; with zero or several nothing
        ' is closed.
        If hListeWindow.Count = 1 Then
            pioDlg.closeWindow(hListeWindow(0))
        End If
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "CloseEvaluateBdd")

    End Sub

#Region "Solver"

    ''' <summary>
    ''' All fields are strings compared with window titles, accessible names or default-action
    ''' texts, so they must match the dialog's display language.
    ''' </summary>
    Public Structure SolverParameters
        Dim BddTitle As String
        Dim CheckAction As String
        Dim CorrectValue As String
        Dim language As String
        Dim RadioKeepValues As String
        Dim TxtCheckOne As String
        Dim TxtCheckTwo As String
        Dim BtnOk As String
    End Structure

    ''' <summary>
    ''' recuperer les infos boite de dialogue solver
    ''' </summary>
    Public Function GetSolverInfo() As Boolean

        Dim hListeWindow As List(Of IntPtr) = Nothing
        Dim piAccFromWindow As IAccessible = Nothing
        Dim aoNewAccFrmWdw As Object() = Nothing
        Dim piAccClient As IAccessible = Nothing

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "GetSolverInfo")

        ' Unlike the Evaluate methods, the title comes from solverParam and the class from the
        ' plug-in resources.
        hListeWindow = pioDlg.getHwndWindowList(solverParam.BddTitle, pioResources.GetStringValue("Var_BddClass"))
        For it As Integer = hListeWindow.Count - 1 To 0 Step -1
            If pioDlg.getParentWindow(My.Component.ApplicationManager.GetProcess.MainWindowHandle.ToInt32, DirectCast(hListeWindow(it), IntPtr).ToInt32()) _
            <> My.Component.ApplicationManager.GetProcess.MainWindowHandle.ToInt32() Then
                hListeWindow.RemoveAt(it)
            End If
        Next
        ' Returns False without touching solverParam when no Solver window belongs to the process.
        If hListeWindow.Count = 0 Then
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "GetSolverInfo")
            Return False
        End If

        ' numéro 3 Client
        piAccFromWindow = getAccessibleObjectFromWindow(hListeWindow(0), OBJID.WINDOW)
        ' numéro 0 grp
        aoNewAccFrmWdw = getAccessibleChildrenList(piAccFromWindow)
        ' The walk follows fixed child positions 3, 0, 3, 1, then 0; a dialog with a different
        ' layout throws on a bad index or cast.
        piAccClient = DirectCast(aoNewAccFrmWdw(3), IAccessible)
        ' numéro 1 grp
        aoNewAccFrmWdw = getAccessibleChildrenList(piAccClient)
        piAccClient = DirectCast(aoNewAccFrmWdw(0), IAccessible)
        ' le numéro 3 = client
        aoNewAccFrmWdw = getAccessibleChildrenList(piAccClient)
        piAccClient = DirectCast(aoNewAccFrmWdw(3), IAccessible)
        ' le numéro 1 dans le client  
        aoNewAccFrmWdw = getAccessibleChildrenList(piAccClient)
        piAccClient = DirectCast(aoNewAccFrmWdw(1), IAccessible)
        ' le numéro 0 dans le client  
        aoNewAccFrmWdw = getAccessibleChildrenList(piAccClient)

        ' accName is read with no child id, so it is the name of the object at the end of the path
        ' that becomes CorrectValue.
        solverParam.CorrectValue = DirectCast(aoNewAccFrmWdw(0), IAccessible).accName()
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "GetSolverInfo")

        Return True

    End Function

    ''' <summary>
    ''' ferme la boite de dialogue solver
    ''' </summary>
    Public Sub CloseSolverBdd()

        Dim hListeWindow As List(Of IntPtr) = Nothing
        Dim piObjectDisplayedBdd As IAccessible = Nothing
        Dim piGenericControl As IAccessible = Nothing
        Dim piFoundControl As IAccessible = Nothing

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "CloseSolverBdd")
        ' Same title, class and parent filter as GetSolverInfo; with no match the method exits
        ' without action.
        hListeWindow = pioDlg.getHwndWindowList(solverParam.BddTitle, pioResources.GetStringValue("Var_BddClass"))
        For it As Integer = hListeWindow.Count - 1 To 0 Step -1
            If pioDlg.getParentWindow(My.Component.ApplicationManager.GetProcess.MainWindowHandle.ToInt32, DirectCast(hListeWindow(it), IntPtr).ToInt32()) _
            <> My.Component.ApplicationManager.GetProcess.MainWindowHandle.ToInt32() Then
                hListeWindow.RemoveAt(it)
            End If
        Next
        If hListeWindow.Count = 0 Then
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "CloseSolverBdd")
            Exit Sub
        End If

        ' Each FindAccessibleItem call below searches the whole tree again from this window
        ' object.
        piObjectDisplayedBdd = getAccessibleObjectFromWindow(hListeWindow(0), OBJID.WINDOW)

        ' on récupère le radio bouton qui ne doit pas être selectionné
        piFoundControl = FindAccessibleItem(solverParam.RadioKeepValues, piObjectDisplayedBdd)

        If Not piFoundControl Is Nothing Then
            ' The default action of the found control is invoked once, selecting it.
            piFoundControl.accDoDefaultAction(Nothing)
        End If

        ' on récupère la case à cocher qui doit être deselectionné
        piGenericControl = FindAccessibleItem(solverParam.TxtCheckOne, piObjectDisplayedBdd)
        If Not piGenericControl Is Nothing Then
            ' The first default action toggles the check box; if its default action then still
            ' equals CheckAction, a second toggle follows, so the box ends in the state whose
            ' default action differs from CheckAction.
            piGenericControl.accDoDefaultAction(Nothing)
        End If

        If (Not piGenericControl Is Nothing) AndAlso (piGenericControl.accDefaultAction() = solverParam.CheckAction) Then
            piGenericControl.accDoDefaultAction(Nothing)
        End If


        ' on récupère la case à cocher qui doit être deselectionné
        piGenericControl = FindAccessibleItem(solverParam.TxtCheckTwo, piObjectDisplayedBdd)
        If Not piGenericControl Is Nothing Then
            ' Same two-step toggle as for TxtCheckOne, applied to the second check box.
            piGenericControl.accDoDefaultAction(Nothing)
        End If

        If (Not piGenericControl Is Nothing) AndAlso (piGenericControl.accDefaultAction() = solverParam.CheckAction) Then
            piGenericControl.accDoDefaultAction(Nothing)
        End If

        ' on récupère le bouton de fermeture OK
        piGenericControl = FindAccessibleItem(solverParam.BtnOk, piObjectDisplayedBdd)

        ' on verifie qu'il existe
        If Not piGenericControl Is Nothing Then
            ' The OK button is pressed last, after the radio button and check boxes are set, so
            ' the dialog closes with those choices.
            piGenericControl.accDoDefaultAction(Nothing)
        End If

        TraceHelp.FinTrace(Me.[GetType]().ToString(), "CloseSolverBdd")

    End Sub

    ''' <summary>
    ''' retourne le controle que l'on cherche 
    ''' </summary>
    Private Function FindAccessibleItem(ByVal sName As String, ByVal parent As IAccessible) As IAccessible

        Dim piAccessibleObject As IAccessible = Nothing
        Dim piChildsList As Object() = Nothing
        Dim piReturnedAccessibleobject As IAccessible = Nothing

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "FindAccessibleItem")
        ' Entries may be IAccessible objects or plain child ids, and each kind is tested
        ' differently below.
        piChildsList = getAccessibleChildrenList(parent)
        For it As Integer = 0 To piChildsList.Length - 1
            Try

                ' Non-COM entries are plain child ids. For these, the parent itself is returned
                ' when the name read with that child id matches.
                If Marshal.IsComObject(piChildsList(it)) Then
                    piAccessibleObject = DirectCast(piChildsList(it), IAccessible)
                    ' Names are compared exactly and are case-sensitive, unlike getChildinList
                    ' which lowercases both sides.
                    If piAccessibleObject.accName = sName Then
                        TraceHelp.FinTrace(Me.[GetType]().ToString(), "FindAccessibleItem")

                        Return piAccessibleObject
                    Else
                        If piAccessibleObject.accChildCount > 0 Then
                            ' Depth-first: a non-matching child with children is searched fully
                            ' before the next sibling is tried.
                            piReturnedAccessibleobject = FindAccessibleItem(sName, piAccessibleObject)

                            If Not piReturnedAccessibleobject Is Nothing Then
                                TraceHelp.FinTrace(Me.[GetType]().ToString(), "FindAccessibleItem")

                                Return piReturnedAccessibleobject
                            End If
                        End If
                    End If
                Else
                    If parent.accName(piChildsList(it)) = sName Then
                        TraceHelp.FinTrace(Me.[GetType]().ToString(), "FindAccessibleItem")

                        ' For a simple element the container holding it is returned, so the
                        ' caller's accDoDefaultAction acts on the parent object.
                        Return parent
                    End If
                End If
            Catch ex As Exception
            End Try
        Next

        TraceHelp.FinTrace(Me.[GetType]().ToString(), "FindAccessibleItem")
        ' Nothing is returned when no name matches anywhere under parent; callers check for this
        ' before acting.
        Return Nothing

    End Function

#End Region

#Region "test acc"

    ''' <summary>
    ''' retourne le controle que l'on cherche 
    ''' </summary>
    Private Function FindAccessibleItem2(ByVal sName As String, ByVal roleIndex As Integer, ByVal parent As SystemAccessibleObject) As SystemAccessibleObject

        Dim piChildAccessibleObject As SystemAccessibleObject = Nothing
        Dim piReturnedAccessibleobject As SystemAccessibleObject = Nothing
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "FindAccessibleItem2")

        For Each piChildAccessibleObject In parent.Children

            ' A roleIndex of -1 accepts any role; otherwise the name and the role index must both
            ' match.
            If piChildAccessibleObject.Name = sName Then
                If roleIndex = -1 Then
                    TraceHelp.FinTrace(Me.[GetType]().ToString(), "FindAccessibleItem2")

                    Return piChildAccessibleObject
                ElseIf roleIndex = piChildAccessibleObject.RoleIndex Then
                    TraceHelp.FinTrace(Me.[GetType]().ToString(), "FindAccessibleItem2")

                    Return piChildAccessibleObject
                End If

            End If

            '  recursion de la recherche avec les objets accessible enfants
            If piChildAccessibleObject.Children.Length > 0 Then

                piReturnedAccessibleobject = FindAccessibleItem2(sName, roleIndex, piChildAccessibleObject)

                If Not piReturnedAccessibleobject Is Nothing Then
                    TraceHelp.FinTrace(Me.[GetType]().ToString(), "FindAccessibleItem2")

                    Return piReturnedAccessibleobject
                End If

            End If

        Next

        TraceHelp.FinTrace(Me.[GetType]().ToString(), "FindAccessibleItem2")
        Return Nothing

    End Function

    Public Function FindJALRALORGroup(ByVal GroupName As String) As Boolean


        Dim piAccessibleObject As SystemAccessibleObject = Nothing

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "FindJALRALORGroup")
        ' The object returned here is not kept; only the SystemAccessibleObject from the client
        ' area is searched.
        getAccessibleObjectFromWindow(My.Component.ApplicationManager.GetProcess.MainWindowHandle, OBJID.WINDOW)
        ' ScreenUpdating is turned on and the process information refreshed before the ribbon is
        ' read through accessibility.
        DirectCast(My.Component.ApplicationManager.Application, _Application).ScreenUpdating = True
        My.Component.ApplicationManager.GetProcess.Refresh()

        Dim piClientAccessibleObject As SystemAccessibleObject = SystemAccessibleObject.FromWindow(My.Component.ApplicationManager.GetProcess.MainWindowHandle, AccessibleObjectID.OBJID_CLIENT)

        ' Role indexes 43 and 12 restrict each search to one kind of element, and the names are
        ' the French labels of the controls.
        piAccessibleObject = FindAccessibleItem2("Onglet Fichier", 43, piClientAccessibleObject) 'Onglet Fichier

        piAccessibleObject.DoDefaultAction()


        ' The search is repeated until the Options item appears after the first action, since it
        ' is not present until then.
        Do
            piAccessibleObject = FindAccessibleItem2("Options", 12, piClientAccessibleObject) 'Menu Options
        Loop Until Not (piAccessibleObject Is Nothing)


        piAccessibleObject.DoDefaultAction()
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "FindJALRALORGroup")


        ' True is returned once Options has been invoked; the GroupName parameter is not used in
        ' the search.
        Return True

    End Function
#End Region

End Class

End Namespace
