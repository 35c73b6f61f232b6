Imports System.Runtime.InteropServices
Imports System.Text
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools

Namespace Tools
    ''' <summary>
    ''' Classe regroupant les méthodes permettant de manipuler des objets à l'aide des accessibility
    ''' </summary>
    ''' <remarks></remarks>
    Public Class UIManager

        Private piogetChildControl As Accessibility.IAccessible = Nothing

        '--- Fonctions d'import pour l'Api d'accessibilité
        ' Déclaration de la fonction API permettant d'accéder à l'interface IAccessible d'une fenêtre
        Private Declare Auto Function AccessibleObjectFromWindow Lib "oleacc.dll" (ByVal Hwnd As Integer, ByVal dwId As Integer, ByRef riid As Guid, <MarshalAs(UnmanagedType.IUnknown)> ByRef ppvObject As Object) As Integer
        ''' <summary>
        ''' Fills rgvarChildren with up to cChildren entries and sets pcObtained to the number
        ''' written. Each entry is either an IAccessible object or a plain child ID.
        ''' </summary>
        Private Declare Auto Function AccessibleChildren Lib "oleacc.dll" (ByVal paccContainer As Accessibility.IAccessible, ByVal iChildStart As Integer, ByVal cChildren As Integer, <Out(), MarshalAs(UnmanagedType.LPArray, sizeparamindex:=4)> ByVal rgvarChildren() As Object, ByRef pcObtained As Integer) As UInteger
        ''' <summary>
        ''' Writes the OS's localized name for one state bit. hasAccStatetext matches against this
        ''' text, so its results depend on the Windows display language.
        ''' </summary>
        Private Declare Auto Function GetStateText Lib "oleacc.dll" (ByVal lStateBit As UInteger, <Out()> lpszState As StringBuilder, ByVal cchState As Integer) As Integer
        Private Declare Auto Function GetRoleText Lib "oleacc.dll" (ByVal lRole As UInteger, <Out()> lpszRole As StringBuilder, ByVal cchRoleMax As Integer) As Integer

        ' Les valeurs d'un objet dans une fenêtre
        Public Enum OBJID As Integer
            ''' <summary>
            ''' Values written as &amp;HFFFFFFxx are negative Int32 object IDs. For example, SYSMENU
            ''' is -1, TITLEBAR is -2, CLIENT is -4 and NATIVEOM is -16.
            ''' </summary>
            WINDOW = &H0
            ' Ces constantes sont utilisées d'autres fois pour éviter de redéclarer
            ' notre valeur dans l'ObjectID dans notre appel API.

            [SYSMENU] = &HFFFFFFFF      'Menu système de la fenêtre
            [TITLEBAR] = &HFFFFFFFE     'Barre de titre de la fenêtre
            [MENU] = &HFFFFFFFD         'Menu de la fenêtre
            [CLIENT] = &HFFFFFFFC       'Partie cliente de la fenêtre
            [VSCROLL] = &HFFFFFFFB     'Barre de défilement verticale
            [HSCROLL] = &HFFFFFFFA     'Barre de défilement horizontale
            [SIZEGRIP] = &HFFFFFFF9     'Coin de recadrage en bas à droite de la fenêtre
            [CARET] = &HFFFFFFF8        'Caret du texte
            [CURSOR] = &HFFFFFFF7       'Curseur de la souris
            [ALERT] = &HFFFFFFF6        'Alerte
            [SOUND] = &HFFFFFFF5        'Evènement audio sonore
            [NATIVEOM] = &HFFFFFFF0     'Objet IHTMLWindow2 natif
            [QUERYCLASSNAMEIDX] = &HFFFFFFF4
        End Enum

        ''' <summary>
        ''' The HRESULT in lResult is never passed back, so callers get no error code and must check
        ''' the returned object for Nothing.
        ''' </summary>
        Function getAccessibleObjectFromWindow(ByVal Hwnd As IntPtr, ByVal lType As OBJID) As Accessibility.IAccessible
            Dim oResult As Object = Nothing
            Dim lResult As Integer        'LRESULT
            ' This GUID is IID_IAccessible, which is why the result can be cast to
            ' Accessibility.IAccessible below.
            Dim lGuidInterface As New Guid("618736E0-3C3D-11CF-810C-00AA00389B71") 'An identifier for the interface to be returned. GUIDs for other interfaces are defined in the ActiveAccessibility Interface Identifier Numeric Order. GUIDs can also be registered by using the OLE function RegisterInterfaceInGlobal.

            Tracehelp.DebutTrace("UIManager", "getAccessibleObjectFromWindow")
            ' Appel la fonction API AccessibleObjectFromWindow permettant de retourner un objet IAccessible
            lResult = AccessibleObjectFromWindow(Hwnd.ToInt32(), lType, lGuidInterface, oResult)

            Tracehelp.FinTrace("UIManager", "getAccessibleObjectFromWindow")
            Return CType(oResult, Accessibility.IAccessible)
        End Function


        ''' <summary>
        ''' Récupérer la liste des enfants accessibles
        ''' </summary>
        ''' <param name="oAccContainer">L'objet accessible sur lequel rechercher</param>
        ''' <returns>tableau d'object accessible</returns>
        ''' <remarks></remarks>
        Public Function getAccessibleChildrenList(ByVal oAccContainer As Accessibility.IAccessible) As Object()

            Dim oObtained As Integer
            Dim lStart As Integer = 0 ' The index of the child for which the retrieval process should be started, relative to the container.
            Dim lResult As UInteger
            ' VB array bounds are inclusive, so this array has accChildCount + 1 slots, and slots
            ' AccessibleChildren does not fill stay Nothing. For example, 3 children give 4 slots
            ' with the last one Nothing. The array is returned untrimmed, so callers must handle
            ' Nothing entries.
            Dim oChildrenArray(oAccContainer.accChildCount) As Object

            Tracehelp.DebutTrace("UIManager", "getAccessibleChildrenList")
            Try
                lResult = AccessibleChildren(oAccContainer, lStart, oAccContainer.accChildCount, oChildrenArray, oObtained)
            Finally
                Tracehelp.FinTrace("UIManager", "getAccessibleChildrenList")
            End Try
            Return oChildrenArray
        End Function

        ''' <summary>
        ''' getAccStateText reports only the states listed here. To let hasAccStatetext detect
        ''' another state bit, add a member.
        ''' </summary>
        Public Enum AccessibleUIItemState As Integer
            STATE_SYSTEM_FOCUSABLE = &H100000	'				The object can receive the keyboard focus.	
            STATE_SYSTEM_SIZEABLE = &H20000	'					The object can be resized.	
            STATE_SYSTEM_MOVEABLE = &H40000	'					The object can be moved.	
            STATE_SYSTEM_INVISIBLE = &H8000	'					The object is invisible.	
            STATE_SYSTEM_UNAVAILABLE = 1	'						The object is unavailable.	
            STATE_SYSTEM_HASPOPUP = &H40000000	'					The object has a pop-up menu.	
            STATE_SYSTEM_SELECTED = 2	'									The object is selected.	
            STATE_SYSTEM_MULTISELECTABLE = &H1000000	'		The object can accept multiple selected child objects.	
            STATE_SYSTEM_SELECTABLE = &H200000	'					    The object can accept a selected state.	
            STATE_SYSTEM_FOCUSED = 4	'									The object has the keyboard focus.	
            STATE_SYSTEM_OFFSCREEN = &H10000	'						The object's normal display area is not visible.	
        End Enum

        Public Enum AccessibleUIItemType As Integer
            ListItem
            Pane
            Pane1
            Window
            Unknown
        End Enum

        Private Function getAccStateText(ByVal lState As UInt32) As List(Of String)
            Dim oAccFields As System.Runtime.InteropServices._FieldInfo() = GetType(AccessibleUIItemState).GetFields()
            Dim lBuffer As Integer = 1024
            Dim iValNumOrMask As Integer   ' The locale-independent state.
            Dim sReturnText As New List(Of String)

            Tracehelp.DebutTrace("UIManager", "getAccStateText")
            For Each oAccField As Runtime.InteropServices._FieldInfo In oAccFields
                ' GetFields on an enum also returns the instance field value__. The IsLiteral test
                ' keeps only the declared members.
                If oAccField.IsLiteral Then
                    ' Each member's value is used as a mask and matches only when all its bits are
                    ' set in lState. For example, lState &H100004 yields the texts for FOCUSABLE
                    ' and FOCUSED.
                    iValNumOrMask = oAccField.GetValue(Nothing)
                    ' Renvoi un nombre lorsque la demande porte sur des valeurs uniques 
                    If (lState And iValNumOrMask) = iValNumOrMask Then
                        Dim oBuffer As New StringBuilder(lBuffer)
                        GetStateText(iValNumOrMask, oBuffer, lBuffer)
                        sReturnText.Add(oBuffer.ToString.ToLower)
                    End If
                End If
            Next
            Tracehelp.FinTrace("UIManager", "getAccStateText")

            Return sReturnText

        End Function

        ''' <summary>
        ''' Returns the OS's localized text for a role constant, read into a 1024-character buffer.
        ''' </summary>
        Private Function getAccRoleText(ByVal lRole As UInt32) As String
            Dim lBuffer As Integer = 1024
            Dim oRole As New StringBuilder(lBuffer)
            Tracehelp.DebutTrace("UIManager", "getAccRoleText")

            GetRoleText(lRole, oRole, lBuffer)

            Tracehelp.FinTrace("UIManager", "getAccRoleText")

            Return oRole.ToString

        End Function

        ''' <summary>
        ''' Trouver récurcivement un bouton sur un outil ribbon
        ''' </summary>
        ''' <param name="sName">nom de l'item cherché</param>
        ''' <param name="parent">conteneur dans lequel rechercher</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function FindAccessibleItem(ByVal sName As String, ByVal parent As Accessibility.IAccessible) As Accessibility.IAccessible
            ' Depth-first search in child order. A container's own name is compared before its
            ' children are searched, and the first match wins. There is no depth limit.
            Dim PaneAccessibleObj As Accessibility.IAccessible = Nothing
            Dim ChildList() As Object = Nothing 'le tableau contenant la liste des boutons du Pane
            Dim AccObj As Accessibility.IAccessible = Nothing

            Tracehelp.DebutTrace(Me.GetType.ToString, "FindAccessibleItem")

            ' Nothing entries in this list fail IsComObject and fall through to the simple-element
            ' branch.
            Try
                ChildList = getAccessibleChildrenList(parent)
            Catch
                Tracehelp.FinTrace(Me.GetType.ToString, "FindAccessibleItem")
                Throw
            End Try
            For i As Integer = 0 To ChildList.Length - 1
                ' Each child has its own Try, so a child that throws while its name or child count
                ' is read is skipped and the search goes on.
                Try
                    'si la methode IsComObject retourne True alors l'objet est un IAccessible
                    If Marshal.IsComObject(ChildList(i)) Then

                        PaneAccessibleObj = CType(ChildList(i), Accessibility.IAccessible)

                        'nous comparons avec le Name de l'objet
                        If getName(PaneAccessibleObj) = sName Then
                            Tracehelp.FinTrace(Me.GetType.ToString, "FindAccessibleItem")

                            Return PaneAccessibleObj
                        Else
                            's'il s'agit d'un conteneur, nous exécutons une recherche récursive
                            If PaneAccessibleObj.accChildCount > 0 Then

                                AccObj = FindAccessibleItem(sName, PaneAccessibleObj)
                                If AccObj IsNot Nothing Then
                                    Tracehelp.FinTrace(Me.GetType.ToString, "FindAccessibleItem")

                                    Return AccObj
                                End If
                            End If
                        End If
                    Else
                        ' A non-COM entry is a simple element with no object of its own. A match
                        ' therefore returns the container, not the element.
                        If parent.accName(ChildList(i)) = sName Then 'Nous ne cherchons pas dans les sous éléments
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
        ''' Vérifier si contient un tag 
        ''' </summary>
        ''' <param name="oAccItem"></param>
        ''' <param name="sStateText"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function hasAccStatetext(ByVal oAccItem As Accessibility.IAccessible, ByVal sStateText As String) As Boolean
            Tracehelp.DebutTrace("UIManager", "hasAccStatetext")
            ' Child ID 0 selects the object itself rather than one of its children. Both sides are
            ' lowercased, so letter case is ignored, but sStateText must still use the OS's
            ' localized state wording.
            Dim lAccList As List(Of String) = getAccStateText(Convert.ToUInt32(oAccItem.accState(0)))

            If lAccList.Contains(sStateText.ToLower) Then
                Tracehelp.FinTrace("UIManager", "hasAccStatetext")

                Return True
            End If
            Tracehelp.FinTrace("UIManager", "hasAccStatetext")

            Return False

        End Function

        ''' <summary>
        ''' Recupériration d'un nom sécurisé d'un Accessible object
        ''' </summary>
        ''' <param name="oacc"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function getName(ByVal oacc As Accessibility.IAccessible) As String
            ' accName is tried first with no argument, then with child ID 0. If both throw, an
            ' empty string is returned, so one unreadable element never aborts a search.
            Try
                Return oacc.accName()
            Catch ex As Exception
                Try
                    Return oacc.accName(0)
                Catch exx As Exception
                    Return ""
                End Try
            End Try

        End Function

    End Class
End Namespace
