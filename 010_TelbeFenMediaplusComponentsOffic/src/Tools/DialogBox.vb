Imports System.Threading

Namespace Tools
    ''' <summary>
    ''' Thin wrapper over user32 window functions. Searches walk the desktop's top-level windows in
    ''' z-order through GetWindow. Titles are matched as lower-cased, trimmed substrings, so an
    ''' empty search string matches every visible window that has a title.
    ''' </summary>
    Public Class DialogBox

#Region "WIN32 API declarations"

        ''' <summary>
        ''' GetWindow is only called with enuWindowCommand values. A zero return ends every
        ''' enumeration loop in this class.
        ''' </summary>
        Private Declare Auto Function GetWindow Lib "user32.dll" ( _
                ByVal hWnd As IntPtr, ByVal wCmd As Integer) As IntPtr

        Private Declare Auto Function GetWindowText Lib "user32.dll" ( _
            ByVal hwnd As IntPtr, ByVal lpString As System.Text.StringBuilder, _
            ByVal cch As Integer) As Integer

        Private Declare Auto Function GetWindowTextLength Lib _
            "user32.dll" (ByVal hwnd As IntPtr) As Integer

        Private Declare Auto Function IsWindowVisible Lib "user32.dll" ( _
            ByVal hwnd As IntPtr) As Boolean

        ''' <summary>
        ''' The desktop window is the root of the top-level list: its GW_CHILD is the topmost
        ''' top-level window in z-order.
        ''' </summary>
        Private Declare Auto Function GetDesktopWindow Lib "user32.dll" () As IntPtr
        Private Declare Auto Function FindWindow Lib "user32.dll" _
            (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr


#End Region

        ''' <summary>
        ''' Result flag of the recursive child search. hasChildWindowTitle clears it and
        ''' hasChildWindowTitleInWindows sets it, so two searches on the same instance must not run
        ''' at the same time.
        ''' </summary>
        Private bFindChildWindow As Boolean = False


        '''<summary>
        ''' Affiche la fenêtre spécifiée par son handle
        '''</summary>
        '''<return>
        ''' valeur non nulle = succès
        ''' valeur nulle = échec
        '''</return>
        Private Declare Auto Function ShowWindow Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal nCmdShow As Int32) As Boolean

        '''<summary>
        ''' Remonte la fenêtre sélectionnée
        '''</summary>
        '''<param name="hwnd">Handle de la fenêtre concernée</param>
        '''<return>
        ''' valeur non nulle = succès
        ''' valeur nulle = échec
        '''</return>
        Private Declare Auto Function SetForegroundWindow Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean

        '''<summary>
        ''' Récupère le handle de la dialog box parente
        '''</summary>
        '''<param name="hWnd">Handle de la fenêtre fille</param>
        '''<return>
        ''' handle > 0  = handle de la fenêtres parente
        ''' handle zero = la fenêtre set top level
        '''</return>
        Private Declare Auto Function GetParent Lib "user32.dll" ( _
        ByVal hWnd As Integer) As Integer

        '''<summary>
        ''' Envoi un message à un programme
        '''</summary>
        '''<param name="hWnd">Handle de la fenêtre concerné</param>
        '''<param name="Msg">Type du message à envoyer</param>
        '''<param name="wParam">Si passage de paramètres</param>
        '''<param name="lParam">Si passage de paramètres</param>
        '''<return>
        ''' le résultat du traitement du message
        '''</return>
        Private Declare Auto Function SendMessage Lib "user32.dll" ( _
        ByVal hWnd As IntPtr, _
        ByVal Msg As Integer, _
        ByVal wParam As IntPtr, _
        ByVal lParam As IntPtr) As IntPtr

        ''' <summary>
        ''' This overload takes an Integer wParam and the others take IntPtr. VB picks among them by
        ''' the argument types.
        ''' </summary>
        Private Declare Auto Function SendMessage Lib "user32.dll" ( _
        ByVal hWnd As IntPtr, _
        ByVal Msg As Integer, _
        ByVal wParam As Integer, _
        ByVal lParam As IntPtr) As IntPtr

        ''' <summary>
        ''' StringBuilder overload: WM_GETTEXT fills the buffer through it and WM_SETTEXT sends its
        ''' text.
        ''' </summary>
        Private Declare Auto Function SendMessage Lib "user32.dll" ( _
        ByVal hWnd As IntPtr, _
        ByVal Msg As Integer, _
        ByVal wParam As IntPtr, _
        ByVal lParam As System.Text.StringBuilder) As IntPtr

        '''<summary>
        ''' Récupère une valeur (style, style étendu...) de la fenêtre concernée
        '''</summary>
        '''<param name="nIndex">Index de la valeur à récupérer</param>
        '''<return>
        ''' valeur non nulle = succès
        ''' valeur nulle = échec
        '''</return>
        <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="GetWindowLong")> _
        Private Shared Function GetWindowLongPtr32(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As IntPtr
        End Function

        ''' <summary>
        ''' 64-bit user32 exports GetWindowLongPtr, while 32-bit user32 only exports GetWindowLong.
        ''' The private wrapper GetWindowLongPtr chooses between the two by process bitness.
        ''' </summary>
        <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="GetWindowLongPtr")> _
        Private Shared Function GetWindowLongPtr64(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As IntPtr
        End Function

        '''<summary>
        ''' Sortant le nom de class de la fenêtre concernée
        '''</summary>
        '''<param name="hWnd">Handle de la fenêtre</param>
        '''<param name="lpClassName">Nom de la class est stockée dans cette variable</param>
        '''<param name="nMaxCount">Longueur maximum de la chaîne </param>
        <Runtime.InteropServices.DllImport("user32.dll", _
           CharSet:=Runtime.InteropServices.CharSet.Auto)> _
        Private Shared Sub GetClassName(ByVal hWnd As IntPtr, ByVal lpClassName As System.Text.StringBuilder, ByVal nMaxCount As Integer)
        End Sub

        ''' <summary>
        ''' Récupérer le handle de la fenêtre qui détient
        '''  actuellement le Focus
        ''' </summary>
        ''' <returns>Retourner le handle sur la fenêtre</returns>
        Private Declare Function GetForegroundWindow Lib "user32.dll" () As IntPtr

        ''' <summary>
        ''' Envoie un message à la fenêtre avec un délai d'attente
        ''' </summary>
        ''' <param name="hWnd">Handle window</param>
        ''' <param name="Msg">Message à envoyer à la fenêtre concernée</param>
        ''' <param name="wParam">Premier paramètre du message</param>
        ''' <param name="lParam">Deuxième paramètre du message</param>
        ''' <param name="fuFlags">Flags spécifiant la manière dont la fonction va Envoyer un message à la fenêtre</param>
        ''' <param name="uTimeout">Spécifie la durée en millisecondes de l'opération. Si le message est envoyé,la fonction ne renvoie rien si l'opération s'effectue avant la fin du délai d'attente</param>
        ''' <param name="lpdwResult">Reçoit le résultat du message</param>
        <Runtime.InteropServices.DllImport("user32.dll", SetLastError:=True)> _
        Private Shared Function SendMessageTimeout(ByVal hWnd As IntPtr, ByVal Msg As Integer, _
        ByVal wParam As IntPtr, ByVal lParam As String, ByVal fuFlags As UInt32, _
        ByVal uTimeout As UInt32, ByVal lpdwResult As IntPtr) As IntPtr
        End Function

        ''' <summary>
        ''' The return value is the thread id. Callers here only read the process id written to
        ''' lpdwProcessId.
        ''' </summary>
        <Runtime.InteropServices.DllImport("user32.dll", SetLastError:=True)> _
        Private Shared Function GetWindowThreadProcessId(ByVal hwnd As IntPtr,
           ByRef lpdwProcessId As Int32) As Int32
        End Function

        ''' <summary>
        ''' Récupère une liste de handle de window
        ''' </summary>
        ''' <param name="sNameWindow">Window Title</param>
        ''' <returns>Retourner une collection de window handle</returns>
        Public Function getHwndWindowList(ByVal sNameWindow As String) As List(Of IntPtr)
            ' Returns the visible top-level windows whose normalized title contains sNameWindow,
            ' in z-order with the topmost first.
            Dim hwnd As IntPtr
            Dim tlisthwnd As New List(Of IntPtr)
            Dim strControlTitle As String

            'Debut Trace 
            TraceHelp.DebutTrace(Me.GetType().ToString(), "getHwndWindowList")

            ' Parcourir la liste des Window Handle par les GetWindow
            ' 1) Appeler la fonction GetWindow en lui passant en premier
            '    paramètre le handle du bureau windows et ajout en second
            '    paramètre qu'il s'agit du 1er enregistrement
            hwnd = GetWindow(GetDesktopWindow(), DialogBox.enuWindowCommand.GW_CHILD)

            ' 2) Boucle tant que le handle retourné est non nul
            Do While hwnd.ToInt32() <> 0

                ' 3) Vérification si le handle correspond à une window
                If IsWindowVisible(hwnd) Then

                    ' 4) Récupération du title de la window selon son handle
                    strControlTitle = GetText(hwnd).ToLower().Trim().Replace(Convert.ToChar(146), Convert.ToChar(39)).Replace(ChrW(&H2019), Convert.ToChar(39)).Replace(Convert.ToChar(160), Convert.ToChar(32))

                    ' Untitled windows are skipped. The title is normalized: character 146 and the
                    ' typographic apostrophe (U+2019) become an apostrophe and 160 (non-breaking
                    ' space) becomes a plain space. The search string is only lowered and trimmed,
                    ' so it must use the plain characters to match.
                    If strControlTitle <> "" Then

                        ' 5) Vérification si le titre de la window contient
                        '    la chaine recherchée
                        If strControlTitle.Contains(sNameWindow.ToLower().Trim()) Then

                            ' 6) Sauvgarder le handle de la window dans la
                            '    collection des handles window
                            tlisthwnd.Add(hwnd)

                        End If

                    End If

                End If

                ' 7) Récupère le handle de la fenetre suivante
                hwnd = GetWindow(hwnd, DialogBox.enuWindowCommand.GW_HWNDNEXT)

            Loop

            'Fin Trace 
            TraceHelp.FinTrace(Me.GetType().ToString(), "getHwndWindowList")

            ' 8) Retourne la collection des handles des fentités 
            Return tlisthwnd

        End Function


        Public Function getHwndWindowList(ByVal sNameWindow As String, ByVal sClassWindow As String) As List(Of IntPtr)
            Dim hwnd As IntPtr
            Dim tlisthwnd As New List(Of IntPtr)
            Dim strControlTitle As String

            'Debut Trace 
            TraceHelp.DebutTrace(Me.GetType().ToString(), "getHwndWindowList")

            ' Parcourir la liste des Window Handle par les GetWindow
            ' 1) Appeler la fonction GetWindow en lui passant en premier
            '    paramètre le handle du bureau windows et ajout en second
            '    paramètre qu'il s'agit du 1er enregistrement
            hwnd = GetWindow(GetDesktopWindow(), DialogBox.enuWindowCommand.GW_CHILD)

            ' 2) Boucle tant que le handle retourné est non nul
            Do While hwnd.ToInt32() <> 0

                ' 3) Vérification si le handle correspond à une window
                If IsWindowVisible(hwnd) Then

                    ' 4) Récupération du title de la window selon son handle
                    strControlTitle = GetText(hwnd).ToLower().Trim().Replace(Convert.ToChar(146), Convert.ToChar(39)).Replace(ChrW(&H2019), Convert.ToChar(39)).Replace(Convert.ToChar(160), Convert.ToChar(32))

                    If strControlTitle <> "" Then

                        ' 5) Vérification si le titre de la window contient
                        '    la chaine recherchée
                        If strControlTitle.Contains(sNameWindow.ToLower().Trim()) Then

                            ' Class names are compared whole and case-insensitively, whereas
                            ' titles are compared as substrings.
                            If getWindowClassName(hwnd).ToLower().Trim() = sClassWindow.ToLower.Trim() Then

                                ' 6) Sauvgarder le handle de la window dans la
                                '    collection des handles window
                                tlisthwnd.Add(hwnd)

                            Else

                                hasChildWindowTitle(hwnd, sClassWindow)

                            End If

                        End If

                    End If

                End If

                ' 7) Récupère le handle de la fenetre suivante
                hwnd = GetWindow(hwnd, DialogBox.enuWindowCommand.GW_HWNDNEXT)

            Loop

            'Fin Trace 
            TraceHelp.FinTrace(Me.GetType().ToString(), "getHwndWindowList")

            ' 8) Retourne la collection des handles des fentités 
            Return tlisthwnd

        End Function


        ''' <summary>
        ''' Keeps visible top-level windows whose title contains sNameWindow and that also have a
        ''' descendant whose title contains sChildWindowTitle.
        ''' </summary>
        Public Function getHwndWindowList(ByVal sNameWindow As String, ByVal sChildWindowTitle As String, ByVal bChild As Boolean) As List(Of IntPtr)
            Dim hwnd As IntPtr
            Dim tlisthwnd As New List(Of IntPtr)
            Dim strControlTitle As String

            'Debut Trace 
            TraceHelp.DebutTrace(Me.GetType().ToString(), "getHwndWindowList")


            ' Parcourir la liste des Window Handle par les GetWindow
            ' 1) Appeler la fonction GetWindow en lui passant en premier
            '    paramètre le handle du bureau windows et ajout en second
            '    paramètre qu'il s'agit du 1er enregistrement
            hwnd = GetWindow(GetDesktopWindow(), DialogBox.enuWindowCommand.GW_CHILD)

            ' 2) Boucle tant que le handle retourné est non nul
            Do While hwnd.ToInt32() <> 0

                ' 3) Vérification si le handle correspond à une window
                If IsWindowVisible(hwnd) Then

                    ' 4) Récupération du title de la window selon son handle
                    strControlTitle = GetText(hwnd).ToLower().Trim().Replace(Convert.ToChar(146), Convert.ToChar(39)).Replace(ChrW(&H2019), Convert.ToChar(39)).Replace(Convert.ToChar(160), Convert.ToChar(32))

                    If strControlTitle <> "" Then

                        ' 5) Vérification si le titre de la window contient
                        '    la chaine recherchée
                        If strControlTitle.Contains(sNameWindow.ToLower().Trim()) Then

                            ' A window is only added when bChild is True.
                            If bChild Then
                                ' The descendant search goes depth first through the whole child
                                ' tree and stops at the first match.
                                If hasChildWindowTitle(hwnd, sChildWindowTitle) Then
                                    tlisthwnd.Add(hwnd)
                                End If

                            End If

                        End If

                    End If

                End If

                ' 7) Récupère le handle de la fenetre suivante
                hwnd = GetWindow(hwnd, DialogBox.enuWindowCommand.GW_HWNDNEXT)

            Loop

            'Fin Trace 
            TraceHelp.FinTrace(Me.GetType().ToString(), "getHwndWindowList")

            ' 8) Retourne la collection des handles des fentités 
            Return tlisthwnd

        End Function

        ''' <summary>
        ''' Récupère le titre d'une fenêtre
        ''' </summary>
        ''' <param name="hWnd">Handle window</param>
        ''' <returns>Retourner le titre de la window</returns>
        Public Function GetText(ByVal hWnd As IntPtr) As String
            'Debut Trace 
            TraceHelp.DebutTrace(Me.GetType().ToString(), "GetText")

            ' Déclaration de variable locale
            Dim len As Integer

            ' Vérification que le handle de la fenêtre est correcte
            If hWnd.ToInt32() <= 0 Then
                'Fin Trace 
                TraceHelp.FinTrace(Me.GetType().ToString(), "GetText")

                ' Retourner une chaine vide
                Return ""
            End If

            ' Récupère la longueur du texte
            len = GetWindowTextLength(hWnd)

            ' Vérification que la longueur du texte est non nulle
            If len = 0 Then
                'Fin Trace 
                TraceHelp.FinTrace(Me.GetType().ToString(), "GetText")

                ' Retourne une chaine vide
                Return ""
            End If

            ' Création d'une chaine multi-octaet pour stocker le titre 
            Dim sb As New System.Text.StringBuilder("", len + 1)

            ' Récupération du title de la window par son handle
            GetWindowText(hWnd, sb, sb.Capacity)
            'Fin Trace 
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetText")

            ' Retourne la chaine multi-octet
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Retourner l'id du process par le handle de la window
        ''' </summary>
        ''' <param name="hwnd">Le handle de la window</param>
        ''' <returns>l'id du process</returns>
        Public Function getProcessIdByHwnd(ByVal hwnd As Integer) As Integer
            Dim idProcess As Int32

            ' The thread id returned by the call is discarded; only the process id is kept.
            GetWindowThreadProcessId(New IntPtr(hwnd), idProcess)

            Return idProcess

        End Function

        ''' <summary>
        ''' Récupéré le handle de la dialogBox par son nom
        ''' </summary>
        ''' <param name="sWindowName">Le nom de la dialogBox</param>
        ''' <param name="sClassName">La class de la dialogBox</param>
        ''' <returns>Retourner l'handle sur la dialogBox</returns>
        Public Function findHwndWindow(ByVal sWindowName As String, ByVal sClassName As String) As IntPtr

            ' FindWindow only looks at top-level windows and needs the full title, not a substring
            ' as in getHwndWindowList. Passing Nothing as sClassName lets any class match.
            Return FindWindow(sClassName, sWindowName)

        End Function

        ''' <summary>
        '''  Recherche si la dialog box est child (fils) par rapport au window parent
        ''' </summary>
        ''' <param name="hwnd">Window à tester</param>
        ''' <param name="parentHandle">Window Parent</param>
        ''' <returns>Retourner un valeur booleenne</returns>
        Public Function findHwndWindow(ByVal hwnd As IntPtr, ByVal parentHandle As IntPtr) As Boolean

            'La collexion des handle
            Dim tlisthwnd As New List(Of IntPtr)
            ' Only direct children of parentHandle are tested, so a window nested deeper returns
            ' False.
            Dim retW As IntPtr

            'Debut Trace 
            TraceHelp.DebutTrace(Me.GetType().ToString(), "findHwndWindow")

            ' Récuperer le premier enregistrement puis les suivants
            retW = GetWindow(parentHandle, DialogBox.enuWindowCommand.GW_CHILD)

            ' Boucle jusqu'à ce que tous les enregistrement soit récupérés
            Do While retW.ToInt32() <> 0

                ' Tester la présence du handle de la dialog box handle parmi les child
                If retW = hwnd Then

                    'Fin Trace 
                    TraceHelp.FinTrace(Me.GetType().ToString(), "findHwndWindow")

                    ' Si tel est le cas retourner un boolean à true
                    Return True

                End If

                ' Récup de l'enregistrement suivant
                retW = GetWindow(retW, DialogBox.enuWindowCommand.GW_HWNDNEXT)

            Loop

            'Fin Trace 
            TraceHelp.FinTrace(Me.GetType().ToString(), "findHwndWindow")

            ' Retourne False
            Return False


        End Function

        ''' <summary>
        ''' Afficher la dialog box sur l'écran
        ''' </summary>
        ''' <param name="lptr">Handle sur la dialog box</param>
        ''' <param name="eState">Style d'affichage de la dialog box</param>
        ''' <returns>Retourner une valeur booleene</returns>
        ''' <remarks>Nécessite la déclaration de ShowWindow</remarks>
        Public Function showHwndWindow(ByVal lptr As IntPtr, ByVal eState As DialogBox.enuWindowShowStyle) As Boolean

            ' Agir: Populariser la dialog box
            Return ShowWindow(lptr, eState)

        End Function

        ''' <summary>
        ''' Remonte la fenêtre sélectionnée
        ''' </summary>
        ''' <param name="lHandle">Handle sur la dialog box</param>
        Public Sub setForeGroundHwnd(ByVal lHandle As IntPtr)

            ' The Boolean result is dropped, so the caller cannot tell whether the window came to
            ' the foreground.
            SetForegroundWindow(lHandle)

        End Sub

        ''' <summary>
        ''' Fermer les boîtes de dialogue enfants de la fenêtre parente
        ''' </summary>
        ''' <param name="parentHandle">Handle de la fenêtre parente</param>
        Public Sub closeChildWindows(ByVal parentHandle As IntPtr)

            'Debut Trace 
            TraceHelp.DebutTrace(Me.GetType().ToString(), "closeChildWindows")

            ' retW: return Window
            Dim retW As IntPtr

            ' Récupérer le handle de la fenêtre précédente
            retW = GetWindow(parentHandle, DialogBox.enuWindowCommand.GW_HWNDPREV)

            ' Boucler jusqu'à ce tout les handles récupérés
            Do While retW.ToInt32() <> 0

                ' GW_HWNDPREV walks from parentHandle toward the top of the z-order, so only
                ' windows above the parent are examined. The buffer is the title length plus 1 for
                ' the terminating null, e.g. capacity 11 for a 10-character title. A window is
                ' kept only if it is titled, visible, has the modal-frame extended bit and has
                ' parentHandle as its direct parent. For the first such window, its own dialogs
                ' are closed first, depth first, then the window itself, and the method returns.
                ' One call therefore closes at most one direct dialog and its descendants.
                Dim windowText As New System.Text.StringBuilder("", GetWindowTextLength(retW) + 1)

                'Verifer la longuer du Text
                If GetWindowText(retW, windowText, windowText.Capacity) > 0 Then

                    ' Vérification si la fenêtre est visible
                    If IsWindowVisible(retW) = True Then

                        ' Si la fenêtre est modal
                        If (GetWindowLongPtr(retW, DialogBox.enuWindowMessage.GWL_EXSTYLE).ToInt32() And 1) <> 0 Then

                            ' Si la dialog est child par rapport a la  
                            ' window de Word et appartient au même processus
                            If GetParent(retW.ToInt32()) = parentHandle.ToInt32() Then

                                ' Action : Fermer la dialogBox

                                ' Déstruction des boites de dialogue enfant
                                closeChildWindows(retW)

                                ' Fermeture de la dialog box
                                closeWindow(retW)

                                'Fin Trace 
                                TraceHelp.FinTrace(Me.GetType().ToString(), "closeChildWindows")

                                ' Retour de la fonction 
                                Return
                            End If

                        End If

                    End If

                End If


                ' Récupérer le handle précédent
                retW = GetWindow(retW, DialogBox.enuWindowCommand.GW_HWNDPREV)

            Loop


            'Fin Trace 
            TraceHelp.FinTrace(Me.GetType().ToString(), "closeChildWindows")

        End Sub

        ''' <summary>
        ''' Fermeture des fenêtres enfants de chaque fenêtre de la liste
        ''' </summary>
        ''' <param name="tlisthwnd">La liste des handles</param>
        Public Sub closeChildWindows(ByVal tlisthwnd As List(Of IntPtr))
            ' Each handle gets its own closeChildWindows call, and every window closed adds at
            ' least one second through closeWindow.
            Dim hwnd As IntPtr
            For Each hwnd In tlisthwnd
                closeChildWindows(hwnd)
            Next

        End Sub


        ''' <summary>
        ''' Faire la recherche si a window parent possede une fenetre child ouverte 
        ''' </summary>
        ''' <param name="parentHandle">Le handle de la window parent</param>
        ''' <returns>Retourner un boolean</returns>
        Public Function hasChildWindowsOpened(ByVal parentHandle As IntPtr) As Boolean

            'Debut Trace 
            TraceHelp.DebutTrace(Me.GetType().ToString(), "hasChildWindowsOpened")

            ' retW: return Window handle
            Dim retW As IntPtr

            ' Récupérer le handle de la fenêtre précédente
            retW = GetWindow(parentHandle, DialogBox.enuWindowCommand.GW_HWNDPREV)

            ' Boucler jusqu'à ce que tout les handles récupérés
            Do While retW.ToInt32() <> 0


                'Récuperer le texte de la window
                Dim windowText As New System.Text.StringBuilder("", GetWindowTextLength(retW) + 1)

                'Verifer la longuer du Text
                If GetWindowText(retW, windowText, windowText.Capacity) > 0 Then

                    ' Vérification si la fenêtre est visible
                    If IsWindowVisible(retW) Then

                        ' Si la fenêtre est modal
                        If (GetWindowLongPtr(retW, DialogBox.enuWindowMessage.GWL_EXSTYLE).ToInt32() And 1) <> 0 Then

                            ' Si la dialog est child par rapport a la window parent
                            ' et appartient au même processus
                            If getParentWindow(parentHandle.ToInt32(), retW.ToInt32()) = parentHandle.ToInt32() Then

                                'Fin Trace 
                                TraceHelp.FinTrace(Me.GetType().ToString(), "hasChildWindowsOpened")

                                ' closeChildWindows requires parentHandle to be the direct parent.
                                ' Here, getParentWindow accepts parentHandle anywhere among the
                                ' dialog's ancestors.
                                Return True

                            End If

                        End If

                    End If

                End If

                ' Récupérer le handle précédent
                retW = GetWindow(retW, DialogBox.enuWindowCommand.GW_HWNDPREV)

            Loop


            'Fin Trace 
            TraceHelp.FinTrace(Me.GetType().ToString(), "hasChildWindowsOpened")

            ' False also when no window above parentHandle in z-order is titled, visible and has
            ' the modal-frame bit.
            Return False

        End Function

        ''' <summary>
        ''' Destruire La DialogBox par son handle
        ''' </summary>
        ''' <param name="lPtr">Handle de la dialog box</param>
        Public Sub closeWindow(ByVal lPtr As IntPtr)

            ' New IntPtr is zero, so WM_CLOSE is sent with both parameters set to 0.
            Dim wParam As New IntPtr
            Dim lParam As New IntPtr

            ' Envoi le message pour destruire la dialogbox
            SendMessage(lPtr, enuWindowMessage.WM_CLOSE, wParam, lParam)

            ' SendMessage returns only after the window has handled WM_CLOSE. The sleep then
            ' blocks one more second, so closing five windows takes at least five seconds.
            Thread.Sleep(1000)

        End Sub

        ''' <summary>
        ''' Destruire la collection des window par leur handle
        ''' </summary>
        ''' <param name="tlisthwnd">La liste ds handles</param>
        Public Sub closeWindow(ByVal tlisthwnd As List(Of IntPtr))

            Dim hwnd As IntPtr

            ' Handles are closed in list order, each followed by the one-second pause.
            For Each hwnd In tlisthwnd

                closeWindow(hwnd)

            Next

        End Sub

        ''' <summary>
        ''' Récupérer le style par le handle la fenêtre
        ''' </summary>
        ''' <param name="hwnd">Le handle de la window</param>
        ''' <param name="eStateWindow">Le style de la window</param>
        ''' <returns>Retourner une valeur bouleenne</returns>
        Public Function getWindowStyle(ByVal hwnd As IntPtr, ByVal eStateWindow As DialogBox.enuWindowStyle) As Boolean

            ' eStateWindow is a bit mask tested against GWL_STYLE. A combined mask returns True
            ' when any one of its bits is set, not only when all are.
            Return (GetWindowLongPtr(hwnd, enuWindowMessage.GWL_STYLE).ToInt32() And CInt(eStateWindow)) <> 0

        End Function

        ''' <summary>
        ''' Récupère une valeur (style, style étendu...) de la fenêtre concernée
        ''' </summary>
        ''' <param name="hWnd">Handle de la fenêtre</param>
        ''' <param name="nIndex">Index de la valeur qui doit être récupérée</param>
        ''' <returns>Retourner la valeur récupérée</returns>
        Private Function GetWindowLongPtr(ByVal hWnd As IntPtr, ByVal nIndex As DialogBox.enuWindowMessage) As IntPtr
            Dim rethwnd As IntPtr

            ' IntPtr.Size is 8 only in a 64-bit process.
            If IntPtr.Size = 8 Then
                rethwnd = GetWindowLongPtr64(hWnd, nIndex)
            Else
                rethwnd = GetWindowLongPtr32(hWnd, nIndex)
            End If

            Return rethwnd

        End Function

        ''' <summary>
        ''' Récuperer et vérivier si la window à un enfant
        ''' </summary>
        ''' <param name="parentHandle">le parent hanldle</param>
        ''' <param name="sChildWindowTitle">le titre de la window child</param>
        ''' <returns>Retourner une valeur bouleenne</returns>
        ''' <remarks>Permet d'appeler la recherche la chaine de charactere dans un child aux quelles si le 
        ''' message et envoyer mais le window ne le reçoit pas</remarks>
        Private Function hasChildWindowTitle(ByVal parentHandle As IntPtr, ByVal sChildWindowTitle As String) As Boolean

            ' The flag must be cleared first: hasChildWindowTitleInWindows returns at once while
            ' it is still True from an earlier search.
            bFindChildWindow = False
            hasChildWindowTitleInWindows(parentHandle, sChildWindowTitle)
            Return bFindChildWindow

        End Function

        ''' <summary>
        ''' Returns parenthandle when it is the parent, grandparent or any higher ancestor of
        ''' childHandle, and 0 otherwise. Example: for the chain dialog, panel, parent, the call
        ''' getParentWindow(parent, dialog) recurses once through panel and returns parent.
        ''' </summary>
        Public Function getParentWindow(ByVal parenthandle As Integer, ByVal childHandle As Integer) As Integer

            'Debut Trace 
            TraceHelp.DebutTrace(Me.GetType().ToString(), "getParentWindow")

            ' A window does not count as its own ancestor: equal handles give 0.
            If parenthandle <> childHandle Then

                Dim lhParent As Integer
                ' A 0 from GetParent ends the climb and the result is 0.
                lhParent = GetParent(childHandle)

                'Si window ne contient pas de parent window
                ' Set Top level
                If lhParent <> 0 Then

                    ' Si window a un parent 
                    If lhParent = parenthandle Then

                        ' Si affirmatifs retourner le Handle du parent
                        'Fin Trace 
                        TraceHelp.FinTrace(Me.GetType().ToString(), "getParentWindow")

                        ' Retourner l'handle du parent
                        Return parenthandle
                    Else

                        'Recherche par récursivité si le parent est le vrai parent de l'enfant
                        'Fin Trace 
                        TraceHelp.FinTrace(Me.GetType().ToString(), "getParentWindow")

                        ' Appeler la fonction 
                        Return getParentWindow(parenthandle, lhParent)

                    End If

                End If

            End If

            'Fin Trace 
            TraceHelp.FinTrace(Me.GetType().ToString(), "getParentWindow")

            ' Retourner 0 si le parent ne correspond a pas l'enfant
            Return 0


        End Function

        ''' <summary>
        ''' Récupérer le nom de la class par le handle
        ''' </summary>
        ''' <param name="lhwnd">Handle de la window</param>
        ''' <returns>RetOurner le nom de la class de la window</returns>
        Public Function getWindowClassName(ByVal lhwnd As IntPtr) As String

            'Créer des variables de travail
            Dim NomClass As New System.Text.StringBuilder(256)

            ' Agir :> Récupérer le nom de la class vis son handle
            GetClassName(lhwnd, NomClass, 256)

            ' Retourner un valeur en sortie
            Return NomClass.ToString()

        End Function

        ''' <summary>
        ''' Searches the descendants of parentHandle depth first, but not parentHandle itself, for a
        ''' title containing sChildWindowTitle. The result goes into bFindChildWindow. An empty
        ''' sChildWindowTitle matches the first child that has any title.
        ''' </summary>
        Private Sub hasChildWindowTitleInWindows(ByVal parentHandle As IntPtr, ByVal sChildWindowTitle As String)
            'Debut Trace 
            TraceHelp.DebutTrace(Me.GetType().ToString(), "hasChildWindowTitleInWindows")

            ' Lets later sibling branches stop as soon as a deeper call has found a match.
            If bFindChildWindow Then
                'Fin Trace 
                TraceHelp.FinTrace(Me.GetType().ToString(), "hasChildWindowTitleInWindows")
                Return
            End If

            'Actualiser la window
            SendMessageTimeout(parentHandle, 4100, New IntPtr(0), Nothing, 2UI, 1000UI, IntPtr.Zero)
            ' Récupéer le handle de la fenêtre enfant
            Dim retW As IntPtr = GetWindow(parentHandle, DialogBox.enuWindowCommand.GW_CHILD)

            ' Boucler jusqu'à la récupération de tout les handles sur chaque 
            ' fenêtre enfant
            Do While retW.ToInt32() <> 0

                'Actualiser la window
                SendMessageTimeout(retW, 4100, New IntPtr(0), Nothing, 2UI, 1000UI, IntPtr.Zero)

                ' Récupèrer le title de chaque enfant
                Dim strText As String = GetText(retW).ToLower().Trim().Replace(Convert.ToChar(146), Convert.ToChar(39)).Replace(ChrW(&H2019), Convert.ToChar(39)).Replace(Convert.ToChar(160), Convert.ToChar(32))

                ' Si tel est le cas vérifier si contient la chaine passée en 
                ' argument
                If strText <> "" Then

                    ' Same title normalization as the top-level searches. The search string is
                    ' only lowered and trimmed.
                    If strText.Contains(sChildWindowTitle.ToLower().Trim()) Then

                        'Flag :> True 
                        bFindChildWindow = True

                        'Fin Trace 
                        TraceHelp.FinTrace(Me.GetType().ToString(), "hasChildWindowTitleInWindows")
                        Return

                    End If

                End If

                ' Récupérer le handle de chaque enfant de la window parent
                If GetWindow(retW, DialogBox.enuWindowCommand.GW_CHILD).ToInt32() <> 0 Then

                    ' Lancer la récursivité (scrolling dans tous les child window)
                    hasChildWindowTitleInWindows(retW, sChildWindowTitle)

                    ' Si child window contenant la chaine recherherchée 
                    ' Sortie de la récursivité
                    If bFindChildWindow Then
                        'Fin Trace 
                        TraceHelp.FinTrace(Me.GetType().ToString(), "hasChildWindowTitleInWindows")
                        ' Passes the match found in the subtree up and skips the remaining
                        ' siblings.
                        Return
                    End If
                End If

                ' Récupèrer le prochain handle 
                retW = GetWindow(retW, DialogBox.enuWindowCommand.GW_HWNDNEXT)
            Loop

            'Fin Trace 
            TraceHelp.FinTrace(Me.GetType().ToString(), "hasChildWindowTitleInWindows")
        End Sub

        ''' <summary>
        ''' Récupérer la liste des enfants de la window parente par le handle et le titre de la window
        ''' </summary>
        ''' <param name="sChildWindowTitle">Le titre de la window</param>
        ''' <returns>Retourner une liste des handle de toutes les windows enfants</returns>
        Public Function getHwndChildWindowList(ByVal sChildWindowTitle As String) As List(Of IntPtr)
            ' Returns visible, titled top-level windows that have a descendant whose title
            ' contains sChildWindowTitle. The top-level title itself is not compared.
            Dim hwnd As IntPtr
            Dim lChildWindowList As New List(Of IntPtr)
            Dim strControlTitle As String

            'Debut Trace 
            TraceHelp.DebutTrace(Me.GetType().ToString(), "getHwndChildWindowList")

            ' 1) Appeler la fonction GetWindow en lui passant en premier
            '    paramètre le handle du bureau windows et ajout en second
            '    paramètre qu'il s'agit du 1er enregistrement
            hwnd = GetWindow(GetDesktopWindow(), DialogBox.enuWindowCommand.GW_CHILD)

            ' 2) Boucle tant que le handle retourné est non nul
            Do While hwnd.ToInt32() <> 0

                ' 3) Vérification si le handle correspond à une window
                If IsWindowVisible(hwnd) Then

                    ' 4) Récupération du title de la window selon son handle
                    strControlTitle = GetText(hwnd).ToLower().Trim().Replace(Convert.ToChar(146), Convert.ToChar(39)).Replace(ChrW(&H2019), Convert.ToChar(39)).Replace(Convert.ToChar(160), Convert.ToChar(32))

                    ' An untitled top-level window is skipped even when one of its children would
                    ' match.
                    If strControlTitle <> "" Then

                        ' 5) Vérification si le titre de la window contient la chaine recherchée
                        If hasChildWindowTitle(hwnd, sChildWindowTitle) Then

                            ' 6) Sauvgarder le handle de la window dans la collection des handles window
                            lChildWindowList.Add(hwnd)

                        End If

                    End If

                End If

                ' 7) Récupère le handle de la fenetre suivante
                hwnd = GetWindow(hwnd, DialogBox.enuWindowCommand.GW_HWNDNEXT)

            Loop

            'Fin Trace 
            TraceHelp.FinTrace(Me.GetType().ToString(), "getHwndChildWindowList")

            Return lChildWindowList
        End Function

        ''' <summary>
        ''' Récupérer La liste des windows enfants d'une window parente vis son Classname
        ''' </summary>
        ''' <param name="parentHandle">Le handle de la window parente</param>
        ''' <param name="sChildWindowClass">Le NomClass de la window recherchée</param>
        ''' <returns>Retourner une liste de tous les handles de toutes les windows enfants</returns>
        Public Function getHwndChildWindowList(ByVal parentHandle As IntPtr, ByVal sChildWindowClass As String) As List(Of IntPtr)

            ' Only direct children of parentHandle are compared, not deeper descendants. Class
            ' names are compared whole and case-insensitively.
            Dim hwnd As IntPtr
            Dim lChildWindowList As New List(Of IntPtr)

            'Debut Trace 
            TraceHelp.DebutTrace(Me.GetType().ToString(), "getHwndChildWindowList")

            ' 1) Appeler la fonction GetWindow en lui passant en premier
            '    paramètre le handle de la window parente et ajout en second
            '    paramètre qu'il s'agit du 1er enregistrement
            hwnd = GetWindow(parentHandle, DialogBox.enuWindowCommand.GW_CHILD)

            ' 2) Boucle tant que le handle retourné est non nul
            Do While hwnd.ToInt32() <> 0

                ' 3) Vérification si le nom de la class de la window correspond avec la chaine recherchée
                If getWindowClassName(hwnd).ToLower() = sChildWindowClass.ToLower() Then

                    ' 4) Sauvgarder le handle de la window dans la collection des handles window
                    lChildWindowList.Add(hwnd)

                End If

                ' 5) Récupère le handle de la fenêtre suivante
                hwnd = GetWindow(hwnd, DialogBox.enuWindowCommand.GW_HWNDNEXT)

            Loop

            'Fin Trace 
            TraceHelp.FinTrace(Me.GetType().ToString(), "getHwndChildWindowList")

            Return lChildWindowList

        End Function

        ''' <summary>
        ''' Vérifier si la window est visible
        ''' </summary>
        ''' <param name="hwnd">Le handle de la window</param>
        ''' <returns>Retourner une valeur bouleenne</returns>
        Public Function isWndVisible(ByVal hwnd As IntPtr) As Boolean

            Return IsWindowVisible(hwnd)

        End Function

        ''' <summary>
        ''' Reads the text of the first child of Parenthandle, not of Parenthandle itself. The
        ''' 256-character buffer and wParam of 256 allow at most 255 characters plus the terminating
        ''' null.
        ''' </summary>
        Public Function GetTextObject(ByVal Parenthandle As IntPtr) As String
            Dim v_length As IntPtr = New IntPtr(256)
            Dim v_buffer As New System.Text.StringBuilder("", 256)


            'Debut Trace 
            TraceHelp.DebutTrace(Me.GetType().ToString(), "GetTextObject")

            Dim nLenght As Integer
            nLenght = SendMessage(GetWindow(Parenthandle, DialogBox.enuWindowCommand.GW_CHILD), enuWindowMessage.WM_GETTEXT, v_length, v_buffer).ToInt32()

            Dim ctreturn As String = v_buffer.ToString()

            'Fin Trace 
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetTextObject")

            Return ctreturn

        End Function

        ''' <summary>
        ''' Sets the text of the first child of Parenthandle to sText. Other children are left
        ''' unchanged.
        ''' </summary>
        Public Sub SetTextObject(ByVal Parenthandle As IntPtr, _
                                 ByVal sText As System.Text.StringBuilder)
            Dim v_length As IntPtr = New IntPtr(256)
            Dim v_buffer As New System.Text.StringBuilder("", 256)

            Dim nLenght As Integer
            nLenght = SendMessage(GetWindow(Parenthandle, DialogBox.enuWindowCommand.GW_CHILD), enuWindowMessage.WM_SETTEXT, v_length, sText).ToInt32()

        End Sub

#Region "Enumérations"

        ''' <summary>
        ''' These values are passed unchanged as nCmdShow to ShowWindow.
        ''' </summary>
        Public Enum enuWindowShowStyle

            Hide = 0
            ShowNormal = 1
            ShowMinimized = 2
            ShowMaximized = 3

            'etc...
        End Enum

        ''' <summary>
        ''' GWL_ values are GetWindowLong indexes, WS_EX_DLGMODALFRAME is an extended-style bit and
        ''' WM_ values are message ids. The literal 1 in the modal tests of closeChildWindows and
        ''' hasChildWindowsOpened equals WS_EX_DLGMODALFRAME.
        ''' </summary>
        Private Enum enuWindowMessage

            GWL_STYLE = (-16)

            WS_EX_DLGMODALFRAME = &H1
            GWL_EXSTYLE = (-20)
            WM_CLOSE = &H10
            WM_GETTEXT = &HD
            WM_SETTEXT = &HC

        End Enum

        ''' <summary>
        ''' These are Win32 GetWindow command codes and must not be renumbered.
        ''' </summary>
        Private Enum enuWindowCommand

            GW_HWNDFIRST = 0
            GW_HWNDLAST = 1
            GW_HWNDNEXT = 2
            GW_HWNDPREV = 3
            GW_OWNER = 4
            GW_CHILD = 5
            GW_ENABLEDPOPUP = 6

            'etc ...

        End Enum

        ''' <summary>
        ''' Bits of GWL_STYLE, tested by getWindowStyle.
        ''' </summary>
        Public Enum enuWindowStyle

            Minimize = &H20000000          'Hex   20000000
            Maximize = &H10000000          'Hex   10000000
            Dialog = &H400000           'Hex   00400000

            'etc ...
        End Enum

#End Region

    End Class
End Namespace
