' Checks, inside an Outlook session, whether the user opened new sharing items of task folders
' during the test step, and scores the outcome. The lifecycle overrides run as a sequence:
' InitComplete records the sharing items already open, Test compares the current ones against that
' record, and TestComplete closes the new ones and restores saved user settings. Each phase passes
' its common and final tasks to the My.Component helpers and stops at the first ReadyState that is
' not Ok. A WindowsApplicationException is rethrown unchanged, and any other exception is wrapped
' in one that carries the phase's own error number. The nested ResourceManager holds the account
' type and connection mode measured in PreInit and PreTest, and these choose both the query text
' and an early zero score.
Imports Microsoft.Office.Core
Imports System
Imports System.Reflection
Imports Microsoft.Office
Imports Microsoft.Office.Interop.Outlook
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports AssignedUnit = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports AssignedUnitInterfaces = TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports AssignedUnitV1 = TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit

Class AU7x6403
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled with the user's registry keys and parameters in PreInit and given back in
    ''' TestComplete, so the same instance must live across the whole lifecycle.
    ''' </summary>
    Private savedUserParameters As Tools.UserParameters = New Tools.UserParameters
    ''' <summary>
    ''' Marks each new sharing item that Test finds (see addDelProperty).
    ''' </summary>
    Private jalralorManager As Tools.JalralorFolderManager = New Tools.JalralorFolderManager
    Private commonTools As Tools.Common = New Tools.Common
    Private dialogTools As Tools.DialogBox = New Tools.DialogBox
    ''' <summary>
    ''' Acts as a hidden argument to equalItem: every Find or Exists call using equalItem must first
    ''' set this field to the item being looked for.
    ''' </summary>
    Private currentShareItem As SharingItem = Nothing
    ''' <summary>
    ''' Baseline of sharing items open when InitComplete ran; anything missing from it counts as
    ''' newly opened.
    ''' </summary>
    Private listInitOpenedShareItem As List(Of SharingItem) = New List(Of SharingItem)
    ''' <summary>
    ''' Recomputed in both Test and TestComplete, so it reflects the inspectors open at the time of
    ''' each call rather than a stored result.
    ''' </summary>
    Private listNewOpenedShareItem As List(Of SharingItem) = New List(Of SharingItem)


#Region "IPropertyPage"


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Gives the base Paths back as Component.Paths; CType throws InvalidCastException if the base
    ''' holds a different Paths type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(MyBase.Paths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region "IAssignedUnit"


    ''' <summary>
    ''' Runs the pre-initialisation checks in a fixed order and returns the first ReadyState that is
    ''' not Ok. Registry values are saved before CommonTasks runs, so TestComplete has something to
    ''' restore even when a later check fails.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState


        Dim tmpReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(PreInit))

        Try

            ' initAU receives the resources first; the checks after it depend on this having
            ' succeeded.
            tmpReadyState = My.Component.PreInit.initAU(Resources)
            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return tmpReadyState
            End If

            tmpReadyState = My.Component.PreInit.IsValidApplication
            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return tmpReadyState
            End If

            tmpReadyState = My.Component.PreInit.IsDialogBoxClosed()
            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return tmpReadyState
            End If

            'sauvegarde des clés dans le registre
            My.Component.PreInit.SaveRegistryValues(Me.savedUserParameters)

            'appel de la gestion des tâches communes
            tmpReadyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Me.Paths)
            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return tmpReadyState
            End If

            tmpReadyState = My.Component.PreInit.isCorrectAccount
            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return tmpReadyState
            End If

            ' Stores the account type and connection mode on the resource manager. Test and
            ' HtmlQuery read these values later, and PreTest measures them again.
            With CType(pioResources, ResourceManager)
                .DefaultStoreType = Me.commonTools.getCurrentAccountType
                .ConnectionType = Me.commonTools.getAccountConnectionMode
            End With


            'Sauvegarde les paramètres utilisateurs
            My.Component.PreInit.SaveParamUser(savedUserParameters)

            ' Brings the Inbox up in a maximized explorer window before the final tasks run.
            Me.commonTools.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)

            'appel de la gestion des tâches finales
            tmpReadyState = My.Component.PreInit.FinalTasks()
            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
                Return tmpReadyState
            End If

        Catch excWAP As WindowsApplicationException
            'on remonte une erreur sans traitement particulier
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
            ' A bare Throw keeps the original stack trace and error number of exceptions that were
            ' already wrapped.
            Throw

        Catch e As Exception

            Dim excWA As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, e)
            excWA.ErrorNumber = enuExceptionNumber.AU7x6403_PreInit_Error
            Trace.TraceError("Error : " & excWA.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
            Throw excWA

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
        ' The base PreInit is reached only when every check above returned Ok.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState


        Dim tmpReadyState As AssignedUnit.ReadyState
        Dim tmpFolder As FolderInfos

        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(Init))

        Try

            'appel de la gestion des tâches communes
            tmpReadyState = My.Component.Init.CommonTasks()
            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Init))
                Return tmpReadyState
            End If

            'Creation de l'objet FolderInfo
            tmpFolder = New FolderInfos()

            'Mise è jour de l'objet FolderInfo
            tmpFolder.SourceFolder = Me.Paths.SourceFilePath
            tmpFolder.DestinationFolder = Me.Paths.Workingfolder

            ' Shows the folder the active explorer is on at the moment Init runs.
            commonTools.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            'appel de la gestion des tâches finales
            My.Component.Init.FinalTasks()

        Catch excWAP As WindowsApplicationException
            'on remonte une erreur sans traitement particulier
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Init))
            Throw

        Catch e As Exception
            Dim excWA As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, e)
            excWA.ErrorNumber = enuExceptionNumber.AU7x6403_Init_Error
            Trace.TraceError("Error : " & excWA.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Init))
            Throw excWA

        Finally
            ' Runs on every exit path, including the early return and both rethrows.
            tmpFolder = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Init))
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Besides the common and final tasks, this phase takes the baseline snapshot of open task
    ''' sharing items that the later phases compare against.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim tmpReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(InitComplete))

        Try


            'appel de la gestion des tâches communes
            tmpReadyState = My.Component.InitComplete.CommonTasks()
            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
                Return tmpReadyState
            End If

            ' Must run before Test. If this line never runs, the baseline stays empty and every
            ' open task sharing item counts as new.
            listInitOpenedShareItem = getListOfShareItem()

            'appel de la gestion des tâches finales
            tmpReadyState = My.Component.InitComplete.FinalTasks
            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
                Return tmpReadyState
            End If

        Catch excWAP As WindowsApplicationException
            'on remonte une erreur sans traitement particulier
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
            Throw

        Catch e As Exception
            Dim excWA As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, e)
            excWA.ErrorNumber = enuExceptionNumber.AU7x6403_InitComplete_Error
            Trace.TraceError("Error : " & excWA.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
            Throw excWA
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Checks that an explorer exists, then reads the account state again so that Test sees the
    ''' values current at test time.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim tmpReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(PreTest))

        Try


            'appel de la gestion des tâches communes
            tmpReadyState = My.Component.PreTest.CommonTasks()
            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return tmpReadyState
            End If

            tmpReadyState = My.Component.PreTest.hasExplorer()
            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return tmpReadyState
            End If


            With CType(pioResources, ResourceManager)
                .DefaultStoreType = Me.commonTools.getCurrentAccountType
                .ConnectionType = Me.commonTools.getAccountConnectionMode
            End With

            ' Activates the application manager with False just before the final pre-test tasks.
            My.Component.ApplicationManager.Activate(False)

            'appel de la gestion des tâches finales
            tmpReadyState = My.Component.PreTest.FinalTasks()
            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return tmpReadyState
            End If


        Catch excWAP As WindowsApplicationException
            'on remonte une erreur sans traitement particulier
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
            Throw

        Catch e As Exception
            Dim excWA As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, e)
            excWA.ErrorNumber = enuExceptionNumber.AU7x6403_PreTest_Error
            Trace.TraceError("Error : " & excWA.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
            Throw excWA

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Scores 0 when the store is not Exchange or is offline, 0 when no new task sharing item is
    ''' open, and 100 otherwise. The ReadyState is Ok in all three cases, so the outcome is carried
    ''' only by result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnitInterfaces.Result) As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(Test))

        ' Result is ByRef, so a new object is assigned before any early return to make sure the
        ' caller never gets back a stale or null result.
        result = New AssignedUnitInterfaces.Result

        Try

            ' Or evaluates both sides. Either a non-Exchange store or an OffLine connection alone
            ' is enough to take the "not Exchange online" answer, the same condition HtmlQuery
            ' uses.
            If CType(pioResources, ResourceManager).DefaultStoreType <> Tools.Common.enuAccountType.Exchange Or CType(pioResources, ResourceManager).ConnectionType = Tools.Common.enuConnectionType.OffLine Then
                result.Score = 0
                result.Message = CType(pioResources, ResourceManager).GetStringValue("Html_Response_A_NotExchangeOnline")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Every new item found is marked and saved before the count check; nothing is marked
            ' when the list is empty.
            listNewOpenedShareItem = getListOfNewOpenedShareItem()
            listNewOpenedShareItem.ForEach(AddressOf Me.addDelProperty)

            If listNewOpenedShareItem.Count = 0 Then

                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)

            End If

            ' Brings the inspector of the first new item to the front; the order follows the
            ' Inspectors enumeration in getListOfShareItem.
            listNewOpenedShareItem.Item(0).GetInspector.Activate()

            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch excWAP As WindowsApplicationException
            'on remonte une erreur sans traitement particulier
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test))
            Throw

        Catch e As Exception
            Dim excWA As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, e)
            excWA.ErrorNumber = enuExceptionNumber.AU7x6403_Test_Error
            Trace.TraceError("Error : " & excWA.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test))
            Throw excWA

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test))
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Restores user settings, discards the inspectors of newly opened task sharing items, restores
    ''' the registry and runs the final tasks, in that order.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim tmpReadyState As AssignedUnit.ReadyState
        Dim currentInspector As Inspector = Nothing
        Dim oiInspector As IEnumerator


        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(TestComplete))

        Try

            'appel de la gestion des tâches communes
            tmpReadyState = My.Component.TestComplete.CommonTasks()
            ' On failure the registry is restored before returning, except when the state asks to
            ' show a dialog and wait for manual action. In that case the saved keys stay in place
            ' for the run that comes after.
            If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then

                If tmpReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(savedUserParameters)
                End If

                Return tmpReadyState
            End If

            'remise en place des données utilisateurs
            My.Component.TestComplete.RestoreParamUser(savedUserParameters)

            ' Computed again here so that items opened after Test ran are also closed.
            listNewOpenedShareItem = getListOfNewOpenedShareItem()

            'Fermer les nouveaux éléments
            Try

                oiInspector = My.Component.ApplicationManager.Application.Inspectors.GetEnumerator
                While oiInspector.MoveNext = True

                    currentInspector = CType(oiInspector.Current, Microsoft.Office.Interop.Outlook.Inspector)

                    ' Inspectors showing any other kind of item are left open.
                    If TypeOf (currentInspector.CurrentItem) Is SharingItem Then

                        ' Sets the shared field that equalItem compares against for the Exists
                        ' call below.
                        currentShareItem = currentInspector.CurrentItem

                        If listNewOpenedShareItem.Exists(AddressOf equalItem) Then

                            ' olDiscard closes the window without saving unsaved changes; the
                            ' marking from Test was already saved.
                            currentInspector.Close(OlInspectorClose.olDiscard)

                        End If

                    End If
                End While

            Finally
                ' Not every IEnumerator implements IDisposable, so the enumerator is disposed only
                ' when it does.
                If TypeOf (oiInspector) Is IDisposable Then
                    CType(oiInspector, IDisposable).Dispose()
                End If

            End Try


            'remise en place de la clé dans le Registry
            My.Component.TestComplete.RestoreRegistryValues(savedUserParameters)

            'appel de la gestion des tâches finales
            My.Component.TestComplete.FinalTasks(Me.Paths)

        Catch excWAP As WindowsApplicationException
            'on remonte une erreur sans traitement particulier
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
            Throw

        Catch e As Exception
            Dim excWA As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, e)
            excWA.ErrorNumber = enuExceptionNumber.AU7x6403_TestComplete_Error
            Trace.TraceError("Error : " & excWA.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
            Throw excWA
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' Walks every open inspector and collects the sharing items whose property read below equals
    ''' "IPF.Task". Each sharing item found is saved, even when it is not kept.
    ''' </summary>
    Private Function getListOfShareItem() As List(Of SharingItem)

        Dim listShare As List(Of SharingItem) = New List(Of SharingItem)
        Dim currentInspector As Inspector = Nothing
        Dim shareItem As SharingItem = Nothing
        Dim oiInspector As IEnumerator

        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(getListOfShareItem))

        Try

            'Récupère la collection actuelle d'éléments ouverts
            Try

                oiInspector = My.Component.ApplicationManager.Application.Inspectors.GetEnumerator
                While oiInspector.MoveNext = True

                    currentInspector = CType(oiInspector.Current, Microsoft.Office.Interop.Outlook.Inspector)

                    ' TypeOf filters out mail, appointments and other item types before the cast
                    ' to SharingItem.
                    If TypeOf (currentInspector.CurrentItem) Is Microsoft.Office.Interop.Outlook.SharingItem Then

                        shareItem = currentInspector.CurrentItem

                        ' The save happens before the property is read, so the read sees the
                        ' item's saved state.
                        shareItem.Save()
                        ' ToString is called on the returned value directly, so if the property
                        ' cannot be read the exception goes to the outer Catch and is wrapped with
                        ' this method's error number.
                        If shareItem.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/id/{00062040-0000-0000-C000-000000000046}/8A1D001F").ToString = "IPF.Task" Then
                            listShare.Add(currentInspector.CurrentItem)
                        End If
                    End If
                End While

            Finally

                If TypeOf (oiInspector) Is IDisposable Then
                    CType(oiInspector, IDisposable).Dispose()
                End If

            End Try


        Catch excWAP As WindowsApplicationException
            'on remonte une erreur sans traitement particulier
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(getListOfShareItem))
            Throw

        Catch e As Exception
            Dim excWA As New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfShareItem de la classe : " & Me.GetType.ToString, e)
            excWA.ErrorNumber = enuExceptionNumber.AU7x6403_getListOfShareItem_Error
            Trace.TraceError("Error : " & excWA.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(getListOfShareItem))
            Throw excWA
        Finally
            currentInspector = Nothing
            shareItem = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(getListOfShareItem))
        Return listShare

    End Function

    ''' <summary>
    ''' Returns the open task sharing items that have no match in the baseline from InitComplete.
    ''' For example, if the baseline holds A and B and the current scan finds A, B and C, only C is
    ''' returned, provided its CreationTime differs from both.
    ''' </summary>
    Private Function getListOfNewOpenedShareItem() As List(Of SharingItem)
        Dim listShare As List(Of SharingItem) = New List(Of SharingItem)
        Dim listShareTemp As List(Of SharingItem) = New List(Of SharingItem)
        Dim i As Integer


        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(getListOfNewOpenedShareItem))

        Try

            listShareTemp = getListOfShareItem()

            'Parcourt de la collection
            For i = 0 To listShareTemp.Count - 1

                ' The loop writes currentShareItem on each pass, so after the call the field holds
                ' the last item scanned.
                currentShareItem = listShareTemp.Item(i)

                ' Find returns Nothing when no baseline item has the same CreationTime, and that
                ' marks the current item as new.
                If listInitOpenedShareItem.Find(AddressOf Me.equalItem) Is Nothing Then
                    listShare.Add(currentShareItem)
                End If

            Next i

        Catch excWAP As WindowsApplicationException
            'on remonte une erreur sans traitement particulier
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(getListOfNewOpenedShareItem))
            Throw

        Catch e As Exception
            Dim excWA As New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewOpenedShareItem de la classe : " & Me.GetType.ToString, e)
            excWA.ErrorNumber = enuExceptionNumber.AU7x6403_getListOfNewOpenedShareItem_Error
            Trace.TraceError("Error : " & excWA.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(getListOfNewOpenedShareItem))
            Throw excWA
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(getListOfNewOpenedShareItem))
        Return listShare

    End Function

    ''' <summary>
    ''' Matches on CreationTime alone. Two different items created at the same instant count as
    ''' equal, and the item is compared against the currentShareItem field instead of a second
    ''' parameter.
    ''' </summary>
    Private Function equalItem(ByVal item As SharingItem) As Boolean
        If item.CreationTime = currentShareItem.CreationTime Then

            Return True
        End If
        Return False
    End Function

    Private Sub addDelProperty(ByVal itemToUpdate As SharingItem)
        ' Adds a property with the fixed name shown to the item, then saves it so the change
        ' persists before TestComplete discards the inspector.
        jalralorManager.addDeleteProperty(itemToUpdate, "JALRALORSharing109")
        itemToUpdate.Save()
    End Sub

    Public Overrides Sub SetResource(resourceAssembly As Assembly)
        ' Each unit instance gets its own ResourceManager, keyed by the class name. The CType
        ' casts to ResourceManager elsewhere in this class assume this method has already run.
        Me.pioResources = New ResourceManager(Me.GetType.Name, resourceAssembly)
    End Sub

#End Region

#Region "ResourceManager"


    ''' <summary>
    ''' Extends the base resource manager with the account type and connection mode, which decide
    ''' which query text is served.
    ''' </summary>
    Public Class ResourceManager
        Inherits AssignedUnitV1.ResourceManager

#Region "Construction"

        Public Sub New(typeName As String, resourceAssembly As Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub

#End Region


        ''' <summary>
        ''' Defaults to Exchange and OnLine, so until PreInit or PreTest overwrite them, the normal
        ''' query and the normal test path are chosen.
        ''' </summary>
        Private stateAccount As Tools.Common.enuAccountType = Tools.Common.enuAccountType.Exchange
        Private stateConnection As Tools.Common.enuConnectionType = Tools.Common.enuConnectionType.OnLine

        ''' <summary>
        ''' Returns the "not Exchange online" query when the store is not Exchange or the connection
        ''' is OffLine; otherwise it returns the standard query.
        ''' </summary>
        Public Overrides ReadOnly Property HtmlQuery() As String
            Get
                If DefaultStoreType <> Tools.Common.enuAccountType.Exchange Or ConnectionType = Tools.Common.enuConnectionType.OffLine Then

                    Return MyBase.GetStringValue("Html_Query_NotExchangeOnline")

                Else

                    Return MyBase.GetStringValue("Html_Query")

                End If
            End Get
        End Property

        Public Property DefaultStoreType() As Tools.Common.enuAccountType
            Get
                Return stateAccount
            End Get
            Set(value As Tools.Common.enuAccountType)
                stateAccount = value
            End Set
        End Property

        Public Property ConnectionType() As Tools.Common.enuConnectionType
            Get
                Return stateConnection
            End Get
            Set(value As Tools.Common.enuConnectionType)
                stateConnection = value
            End Set
        End Property


    End Class


#End Region

#Region "Enumerations"

    ''' <summary>
    ''' Enumère les erreurs particulière de la classe "AU7x6403.vb"
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each member is assigned in the general Catch of the method whose name it carries, which
        ''' lets logs tell the failing phase apart.
        ''' </summary>
        AU7x6403_PreInit_Error = 42506426
        AU7x6403_Init_Error = 42506427
        AU7x6403_InitComplete_Error = 42506428
        AU7x6403_PreTest_Error = 42506429
        AU7x6403_Test_Error = 42506430
        AU7x6403_TestComplete_Error = 42506431
        AU7x6403_getListOfShareItem_Error = 43506617
        AU7x6403_getListOfNewOpenedShareItem_Error = 43506618
    End Enum

#End Region

End Class
