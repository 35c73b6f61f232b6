' Scores one Outlook exercise through the lifecycle overrides PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. Each override calls the matching My.Component phase helpers in a
' fixed order and returns early when one of them gives a state other than Ok. InitComplete records
' which task sharing items are already open in inspectors. Test and TestComplete list them again
' and treat any item whose creation time is not in that first list as new. Test gives 100 when at
' least one new item exists, and 0 when none exists or when the nested ResourceManager, filled in
' by PreInit and PreTest, reports a non-Exchange store or an offline connection. TestComplete
' closes and deletes the new items and restores the user settings saved in PreInit.
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component

Friend Class AU7x8403
    Inherits AssignedUnitModel

#Region "Propriétés"

    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit and read back by the restore calls
    ''' in TestComplete, so the same instance must live from the first phase to the last.
    ''' </summary>
    Private currentUserParameters As New UserParameters

    Private jalralorManager As New JalralorFolderManager

    Private commonTools As New Tools.Common

    Private mediaplusDialogBox As New DialogBox

    ''' <summary>
    ''' Set by getListOfNewOpenedShareItem before each Find, because equalItem takes no second
    ''' argument and reads the item to compare from this field.
    ''' </summary>
    Private currentShareItem As Microsoft.Office.Interop.Outlook.SharingItem = Nothing
    ''' <summary>
    ''' Snapshot taken in InitComplete; every later "new item" check compares against it, so if
    ''' InitComplete has not run it is empty and every open task sharing item counts as new.
    ''' </summary>
    Private listInitOpenedShareItem As New List(Of Microsoft.Office.Interop.Outlook.SharingItem)
    ''' <summary>
    ''' Recomputed in both Test and TestComplete rather than reused, so items the user opened or
    ''' closed between the two phases are taken into account.
    ''' </summary>
    Private listNewOpenedShareItem As New List(Of Microsoft.Office.Interop.Outlook.SharingItem)

#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base property to expose it as Component.Paths; the getter casts the base value
    ''' and the setter stores straight into the base, so both views share one object.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return CType(MyBase.Paths, Component.Paths)
        End Get
        Set(ByVal value As Paths)
            MyBase.Paths = value
        End Set
    End Property

#Region "Initialisation"

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' Steps run strictly in order; any check that returns a non-Ok state stops the sequence,
        ' so later steps such as the registry save never run on an invalid application, an open
        ' dialog box or a non-Exchange account.
        Try

            '1 - Initialisation des resources
            Dim State As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If State.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then Return State

            '2 - Test que l'application utilisé est correcte
            State = My.Component.PreInit.IsValidApplication()
            If State.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then Return State

            '3 - Controle de la fermeture de la boite Dialog
            'Valide que la boîte de Dialog Mediaplus à été correctement refermé
            State = My.Component.PreInit.IsDialogBoxClosed()
            If State.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then Return State

            '4 - Sauvegarde les différentes valeurs de la base de registre
            My.Component.PreInit.SaveRegistryValues(currentUserParameters)

            '5 - Nettoyage de la base de registre et des différents répertoires de travail
            State = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If State.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then Return State

            '6 - Vérifie que le compte utilisé est un compte Exchange
            State = My.Component.PreInit.isCorrectAccount()
            If State.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then Return State

            '7 - Initialise la variable resource avec les informations relatives au compte
            CType(pioResources, ResourceManager).DefaultStoreType = commonTools.getCurrentAccountType()
            CType(pioResources, ResourceManager).ConnectionType = commonTools.getAccountConnectionMode()

            '8 - Enregistre les valeurs en registre
            My.Component.PreInit.SaveParamUser(currentUserParameters)

            '9 - Ouvre l'explorer Outlook en mode Emails
            commonTools.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            '10 - Réinitialise l'application outlook
            State = My.Component.PreInit.FinalTasks()
            If State.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return State
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            'Traitement de l'erreur de la class WindowsApplicationException
            Throw

        Catch ex As Exception
            'Traitement de l'erreur par la vbclass Interop
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU7x8403_PreInit_Error)
            Trace.TraceError("Error : " + oEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Control reaches the base implementation only when every step above returned Ok, and its
        ' state becomes the result of the phase.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' Instructions à exécuter
            Dim State As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks()
            If State.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return State
            End If

            Dim oInfo As Client.Plugin.Base.Component.FolderInfos = New Client.Plugin.Base.Component.FolderInfos
            oInfo.SourceFolder = Paths.SourceFilePath
            oInfo.DestinationFolder = Paths.Workingfolder

            'Display current folder
            commonTools.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            'Traitement de l'erreur de la class WindowsApplicationException
            Throw

        Catch ex As Exception
            'Traitement de l'erreur par la vbclass Interop
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU7x8403_Init_Error)
            Trace.TraceError("Error : " + oEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx

        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            Dim State As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If State.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return State
            End If

            'Récupère la liste des sharingItem ouverts à l'initialisation
            listInitOpenedShareItem = getListOfShareItem()

            'La réaction doit se terminer par le lancement du InitComplete.FinalTasks()(Indispensable)
            State = My.Component.InitComplete.FinalTasks(True)
            If State.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return State
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            'Traitement de l'erreur de la class WindowsApplicationException
            Throw

        Catch ex As Exception
            'Traitement de l'erreur par la vbclass Interop
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU7x8403_InitComplete_Error)
            Trace.TraceError("Error : " + oEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

#End Region

#Region "Evaluation"

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Instructions à exécuter
            Dim State As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If State.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then Return State

            'Vérifie que la fenêtre de messagerie est ouverte
            State = My.Component.PreTest.hasExplorer()
            If State.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then Return State

            'Initialise la variable resource avec les informations relatives au compte
            CType(pioResources, ResourceManager).DefaultStoreType = commonTools.getCurrentAccountType()
            CType(pioResources, ResourceManager).ConnectionType = commonTools.getAccountConnectionMode()

            'Rammene le focus sur l'application
            My.Component.ApplicationManager.Activate(False)

            State = My.Component.PreTest.FinalTasks()
            If State.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            'Traitement de l'erreur de la class WindowsApplicationException
            Throw

        Catch ex As Exception
            'Traitement de l'erreur par la vbclass Interop
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU7x8403_PreTest_Error)
            Trace.TraceError("Error : " + oEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        'instanciation de la variable $result.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            'On vérifie si on est en mode Online exchange sinon on sort avec un code 0
            If (CType(pioResources, ResourceManager).DefaultStoreType <> Tools.Common.enuAccountType.Exchange) Or (CType(pioResources, ResourceManager).ConnectionType = Tools.Common.enuConnectionType.OffLine) Then
                result.Score = 0
                result.Message = pioResources.GetStringValue("Html_Response_SRF_NotExchangeOnline")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            'Récupère la liste des sharingItem ouvert depuis le lancement de l'action
            listNewOpenedShareItem = getListOfNewOpenedShareItem()

            'Si le stagiaire n'a fait aucune action
            If listNewOpenedShareItem.Count = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            '-----------------------------------------------------------------------------------------
            'Réaffiche le premier sharingItem si il est fermé
            '-----------------------------------------------------------------------------------------
            listNewOpenedShareItem(0).GetInspector.Activate()

            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            'Traitement de l'erreur de la class WindowsApplicationException
            Throw

        Catch ex As Exception
            'Traitement de l'erreur par la vbclass Interop
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU7x8403_Test_Error)
            Trace.TraceError("Error : " + oEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)

    End Function

#End Region

#Region "Terminaison"

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Actions à exécuter
            Dim State As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            ' When CommonTasks asks to show a dialog and wait for a manual action, the registry
            ' values are left alone; for any other non-Ok state they are restored before
            ' returning, but the user parameters and the new items are left as they are.
            If State.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then

                If State.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.ShowDialogAndWaitForManualAction Then
                    'Restore la valeur de la TraceMode dans la BDR
                    My.Component.TestComplete.RestoreRegistryValues(currentUserParameters)
                End If

                Return State
            End If

            'Restore les valeurs utilisateurs dans la BDR
            My.Component.TestComplete.RestoreParamUser(currentUserParameters)

            'Récupère la liste des SharingItem Ouvert durant l'action
            listNewOpenedShareItem = getListOfNewOpenedShareItem()

            'Ferme toutes les éventuelles fenêtres ouvert
            For Each shareItem As Microsoft.Office.Interop.Outlook.SharingItem In listNewOpenedShareItem
                ' Each open inspector is closed with olSave before the item is passed to
                ' deleteCompleteItem with the fixed string, so no unsaved window stays open on an
                ' item that is being deleted.
                If commonTools.isInspectorOpened(shareItem.GetInspector) Then shareItem.GetInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olSave)
                jalralorManager.deleteCompleteItem(shareItem, "JALRALORSharing403")
            Next

            'Restore la valeur de la TraceMode dans la BDR
            My.Component.TestComplete.RestoreRegistryValues(currentUserParameters)

            '-----------------------------------------------------------------------------------------
            'Permet d'effectuer la coloration de la barre des statuts
            '-----------------------------------------------------------------------------------------
            If My.Component.ApplicationManager.Application.Explorers.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.ExecuteMso("GoToMail")
            End If

            ' FinalTasks receives the working paths after the items are removed and the registry
            ' is restored, and its non-Ok state is passed straight back.
            State = My.Component.TestComplete.FinalTasks(Paths)
            If State.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then Return State

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            'Traitement de l'erreur de la class WindowsApplicationException
            Throw

        Catch ex As Exception
            'Traitement de l'erreur par la vbclass Interop
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU7x8403_TestComplete_Error)
            Trace.TraceError("Error : " + oEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete
    End Function

#End Region

#Region "Functions"

    ''' <summary>
    ''' Walks every open inspector and keeps the sharing items whose message class property reads
    ''' "IPF.Task"; the result keeps inspector order and is empty when no inspector is open.
    ''' </summary>
    Private Function getListOfShareItem() As List(Of Microsoft.Office.Interop.Outlook.SharingItem)

        Dim listShare As New List(Of Microsoft.Office.Interop.Outlook.SharingItem)
        Dim currentInspector As Microsoft.Office.Interop.Outlook.Inspector = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "getListOfShareItem")

        Try

            For Each currentInspector In My.Component.ApplicationManager.Application.Inspectors

                If TypeOf (currentInspector.CurrentItem) Is Microsoft.Office.Interop.Outlook.SharingItem Then

                    Dim openedShareItem As Microsoft.Office.Interop.Outlook.SharingItem = CType(currentInspector.CurrentItem, Microsoft.Office.Interop.Outlook.SharingItem)
                    ' Every sharing item found is saved before its property is read, including
                    ' ones that are then rejected for not being tasks.
                    openedShareItem.Save()

                    'Ajout de seulement les SharingItem de type TaksItem
                    If openedShareItem.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/id/{00062040-0000-0000-C000-000000000046}/8A1D001F").ToString = "IPF.Task" Then
                        listShare.Add(CType(currentInspector.CurrentItem, Microsoft.Office.Interop.Outlook.SharingItem))
                    End If

                End If

            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfShareItem")

            'Traitement de l'erreur de la class WindowsApplicationException
            Throw

        Catch ex As Exception
            'Traitement de l'erreur par la vbclass Interop
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfShareItem de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU7x8403_getListOfShareItem_Error)
            Trace.TraceError("Error : " + oEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfShareItem")
            Throw oEx

        Finally
            ' Runs whether the loop ends normally or by an exception, dropping the reference to
            ' the last inspector visited.
            currentInspector = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "getListOfShareItem")

        Return listShare
    End Function

    ''' <summary>
    ''' Takes the current list from getListOfShareItem and keeps each entry that has no
    ''' creation-time match in the InitComplete snapshot; the result keeps the order of the current
    ''' list.
    ''' </summary>
    Private Function getListOfNewOpenedShareItem() As List(Of Microsoft.Office.Interop.Outlook.SharingItem)

        Dim listShare As New List(Of Microsoft.Office.Interop.Outlook.SharingItem)
        Dim currList As New List(Of Microsoft.Office.Interop.Outlook.SharingItem)

        TraceHelp.DebutTrace(Me.GetType.ToString, "getListOfNewOpenedShareItem")

        Try
            ' Récupère la liste des éléments de partage ouverts à la fin de l'action
            currList = getListOfShareItem()

            For i As Integer = 0 To currList.Count - 1
                ' Must be set before the Find below, because equalItem compares each baseline item
                ' against this field; the field keeps the last item checked after the loop ends.
                currentShareItem = currList(i)

                'Si un shareItem dans la liste de fin est nouveau, on l'ajoute à la liste de sortie
                If listInitOpenedShareItem.Find(AddressOf equalItem) Is Nothing Then
                    listShare.Add(currentShareItem)
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewOpenedShareItem")

            'Traitement de l'erreur de la class WindowsApplicationException
            Throw

        Catch ex As Exception
            'Traitement de l'erreur par la vbclass Interop
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewOpenedShareItem de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU7x8403_getListOfNewOpenedShareItem_Error)
            Trace.TraceError("Error : " + oEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewOpenedShareItem")
            Throw oEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewOpenedShareItem")

        Return listShare
    End Function

    ' fonction utilisée pour la recherche des éléments de partage dans une liste
    Private Function equalItem(ByVal item As Microsoft.Office.Interop.Outlook.SharingItem) As Boolean
        ' Only CreationTime is compared, so two different items created at the same instant count
        ' as the same item, and an item reopened after InitComplete counts as old.
        If item.CreationTime = currentShareItem.CreationTime Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "Class ResourceManager"

    Public Overrides Sub SetResource(resourceAssembly As System.Reflection.Assembly)
        ' Must run before PreInit and PreTest, because both cast pioResources to this nested type;
        ' the resources are looked up under this class's type name inside the given assembly.
        pioResources = New ResourceManager(Me.GetType.Name, resourceAssembly)
    End Sub

    Public Class ResourceManager
        Inherits Client.Plugin.Base.V1.AssignedUnit.ResourceManager

        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As System.Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub

        Public Overrides ReadOnly Property HtmlQuery() As String
            Get
                ' The same rule as Test: a non-Exchange store or an offline connection selects the
                ' NotExchangeOnline query text, so the question shown matches the grading that
                ' will be applied.
                If (DefaultStoreType <> Tools.Common.enuAccountType.Exchange) Or (ConnectionType = Tools.Common.enuConnectionType.OffLine) Then
                    Return GetStringValue("Html_Query_NotExchangeOnline")
                End If

                Return GetStringValue("Html_Query")
            End Get
        End Property

        ''' <summary>
        ''' Defaults to Exchange, so before PreInit sets it HtmlQuery and Test treat the account as
        ''' Exchange.
        ''' </summary>
        Private stateAccount As Tools.Common.enuAccountType = Tools.Common.enuAccountType.Exchange
        Public Property DefaultStoreType() As Tools.Common.enuAccountType
            Get
                Return stateAccount
            End Get
            Set(ByVal value As Tools.Common.enuAccountType)
                stateAccount = value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to OnLine; together with the Exchange default, an untouched instance makes
        ''' HtmlQuery return the "Html_Query" text.
        ''' </summary>
        Private stateConnection As Tools.Common.enuConnectionType = Tools.Common.enuConnectionType.OnLine
        Public Property ConnectionType() As Tools.Common.enuConnectionType
            Get
                Return stateConnection
            End Get
            Set(ByVal value As Tools.Common.enuConnectionType)
                stateConnection = value
            End Set
        End Property

    End Class

#End Region

#Region "Class enuExceptionNumber"

    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Only the first member has an explicit value; each later member adds 1, so Init_Error is
        ''' 74541982 and getListOfNewOpenedShareItem_Error is 74541988.
        ''' </summary>
        AU7x8403_PreInit_Error = 74541981
        AU7x8403_Init_Error
        AU7x8403_InitComplete_Error
        AU7x8403_PreTest_Error
        AU7x8403_Test_Error
        AU7x8403_TestComplete_Error
        AU7x8403_getListOfShareItem_Error
        AU7x8403_getListOfNewOpenedShareItem_Error
    End Enum

#End Region

End Class
