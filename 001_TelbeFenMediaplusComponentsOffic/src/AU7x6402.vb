' Runs one Outlook exercise through the host's lifecycle phases: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. Test checks whether the user has opened a particular dialog box
' and moved to a particular tab in it. Each phase hands most of its work to the matching
' My.Component helper. A phase stops at the first step that does not return an Ok ready state and
' passes that state back to the caller. Two pieces of state link the phases. User parameters and
' registry values are saved in PreInit and restored in TestComplete. The account type is recorded
' in PreInit and PreTest, then read by Test and by the question text.
Imports AssignedUnit = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports TelbeFen.Common.Exceptions

Friend Class AU7x6402
    Inherits AssignedUnitModel

#Region "Déclaration des variables"
    ''' <summary>
    ''' Keeps the user parameters and registry values saved in PreInit so that TestComplete can
    ''' restore them. The same instance must live from one phase to the next.
    ''' </summary>
    Dim userParams As New UserParameters
    Dim jalralorManager As New JalralorFolderManager
    ''' <summary>
    ''' Helpers used to read the current account type and to show the Inbox explorer or a folder.
    ''' </summary>
    Dim commonTools As New Tools.Common
    ''' <summary>
    ''' Window lookup helpers that Test uses to find the dialog box and its tab by name.
    ''' </summary>
    Dim dialogBoxTools As New DialogBox
#End Region

#Region "Déclaration des propriétés"
    'Identifiant unique définit pour la classe
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the Outlook component's own Paths type. The getter casts the
    ''' base value. A value of an unrelated type raises InvalidCastException, and Nothing comes back
    ''' as Nothing.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths
        Get
            Return CType(MyBase.Paths, TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region


#Region "Déclaration des méthodes"


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   Nom            : PreInit()
    '   Description    : Initialisation à effectuer avant le lancement du logiciel
    ' 
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Dim rsResult As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The order of the checks matters. Resources are loaded before anything reads them. The
        ' application and the closed dialog box are checked before the registry is touched. Common
        ' tasks run before the account check.
        Try

            'Alimentation des ressources en fonction de la langue
            rsResult = My.Component.PreInit.initAU(Me.Resources)

            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return rsResult
            End If

            'Test si l'application sur laquelle nous sommes connectés est celle attendue par l'AU ?
            rsResult = My.Component.PreInit.IsValidApplication()
            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return rsResult
            End If

            'On verifie que la boite de dialogue est bien fermé
            rsResult = My.Component.PreInit.IsDialogBoxClosed()
            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return rsResult
            End If

            'Sauvegarde des différentes valeurs de la base de registre modifiées lors du déroulement du test
            My.Component.PreInit.SaveRegistryValues(userParams)

            'Initialisation des tâches communes de pré initialisation
            rsResult = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            ' CommonTasks receives the process name from this unit's resources along with the
            ' component paths.
            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return rsResult
            End If

            'Test si l'on utilise bien un compte exchange
            rsResult = My.Component.PreInit.isCorrectAccount
            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return rsResult
            End If

            ' The account type is stored on this unit's resource manager. Test and HtmlQuery both
            ' branch on it, and a value of None makes Test score 0.
            CType(pioResources, ResourceManager).DefaultStoreType = commonTools.getCurrentAccountType
            ' Saved only after the account check has passed. TestComplete undoes it with
            ' RestoreParamUser.
            My.Component.PreInit.SaveParamUser(userParams)
            ' Opens the Inbox in a maximized explorer, so the user starts the exercise from a
            ' known view.
            commonTools.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)

            rsResult = My.Component.PreInit.FinalTasks
            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rsResult
            End If


        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged, which keeps the error number
            ' set by the code that raised it. Any other exception is wrapped below with this
            ' phase's own error number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As System.Exception
            Dim except As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            except.ErrorNumber = enuExceptionNumber.AU7x6402_PreInit_Error
            Trace.TraceError("Error : " & except.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw except

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step returned Ok, so the final state comes from the base class.
        Return MyBase.PreInit
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   Nom            : Init()
    '   Description    : Phase d'initialisation
    ' 
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim rsResult As AssignedUnit.ReadyState
        Dim folderInfo As FolderInfos

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            'Initialisation dans la Class base de ce qui doit être traité pour toutes les classes filles
            rsResult = My.Component.Init.CommonTasks()
            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return rsResult
            End If

            'Construit un jeu de données utile a la plupart des classes
            folderInfo = New FolderInfos
            folderInfo.SourceFolder = Paths.SourceFilePath
            folderInfo.DestinationFolder = Paths.Workingfolder

            ' Shows the current folder of the active explorer. If Outlook has no explorer open,
            ' ActiveExplorer is Nothing, and the NullReferenceException that follows is wrapped as
            ' an Init error.
            commonTools.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As System.Exception
            Dim except As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            except.ErrorNumber = enuExceptionNumber.AU7x6402_Init_Error
            Trace.TraceError("Error : " & except.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw except

        Finally
            ' Libération ressources
            folderInfo = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   Nom            : InitComplete()
    '   Description    : Phase d'initialisation complémentaire
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim rsResult As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Only two steps, common then final. The first state that is not Ok is returned as is.
            rsResult = My.Component.InitComplete.CommonTasks
            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rsResult
            End If

            rsResult = My.Component.InitComplete.FinalTasks
            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rsResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As System.Exception
            Dim except As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            except.ErrorNumber = enuExceptionNumber.AU7x6402_InitComplete_Error
            Trace.TraceError("Error : " & except.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw except

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   Nom            : PreTest()
    '   Description    : Initialisation à effectuer avant de lancer le 
    '   test de si l'utilisateur a compris la méthode 
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim rsResult As AssignedUnit.ReadyState
        Dim currentFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            rsResult = My.Component.PreTest.CommonTasks
            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return rsResult
            End If

            ' Checks that an explorer exists before the account type is read again and the
            ' application is activated.
            rsResult = My.Component.PreTest.hasExplorer
            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return rsResult
            End If

            ' The account type is read again here, so Test sees the account in use when the test
            ' starts and not only the one seen in PreInit.
            CType(pioResources, ResourceManager).DefaultStoreType = commonTools.getCurrentAccountType
            My.Component.ApplicationManager.Activate(False)

            rsResult = My.Component.PreTest.FinalTasks
            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As System.Exception
            Dim except As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            except.ErrorNumber = enuExceptionNumber.AU7x6402_PreTest_Error
            Trace.TraceError("Error : " & except.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw except

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   Nom            : Test()
    '   Description    : Méthode permettant le test de si l'utilisateur a
    '   compris la méthode
    ''''''''''''''''''' ''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim hwndWindow, hwndTabControl As IntPtr
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A new Result is created before the Try, so the caller gets a non-null Result on every
        ' early return.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            ' With no account, the answer scores 0 and the no-account message from this unit's
            ' resource manager is shown. A failed answer still returns an Ok ready state; only
            ' exceptions signal a fault.
            If CType(pioResources, ResourceManager).DefaultStoreType = Tools.Common.enuAccountType.None Then
                result.Score = 0
                result.Message = pioResources.GetStringValue("Html_Response_A_NotAccount")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Searches for the dialog window using the name list stored in the resource
            ' var_dialogboxnames.
            hwndWindow = dialogBoxTools.getHwndWindow(My.Component.Resources.AuResources.GetStringValue("var_dialogboxnames"), True, 0, False)

            ' A zero handle means no matching dialog is open, which is scored 0 with message A.
            If (hwndWindow.ToInt32 = 0) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Looks inside the dialog for a child window of class "#32770", the standard Win32
            ' dialog class, whose name is the resource var_tabName. This is how the code decides
            ' the expected tab is showing.
            hwndTabControl = dialogBoxTools.findHwndWindowEx(hwndWindow, My.Component.Resources.AuResources.GetStringValue("var_tabName"), "#32770")

            ' The dialog is open but the tab was not found, which is scored 0 with message B. The
            ' score is therefore either 0 or 100.
            If (hwndTabControl.ToInt32 = 0) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Both the dialog and its tab were found, so the answer gets the full score with the
            ' well-done message.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As System.Exception
            Dim except As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            except.ErrorNumber = enuExceptionNumber.AU7x6402_Test_Error
            Trace.TraceError("Error : " & except.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw except

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   Nom            : TestComplete()
    '   Description    : Traitement à effectuer lorsque l'utilisateur aura
    '   validé la réponse ou terminé les tests de validation
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim rsResult As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            rsResult = My.Component.TestComplete.CommonTasks
            ' When the common tasks fail, the registry is restored before returning. The exception
            ' is the ShowDialogAndWaitForManualAction state, which leaves the registry values as
            ' they are.
            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    'Restitution des différentes valeurs de la base de registre modifiées lord du déroulement du test
                    My.Component.TestComplete.RestoreRegistryValues(userParams)
                End If

                Return rsResult
            End If

            'Restitution des différentes valeurs de la base de registre modifiées lors du déroulement du test
            My.Component.TestComplete.RestoreParamUser(userParams)
            ' On success, user parameters are restored before registry values, and then the final
            ' tasks run with the component paths.
            My.Component.TestComplete.RestoreRegistryValues(userParams)
            My.Component.TestComplete.FinalTasks(Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As System.Exception
            Dim except As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            except.ErrorNumber = enuExceptionNumber.AU7x6402_TestComplete_Error
            Trace.TraceError("Error : " & except.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw except

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

    ''' <summary>
    ''' Builds this unit's resource manager, keyed by the class name, from the given assembly.
    ''' PreInit, PreTest and Test cast pioResources to the nested ResourceManager, so this must run
    ''' before them.
    ''' </summary>
    Public Overrides Sub SetResource(resourceAssembly As System.Reflection.Assembly)
        MyBase.pioResources = New ResourceManager(Me.GetType.Name, resourceAssembly)
    End Sub

    ''' <summary>
    ''' Error numbers are consecutive from the first value. PreInit is 42506420, Init 42506421,
    ''' InitComplete 42506422, PreTest 42506423, Test 42506424 and TestComplete 42506425. Inserting
    ''' a member shifts every number after it.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x6402_PreInit_Error = 42506420
        AU7x6402_Init_Error
        AU7x6402_InitComplete_Error
        AU7x6402_PreTest_Error
        AU7x6402_Test_Error
        AU7x6402_TestComplete_Error
    End Enum

#End Region

    ''' <summary>
    ''' Extends the base resource manager with the account type, which selects the question text.
    ''' </summary>
    Public Class ResourceManager
        Inherits TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager

        Sub New(typeName As String, resourceAssembly As Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub

        ''' <summary>
        ''' Starts as Exchange. Until PreInit sets it, HtmlQuery returns the normal question.
        ''' </summary>
        Private stateAccount As Tools.Common.enuAccountType = Tools.Common.enuAccountType.Exchange

        Overrides ReadOnly Property HtmlQuery() As String
            Get

                ' When no account is available, the question is swapped for the no-account
                ' version, which matches the score-0 path in Test.
                If DefaultStoreType = Tools.Common.enuAccountType.None Then
                    Return GetStringValue("Html_Query_NotAccount")
                End If

                Return GetStringValue("Html_Query")
            End Get
        End Property


        ''' <summary>
        ''' Set from commonTools.getCurrentAccountType in PreInit and again in PreTest. Test reads
        ''' it before it looks for any window.
        ''' </summary>
        Public Property DefaultStoreType As Tools.Common.enuAccountType
            Get
                Return stateAccount
            End Get
            Set(ByVal value As Tools.Common.enuAccountType)
                stateAccount = value
            End Set
        End Property


    End Class

End Class
