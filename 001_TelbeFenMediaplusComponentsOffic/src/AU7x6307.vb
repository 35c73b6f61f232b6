' Runs an Outlook distribution-list exercise as a staged assigned unit. The stages expect to run
' in the order PreInit, Init, InitComplete, PreTest, Test, TestComplete, because later stages read
' what earlier ones set. Each stage passes its shared checks to the matching My.Component helper
' and returns the first non-Ok ReadyState it gets. Init builds an exercise contacts folder, and
' InitComplete records a start time and the expected member addresses from the resources. Test
' gathers the distribution lists created after that time, saves them and scores 100 only if one
' has the expected title and an expected member; TestComplete closes and deletes those lists and
' restores the settings saved in PreInit.
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Core

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.My.Component.Resources


Friend Class AU7x6307
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Filled by PreInit (SaveRegistryValues, SaveParamUser) and read back by TestComplete
    ''' (RestoreRegistryValues, RestoreParamUser), so this one instance must survive the whole run.
    ''' </summary>
    Private userParameters As UserParameters = New UserParameters()
    Private jalralorManager As JalralorFolderManager = New JalralorFolderManager()
    Private common As Tools.Common = New Tools.Common()
    Private dialogBox As DialogBox = New DialogBox()

    ''' <summary>
    ''' Distribution lists counted as created during the exercise, rebuilt by GetListOfNewListDist
    ''' in both Test and TestComplete.
    ''' </summary>
    Private newDistLists As List(Of DistListItem)
    ''' <summary>
    ''' Start of the exercise, set in InitComplete; only lists whose CreationTime is strictly later
    ''' count as new. With dateInit at 10:00:00, a list created at 10:05 is picked up and one
    ''' created at 09:59 is not.
    ''' </summary>
    Private dateInit As DateTime
    ''' <summary>
    ''' The item that equalItem compares against. Callers must assign it just before each
    ''' Exists(AddressOf equalItem) call, because List predicates take no extra argument.
    ''' </summary>
    Private currentDistList As DistListItem
    ''' <summary>
    ''' Expected member addresses built in InitComplete; a list passes findContact if any of its
    ''' members matches one of these.
    ''' </summary>
    Private contacts As New List(Of String)

    ''' <summary>
    ''' Member address currently being checked, set by findContact right before
    ''' contacts.Exists(AddressOf findContactName).
    ''' </summary>
    Private memberAddress As String = String.Empty
    ''' <summary>
    ''' Lists found open in an inspector during the last GetListOfNewListDist call; Test uses it to
    ''' bring a relevant list's window to the front.
    ''' </summary>
    Private openedDistListItems As List(Of DistListItem)

#Region "Exceptions management"
    ''' <summary>
    ''' One error number per stage, attached to the wrapping WindowsApplicationException so a logged
    ''' failure shows which stage raised it.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x6307_PreInit_Error = 42506720
        AU7x6307_Init_Error = 42506721
        AU7x6307_InitComplete_Error = 42506722
        AU7x6307_PreTest_Error = 42506723
        AU7x6307_Test_Error = 42506724
        AU7x6307_TestComplete_Error = 42506725
        AU7x6307_GetListOfNewListDist_Error = 42506726
    End Enum
#End Region


#Region "Proprietés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#Region "Properties Components"
    ''' <summary>
    ''' Chemin des composants  
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths
        Get
            Return MyBase.Paths
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property
#End Region

#End Region


    ''' <summary>
    ''' Precondition de l'unité d'assignation.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try

            Dim retour As AssignedUnit.ReadyState

#Region "Initialisation"

            ' initAU must run first because it prepares Resources. Each following check returns
            ' its non-Ok state unchanged, so the order of the checks decides which failure the
            ' caller sees.
            retour = My.Component.PreInit.initAU(Resources)

            If retour.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return retour
            End If

#End Region

#Region "Vérfication de l'application"

            retour = My.Component.PreInit.IsValidApplication()

            If retour.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return retour
            End If

#End Region

#Region "Vérification si la boite de dialogue est fermée"

            retour = My.Component.PreInit.IsDialogBoxClosed()

            If retour.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return retour
            End If

#End Region

#Region "Sauvegarde des valeurs d'initialisation"
            ' Saves the current registry values into userParameters before any common task changes
            ' them; TestComplete puts them back.
            My.Component.PreInit.SaveRegistryValues(userParameters)
#End Region

#Region "Tâches communes"

            retour = My.Component.PreInit.CommonTasks(AuResources.ApplicationProcessName, Paths)

            If retour.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return retour
            End If

#End Region

#Region "Vérification que le compte outlook est correct"
            retour = My.Component.PreInit.isCorrectAccount()

            If retour.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return retour
            End If
#End Region

#Region "Sauvegarde du profile utilisateur"

            ' Saves the user's Outlook settings only after the account check has passed;
            ' TestComplete restores them with RestoreParamUser.
            My.Component.PreInit.SaveParamUser(userParameters)

#End Region

            ' Opens the Contacts explorer maximized, which is the view PreTest later expects when
            ' it checks for an explorer showing contact items.
            common.displayExplorer(OlDefaultFolders.olFolderContacts, OlWindowState.olMaximized)

#Region "Tâches finales"

            retour = My.Component.PreInit.FinalTasks()

            If retour.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return retour
            End If

#End Region


        Catch wAppEx As Common.Exceptions.WindowsApplicationException

            ' An exception already of the application type is rethrown with a bare Throw, so its
            ' stack and error number are kept. Any other exception is wrapped below.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As System.Exception
            Dim wAppEx As Common.Exceptions.WindowsApplicationException

            wAppEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)

            ' Tags the wrapper with this stage's number before it is logged and thrown.
            wAppEx.ErrorNumber = enuExceptionNumber.AU7x6307_PreInit_Error
            Trace.TraceError("Error : " & wAppEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw wAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every check returned Ok.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Traitement d'initialisation de l'unité d'assignation.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim exerciceFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim folderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try

#Region "Tâches Communes"

            Dim retour As AssignedUnit.ReadyState

            retour = My.Component.Init.CommonTasks()

            If retour.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return retour
            End If
#End Region
            folderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()

            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.Workingfolder

            ' Creates the exercise folder under the default Contacts folder. PreTest, Test and
            ' TestComplete later look it up again through getJalralorExerciseFolder.
            exerciceFolder = jalralorManager.createJalralorExerciseFolder(OlDefaultFolders.olFolderContacts)
            ' Makes the folder's contacts appear as an address list in the Outlook Address Book.
            exerciceFolder.ShowAsOutlookAB = True

            jalralorManager.createJalralorItems(exerciceFolder, Paths)
            common.displayFolder(exerciceFolder)

#Region "Tâches finales"
            My.Component.Init.FinalTasks()
#End Region


        Catch wAppEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As System.Exception
            Dim wAppEx As Common.Exceptions.WindowsApplicationException
            wAppEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            wAppEx.ErrorNumber = enuExceptionNumber.AU7x6307_Init_Error
            Trace.TraceError("Error : " & wAppEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw wAppEx
        Finally
            folderInfos = Nothing
        End Try


        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Traitement de fin de l'unité d'assignation.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

#Region "Tâches communes"
            Dim retour As AssignedUnit.ReadyState
            retour = My.Component.InitComplete.CommonTasks()

            If retour.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return retour
            End If
#End Region

#Region "Initialisation des données du test"

            Dim i As Integer = 9
            Do
                contacts.Add(Resources.GetStringValue("contact-" & i.ToString() & "_property_firstname").Substring(0, 1).ToLower() + Resources.GetStringValue("contact-" & i.ToString() & "_property_lastname").ToLower() & "@company.example")
                i += 1
            Loop While i <= 16

            ' Taken after Init has created its exercise items, so any list Init created has a
            ' CreationTime no later than this and is not counted as new.
            dateInit = Now

#End Region
#Region "Tâches finales"
            retour = My.Component.InitComplete.FinalTasks()

            If retour.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return retour
            End If
#End Region

        Catch wAppEx As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim wAppEx As Common.Exceptions.WindowsApplicationException
            wAppEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            wAppEx.ErrorNumber = enuExceptionNumber.AU7x6307_InitComplete_Error
            Trace.TraceError("Error : " & wAppEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw wAppEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Precondition de la fonction de test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim jalralorExoFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try

#Region "Tâches Communes"

            Dim retour As AssignedUnit.ReadyState

            retour = My.Component.PreTest.CommonTasks()

            If retour.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return retour
            End If

#End Region

#Region "Vérification de la présence de l'explorateur"
            retour = My.Component.PreTest.hasExplorer()

            If retour.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return retour
            End If
#End Region

#Region "Vérification que l'explorer actif est le bon"
            ' Activates Outlook before reading ActiveExplorer, so the explorer checked is the one
            ' in the foreground.
            My.Component.ApplicationManager.Activate(False)

            retour = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer(), OlItemType.olContactItem)

            If retour.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return retour
            End If
#End Region

#Region "vérifier la présence du dossier de l'exercice"

            ' May come back as Nothing; FolderExists turns that into a non-Ok state before
            ' isFolderActive uses the folder.
            jalralorExoFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderContacts)

            retour = My.Component.PreTest.FolderExists(jalralorExoFolder)

            If retour.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return retour
            End If
#End Region

#Region "Vérifier que le dossier est actif"

            retour = My.Component.PreTest.isFolderActive(jalralorExoFolder)

            If retour.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return retour
            End If
#End Region
#Region "Tâches finales"
            retour = My.Component.PreTest.FinalTasks()

            If retour.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retour
            End If
#End Region

        Catch wAppEx As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As System.Exception
            Dim wAppEx As Common.Exceptions.WindowsApplicationException
            wAppEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            wAppEx.ErrorNumber = enuExceptionNumber.AU7x6307_PreTest_Error
            Trace.TraceError("Error : " & wAppEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw wAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Fonction de test de l'unité d'assignation.
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' Assigned before the Try, so the ByRef result already holds a fresh object if an
        ' exception leaves this method.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try

            ' Also rebuilds openedDistListItems, which the inspector activations below rely on.
            newDistLists = GetListOfNewListDist()

            If newDistLists.Count = 0 Then
                result.Score = 0
                result.Message = AuResources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Persists every new list, including ones still open in an inspector, before their
            ' subject and members are checked.
            newDistLists.ForEach(AddressOf saveDistList)

            ' Brings the first open new list to the front even if it later fails the checks.
            If openedDistListItems.Count > 0 Then
                openedDistListItems(0).GetInspector.Activate()
            End If

            ' Keeps only the lists whose subject matches var_titlelist without regard to case; a
            ' list with the right members but the wrong title gives message A.
            Dim arrLists As List(Of DistListItem) = newDistLists.FindAll(AddressOf findDistListName)

            If arrLists.Count = 0 Then
                result.Score = 0
                result.Message = AuResources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Intersects the correctly titled lists with those open in an inspector; Select here
            ' passes each item through unchanged.
            Dim arrOpenedListDist As List(Of DistListItem) = arrLists.Where(Function(distList) openedDistListItems.Contains(distList)).[Select](Of DistListItem)(Function(distList) distList).ToList()

            If arrOpenedListDist.Count > 0 Then
                arrOpenedListDist(0).GetInspector.Activate()
            End If

            ' Find returns the first correctly titled list with at least one expected member, in
            ' the order GetListOfNewListDist produced, or Nothing.
            Dim validateList As DistListItem = arrLists.Find(AddressOf findContact)

            If validateList Is Nothing Then
                result.Score = 0
                result.Message = AuResources.GetStringValue("Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Focuses the passing list only if it is open; Test never opens an inspector for a
            ' list that is not open.
            If arrOpenedListDist.Contains(validateList) Then
                validateList.GetInspector.Activate()
            End If

            ' Full score requires both the title match and a member match; every other branch
            ' above scores 0.
            result.Score = 100
            result.Message = AuResources.HtmlWellDone

        Catch wAppEx As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As System.Exception
            Dim wAppEx As Common.Exceptions.WindowsApplicationException
            wAppEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            wAppEx.ErrorNumber = enuExceptionNumber.AU7x6307_Test_Error
            Trace.TraceError("Error : " & wAppEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw wAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Fonction executee apres le test.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim distributionFolder As MAPIFolder
        Dim exerciceFolder As MAPIFolder
        Dim currentInspector As Inspector

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
#Region "Tâches communes"

            Dim retour As AssignedUnit.ReadyState

            retour = My.Component.TestComplete.CommonTasks()

            If retour.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' When CommonTasks asks for a manual action, the registry values are left as they
                ' are. Any other failure restores them before returning.
                If retour.ReadyState <> AssignedUnit.ReadyState.enuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return retour
            End If
#End Region
#Region "Restaurer les paramètres d'outlook"
            My.Component.TestComplete.RestoreParamUser(userParameters)
#End Region

            ' Recomputed here rather than reusing Test's result, so lists created after Test ran
            ' are cleaned up too.
            newDistLists = GetListOfNewListDist()

            ' Walks the Inspectors collection from the end down to 1, so closing an inspector does
            ' not shift the indexes still to be visited.
            For inspectorIndex As Integer = ApplicationManager.Application.Inspectors.Count To 1 Step -1
                currentInspector = ApplicationManager.Application.Inspectors(inspectorIndex)

                If TypeOf currentInspector.CurrentItem Is DistListItem Then
                    If common.isInspectorOpened(currentInspector) Then
                        ' Set before the Exists call because equalItem reads this field.
                        currentDistList = currentInspector.CurrentItem
                        If newDistLists.Exists(AddressOf equalItem) Then

                            If common.isInspectorOpened(currentDistList.GetInspector) Then
                                ' olDiscard closes the window without saving pending edits, so no
                                ' prompt blocks the cleanup.
                                currentDistList.GetInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                            End If
                        End If
                    End If
                End If
            Next

            ' Both deletion passes enumerate a ToList copy of Items, so the loop runs over a fixed
            ' set of items while entries are deleted from the folder.
            distributionFolder = ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderContacts)

            Dim count As Integer = 0

            ' count is the 1-based position among all items in the folder, not only lists, and
            ' it names each deletion. The third item gives "JALRALORDelDistList3".
            For Each item As Object In distributionFolder.Items.Cast(Of Object)().ToList()
                count += 1
                If TypeOf item Is DistListItem Then
                    currentDistList = CType(item, DistListItem)
                    If newDistLists.Exists(AddressOf equalItem) Then
                        jalralorManager.deleteCompleteItem(currentDistList, "JALRALORDelDistList" & count.ToString())
                    End If
                End If
            Next

            ' The exercise folder is cleaned the same way when it exists. The counter starts again
            ' at 0, so names given in this folder restart at 1.
            exerciceFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderContacts)

            If exerciceFolder IsNot Nothing Then
                count = 0
                For Each item As Object In exerciceFolder.Items.Cast(Of Object)().ToList()

                    count += 1

                    If TypeOf item Is DistListItem Then

                        currentDistList = CType(item, DistListItem)

                        If newDistLists.Exists(AddressOf equalItem) Then

                            jalralorManager.deleteCompleteItem(currentDistList, "JALRALORDelDistList" & count.ToString())
                        End If
                    End If
                Next
            End If

#Region "Restaurer les paramètres de base de l'unité d'assignation"
            ' Registry values are restored only after the new lists have been closed and deleted.
            My.Component.TestComplete.RestoreRegistryValues(userParameters)
#End Region
            My.Component.TestComplete.FinalTasks(Paths)

        Catch wAppEx As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim wAppEx As Common.Exceptions.WindowsApplicationException
            wAppEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            wAppEx.ErrorNumber = enuExceptionNumber.AU7x6307_TestComplete_Error
            Trace.TraceError("Error : " & wAppEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw wAppEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Retourne la liste des listes de distributions créées durant l'exercice.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetListOfNewListDist() As List(Of DistListItem)
        ' This local hides the field of the same name inside this function. The inspector loop
        ' uses the local, while the folder loops write Me.currentDistList because equalItem reads
        ' only the field.
        Dim currentDistList As DistListItem = Nothing
        Dim distributionFolder As MAPIFolder = Nothing
        Dim currentInspector As Inspector = Nothing
        Dim retour As New List(Of DistListItem)
        TraceHelp.DebutTrace(Me.GetType().ToString(), "GetListOfNewListDist")
        Try

            ' Reset on each call, so the list reflects only inspectors open right now.
            openedDistListItems = New List(Of DistListItem)

            For Each currentInspector In ApplicationManager.Application.Inspectors

                If TypeOf currentInspector.CurrentItem Is DistListItem Then
                    currentDistList = CType(currentInspector.CurrentItem, DistListItem)
                    ' Lists open in an inspector are added without a duplicate check, and they
                    ' come first in the result.
                    If currentDistList.CreationTime > dateInit Then

                        retour.Add(currentInspector.CurrentItem)
                        openedDistListItems.Add(currentInspector.CurrentItem)
                    End If
                End If
            Next

            distributionFolder = ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderContacts)

            For Each item As Object In distributionFolder.Items

                If TypeOf item Is DistListItem Then

                    Me.currentDistList = CType(item, DistListItem)

                    ' Skips a folder item whose CreationTime equals one already collected, such as
                    ' a list also found open in an inspector.
                    If Not retour.Exists(AddressOf equalItem) Then
                        If (Me.currentDistList.CreationTime > dateInit) Then
                            retour.Add(Me.currentDistList)
                        End If
                    End If

                End If
            Next

            ' The exercise folder is searched last and skipped when it is Nothing.
            distributionFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderContacts)

            If distributionFolder IsNot Nothing Then
                For Each item As Object In distributionFolder.Items
                    If TypeOf item Is DistListItem Then
                        Me.currentDistList = CType(item, DistListItem)
                        If Not retour.Exists(AddressOf equalItem) AndAlso (Me.currentDistList.CreationTime > dateInit) Then
                            retour.Add(Me.currentDistList)
                        End If
                    End If
                Next
            End If

        Catch wAppEx As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "GetListOfNewListDist")
            Throw
        Catch ex As System.Exception
            Dim wAppEx As Common.Exceptions.WindowsApplicationException
            wAppEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue dans la fonction GetListOfNewListDist de la classe : " & Me.GetType().ToString(), ex)
            wAppEx.ErrorNumber = enuExceptionNumber.AU7x6307_GetListOfNewListDist_Error
            Trace.TraceError("Error : " & wAppEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "GetListOfNewListDist")
            Throw wAppEx
        Finally
            ' Clears only the local; the field keeps the last folder item examined.
            currentDistList = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "GetListOfNewListDist")
        Return retour
    End Function

    ''' <summary>
    ''' Vérifie si l'élément d'origine est le même que l'élément en cours
    ''' </summary>
    ''' <param name="item">Elément à vérifier</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function equalItem(ByVal item As DistListItem) As Boolean
        ' Items are matched on CreationTime alone, so two different lists created at the same
        ' instant are treated as the same item.
        If item.CreationTime = currentDistList.CreationTime Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' sauvegarde la liste de distribution
    ''' </summary>
    ''' <param name="item"></param>
    ''' <remarks></remarks>
    Private Sub saveDistList(ByVal item As DistListItem)
        item.Save()
    End Sub

    ''' <summary>
    ''' Returns True as soon as any member matches an expected address; other members do not affect
    ''' the result.
    ''' </summary>
    Private Function findContact(ByVal item As DistListItem) As Boolean

        If item.MemberCount = 0 Then
            Return False
        End If

        ' Outlook's GetMember is 1-based, so the loop runs from 1 to MemberCount inclusive.
        For i As Integer = 1 To item.MemberCount
            memberAddress = item.GetMember(i).Address
            If contacts.Exists(AddressOf findContactName) Then
                Return True
            End If
        Next

        Return False
    End Function

    Private Function findContactName(ByVal contactAddress As String) As Boolean

        ' The expected address and the member address are compared without regard to case.
        If String.Equals(contactAddress, memberAddress, StringComparison.OrdinalIgnoreCase) Then
            ' memberAddress is the field findContact sets just before calling contacts.Exists, so
            ' this predicate sees the member being checked.
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Vérifie que le nom de la liste de distribution contient le bon nom
    ''' </summary>
    ''' <param name="item"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function findDistListName(ByVal item As DistListItem) As Boolean

        ' In Visual Basic, comparing a String to Nothing with = also treats an empty string as
        ' equal, so a blank or missing subject returns False.
        If item.Subject = Nothing Then
            Return False
        End If

        ' Both sides are lowercased, so a subject of "TEAM" matches an expected title of "Team".
        If item.Subject.ToLower() = AuResources.GetStringValue("var_titlelist").ToLower() Then
            Return True
        End If

        Return False
    End Function

End Class
