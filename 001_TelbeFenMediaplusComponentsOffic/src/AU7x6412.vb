' Runs one graded Outlook exercise through six lifecycle phases that the base assigned-unit model
' calls in turn: PreInit, Init, InitComplete, PreTest, Test and TestComplete. The setup phases
' delegate to the shared My.Component phase helpers and stop at the first ReadyState that is not
' Ok. Test scores the user by looking for a specific dialog window and checking the title of its
' parent. User parameters and registry values are saved in PreInit and restored in TestComplete
' through the same field. Any unexpected exception is wrapped in a WindowsApplicationException
' that carries the number of the failing phase.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Outlook

''' <summary>
''' The overrides keep the base contract: a phase that fully succeeds ends by returning the base
''' implementation's result. Test is the exception and builds its own Ok state.
''' </summary>
Friend Class AU7x6412
    Inherits AssignedUnitModel


#Region "Attributes"
    ''' <summary>
    ''' This one instance carries state between phases: PreInit writes into it and TestComplete
    ''' reads it back. The object must therefore stay the same across the whole run.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private jalralorManager As New Tools.JalralorFolderManager
    ''' <summary>
    ''' Shared helper that opens the Outlook explorer window and shows the folder selected in it.
    ''' </summary>
    Private common As New Tools.Common
    ''' <summary>
    ''' Used only by Test, to find windows by title and class, get a window's parent and read its
    ''' text.
    ''' </summary>
    Private dialogBox As New Tools.DialogBox

#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base property with a narrower Outlook-specific type. The getter casts the base
    ''' value, so CType throws InvalidCastException if the base holds some other Paths type. The
    ''' setter writes to the base, so both views share one value.
    ''' </summary>
    Protected Shadows Property Paths As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths
        Get
            Return CType(MyBase.Paths, TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region "Exception"
    ''' <summary>
    ''' Identification unique des 6 phases de initialisation
    ''' Actuellement entre 42506769 et 42506774
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' The values run in a row, one per override below and in phase order. Each override's
        ''' general catch tags its wrapping exception with its own member.
        ''' </summary>
        AU7x6412_PreInit_Error = 42506769
        AU7x6412_Init_Error = 42506770
        AU7x6412_InitComplete_Error = 42506771
        AU7x6412_PreTest_Error = 42506772
        AU7x6412_Test_Error = 42506773
        AU7x6412_TestComplete_Error = 42506774
    End Enum

#End Region

#Region "Overrides"

#Region "PreInit"
    ''' <summary>
    ''' Each check runs only if every earlier one returned Ok, and a non-Ok state is returned to the
    ''' caller at once. Resources are loaded first, then the application is validated, then blocking
    ''' dialogs are checked. Registry values are saved before the common tasks and the account
    ''' check, and user parameters are saved after them.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'Gestion des Ressources 
            Dim returnState As Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If returnState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return returnState

            'Vérification que l'application est correcte
            returnState = My.Component.PreInit.IsValidApplication()
            If returnState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return returnState

            'Vérifie qu'il n'y a pas une boite de dialogue bloquante présente
            returnState = My.Component.PreInit.IsDialogBoxClosed()
            If returnState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return returnState

            'Save Value in Registry
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'PreInit Tasks
            returnState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If returnState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return returnState

            'Vérification compte
            returnState = My.Component.PreInit.isCorrectAccount()
            ' If this check fails, PreInit stops before the user parameters are saved and before
            ' the explorer window is opened.
            If returnState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return returnState


            'SaveParamUser
            My.Component.PreInit.SaveParamUser(userParameters)
            ' Opens the Inbox in a maximized explorer. Both Init, which reads ActiveExplorer, and
            ' PreTest's hasExplorer check rely on that window existing.
            common.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)

            'Final TASKS
            returnState = My.Component.PreInit.FinalTasks()
            If returnState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim WAE As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x6412_PreInit_Error}
            Trace.TraceError("Error : " & WAE.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WAE
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' This line is reached only when every check above returned Ok.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' After the common tasks pass, Init builds the start folder info from the configured source
    ''' and working paths. It then shows whatever folder the active explorer is on.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim objMAPIFolder As MAPIFolder
        objMAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfoDepart As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim folderInfoDepart, folderInfoDossierTravail As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try
            'COMMON TASKS
            Dim returnState As Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks()
            If returnState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return returnState
            End If

            folderInfoDepart = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            folderInfoDepart.SourceFolder = Paths.SourceFilePath
            folderInfoDepart.DestinationFolder = Paths.Workingfolder

            ' If Outlook has no active explorer, ActiveExplorer is Nothing. Reading CurrentFolder
            ' then raises NullReferenceException, which the general catch wraps as Init_Error.
            common.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            'END TASKS
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim WAE As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x6412_Init_Error}
            Trace.TraceError("Error : " & WAE.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WAE
        Finally
            folderInfoDepart = Nothing
            fileInfoDepart = Nothing
            folderInfoDossierTravail = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Nothing here beyond the common and final tasks. The first non-Ok state from either one is
    ''' returned as it is.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'COMMON TASKS
            Dim returnState As Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If returnState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return returnState
            End If

            'END TASKS
            returnState = My.Component.InitComplete.FinalTasks()
            If returnState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return returnState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim WAE As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x6412_InitComplete_Error}
            Trace.TraceError("Error : " & WAE.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WAE
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Runs the common tasks and confirms the explorer opened earlier is still there. It then
    ''' deactivates the application before the final tasks, so the order of these calls matters.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim objMAPIFolder As MAPIFolder
        objMAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Common Tasks
            Dim returnState As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If returnState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return returnState

            'Check that explorer have been already displayed (In the Init assigned-unit)
            returnState = My.Component.PreTest.hasExplorer()
            ' A non-Ok state here means the explorer expected from the earlier phases is not
            ' found. In that case the application is never deactivated.
            If returnState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return returnState
            ' Desactivate application by withdraw application
            My.Component.ApplicationManager.Activate(False) 'Mask application

            'Final Tasks
            returnState = My.Component.PreTest.FinalTasks()
            If returnState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim WAE As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x6412_PreTest_Error}
            Trace.TraceError("Error : " & WAE.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WAE
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Any incoming result object is replaced by a new one. The scoring outcome, 0 or 100, is
    ''' reported only through result. Both outcomes return an Ok ReadyState, so the caller must read
    ''' Score to know whether the user passed.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' The resource var_dialogboxnames holds two names joined by ';'. For "X;Y",
            ' tabDialogs(0) is "X", the title of the dialog searched with class bosa_sdm_Mso96,
            ' and tabDialogs(1) is "Y", the expected parent title. A resource without ';' makes
            ' tabDialogs(1) raise IndexOutOfRangeException, which is wrapped as Test_Error.
            Dim handleHwndBoiteDialogue As IntPtr
            '----- recuperer le ToolTipTest depuis resx 
            Dim tabDialogs() As String = My.Component.Resources.AuResources.GetStringValue("var_dialogboxnames").Split(";"c)
            'rechercher le Handle de la boite avec un titre defini
            handleHwndBoiteDialogue = dialogBox.findHwndWindow(tabDialogs(0), "bosa_sdm_Mso96")

            ' A zero handle means no window with that title and class was found. The score is 0,
            ' and the Html_Response_A message is shown.
            If handleHwndBoiteDialogue.ToInt32 = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The parent title is compared case-insensitively by lowering both sides, so "Options"
            ' matches "OPTIONS". A dialog found under any other parent still scores 0.
            Dim NumHwndBoiteParent As IntPtr = dialogBox.getParentHwnd(handleHwndBoiteDialogue)
            If dialogBox.GetText(NumHwndBoiteParent).ToLower <> tabDialogs(1).ToLower Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The full score is given only when both the dialog exists and its parent has the
            ' expected title.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim WAE As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x6412_Test_Error}
            Trace.TraceError("Error : " & WAE.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WAE
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        ' Unlike the other phases, a successful Test returns its own Ok state instead of the base
        ' result.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "Test Complete"
    ''' <summary>
    ''' Undoes what PreInit saved. On success, user parameters are restored first and registry
    ''' values second, the reverse of the order PreInit saved them. The final tasks then receive
    ''' Paths.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Common Tasks
            Dim returnState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If returnState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' For every non-Ok state except ShowDialogAndWaitForManualAction, registry values
                ' are restored before returning. For that state they are left as they are. User
                ' parameters are not restored on any non-Ok path.
                If returnState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return returnState
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            'RestoreRegistryValues
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            'TestComplete Tasks
            My.Component.TestComplete.FinalTasks(Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim WAE As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x6412_TestComplete_Error}
            Trace.TraceError("Error : " & WAE.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WAE
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#End Region

End Class
