' Runs one Outlook exercise through the assigned-unit phases, in which the learner must set a
' prepared mail to high importance. PreInit checks the environment, saves registry values and user
' parameters into userParams, and opens the Inbox in a maximized explorer. InitComplete creates a
' mail tagged with a JALRALOR user property, saves it, shows it maximized and keeps its EntryID in
' entryId. PreTest brings the tagged mail's inspector forward, Test scores 100 for high importance
' and 0 otherwise, and TestComplete discards the open mail, deletes the saved item and restores
' what PreInit saved. Each phase returns the first non-Ok status from its helpers, rethrows
' WindowsApplicationException as is, and wraps any other exception with the phase's own error
' number.
Imports TelbeFen.Common.Trace
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports Microsoft.Office.Interop.Outlook


Friend Class AU7x6208
    Inherits AssignedUnitModel

#Region "Variables"

    ''' <summary>
    ''' One error number per overridden phase, set on the wrapping WindowsApplicationException so a
    ''' logged error shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x6208_PreInit_Error = &H2889988
        AU7x6208_Init_Error = &H2889989
        AU7x6208_InitComplete_Error = &H288998A
        AU7x6208_PreTest_Error = &H288998B
        AU7x6208_Test_Error = &H288998C
        AU7x6208_TestComplete_Error = &H288998D
    End Enum

    ''' <summary>
    ''' Filled in PreInit by SaveRegistryValues and SaveParamUser, and read back in TestComplete by
    ''' RestoreParamUser and RestoreRegistryValues, so the same instance must stay alive across all
    ''' phases.
    ''' </summary>
    Private userParams As UserParameters = New UserParameters()
    Private jalralorManager As JalralorFolderManager = New JalralorFolderManager()
    Private commonTools As Tools.Common = New Tools.Common()
    Private dialogBoxTools As DialogBox = New DialogBox()
    ''' <summary>
    ''' Set only in InitComplete to the EntryID of the saved mail; TestComplete uses it to find that
    ''' item again for deletion.
    ''' </summary>
    Private entryId As String = String.Empty

#End Region

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Typed view of the base Paths; DirectCast throws InvalidCastException if the base holds an
    ''' object of another type.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return DirectCast(MyBase.Paths, Paths)
        End Get
        Set
            MyBase.Paths = value
        End Set
    End Property

#Region "Phase de prétraitement"

    ''' <summary>
    ''' The checks run in a fixed order and the first status that is not Ok is returned unchanged;
    ''' only when every check passes is the base PreInit result returned.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState


        Const methodNameWithoutParameters As String = "PreInit"

        TraceHelp.DebutTrace(Me.GetType().ToString(), methodNameWithoutParameters)

        Try
            Dim Status As Client.Plugin.Base.AssignedUnit.ReadyState

            'Initialize AU
            Status = My.Component.PreInit.initAU(Resources)
            If Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return Status

            'Verifie si c'est la bonne application
            Status = My.Component.PreInit.IsValidApplication()
            If Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return Status

            'Verify Dialogbox closed 
            Status = My.Component.PreInit.IsDialogBoxClosed()
            If Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return Status

            ' Saved before CommonTasks changes anything; TestComplete restores these values on its
            ' normal path and on most of its failure paths.
            My.Component.PreInit.SaveRegistryValues(userParams)

            Status = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return Status

            'On verifie que l'utilisateur à le compte Jalralor d'installé. Au contraire, 
            'il faut faire fermer l'UA
            Status = My.Component.PreInit.isCorrectAccount()
            If Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return Status

            'User params handle
            My.Component.PreInit.SaveParamUser(userParams)

            ' Leaves Outlook showing the Inbox in a maximized explorer; PreTest later refuses to
            ' go on unless hasExplorer reports Ok.
            commonTools.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox,
                                   Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            Status = My.Component.PreInit.FinalTasks()
            If Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), methodNameWithoutParameters)
                Return Status
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), methodNameWithoutParameters)
            Throw
        Catch exp As Exception
            Dim myException As New WindowsApplicationException(
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(),
                exp) With {.ErrorNumber = enuExceptionNumber.AU7x6208_PreInit_Error}
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), methodNameWithoutParameters)
            Throw myException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), methodNameWithoutParameters)


        Return MyBase.PreInit()

    End Function

#End Region

#Region " Phase exécution "
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Const methodNameWithoutParameters As String = "Init"
        Dim FolderSrc As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), methodNameWithoutParameters)

        Dim FileDst As FileInfos
        Dim FolderInfosDst As FolderInfos
        Dim FolderInfosSrc As FolderInfos


        Try

            ' Any non-Ok status from the shared init tasks ends the phase before the explorer is
            ' touched.
            Dim Status As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks()
            If Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), methodNameWithoutParameters)
                Return Status
            End If

            FolderInfosDst = New FolderInfos()
            FolderInfosDst.SourceFolder = Paths.SourceFilePath
            FolderInfosDst.DestinationFolder = Paths.Workingfolder

            ' ActiveExplorer() gives Nothing when no explorer window is open; reading
            ' CurrentFolder then fails and the error reaches the generic handler as
            ' AU7x6208_Init_Error.
            commonTools.displayFolder(ApplicationManager.Application.ActiveExplorer().CurrentFolder)

            My.Component.Init.FinalTasks()

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), methodNameWithoutParameters)
            Throw
        Catch exp As Exception
            Dim myException As New WindowsApplicationException(
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(),
                exp) With {.ErrorNumber = enuExceptionNumber.AU7x6208_Init_Error}
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), methodNameWithoutParameters)

            Throw myException
        Finally
            ' The Finally block runs on every exit, including the early return above, and only
            ' drops the local references.
            FolderInfosDst = Nothing
            FileDst = Nothing
            FolderInfosSrc = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), methodNameWithoutParameters)
        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Creates the mail the learner works on; its tag and EntryID are what the later phases use to
    ''' find it.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Const methodNameWithoutParameters As String = "InitComplete"

        TraceHelp.DebutTrace(Me.GetType().ToString(), methodNameWithoutParameters)

        Dim item As MailItem = Nothing

        Try
            Dim Status As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), methodNameWithoutParameters)
                Return Status
            End If

            'Create One Mail
            item = ApplicationManager.Application.CreateItem(OlItemType.olMailItem)

            ' Body, recipient and subject come from the unit's resource strings keyed mail-A_body,
            ' mail-A_to and mail-A_subject.
            item.Body = My.Component.Resources.AuResources.GetStringValue("mail-A_body")
            item.To = My.Component.Resources.AuResources.GetStringValue("mail-A_to")
            item.Subject = My.Component.Resources.AuResources.GetStringValue("mail-A_subject")
            'Prpriete "userProperties" relative au mel de la banque de donne
            item.UserProperties.Add("JALRALOR", OlUserPropertyType.olText)
            item.Save()
            ' EntryID is read only after Save, because Outlook does not give a new item an EntryID
            ' until it has been saved.
            entryId = item.EntryID

            item.Display()


            ' The inspector is activated and maximized before its caption is used, so the window
            ' search below looks for the window just brought forward.
            item.GetInspector.Activate()
            item.GetInspector.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized
            ' Finds the inspector window by its caption and the window class "rctrl_renwnd32" and
            ' stores its handle on ApplicationManager.
            ApplicationManager.ActiveInspectorHandle = dialogBoxTools.findHwndWindow(item.GetInspector.Caption, "rctrl_renwnd32")

            Status = My.Component.InitComplete.FinalTasks()


            If Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), methodNameWithoutParameters)
                Return Status
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), methodNameWithoutParameters)
            Throw
        Catch exp As Exception
            Dim myException As New WindowsApplicationException(
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(),
                exp) With {.ErrorNumber = enuExceptionNumber.AU7x6208_InitComplete_Error}
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), methodNameWithoutParameters)
            Throw myException

        Finally

            item = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), methodNameWithoutParameters)


        Return MyBase.InitComplete()
    End Function

#End Region

#Region "Vérification"
    ''' <summary>
    ''' Makes sure the tagged mail is open and in front before Test reads it; the early returns in
    ''' this method skip the trace end call.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Const methodNameWithoutParameters As String = "PreTest"

        TraceHelp.DebutTrace(Me.GetType().ToString(), methodNameWithoutParameters)
        Dim srcFolder As MAPIFolder = Nothing
        Dim item As MailItem = Nothing

        Try

            Dim Status As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return Status
            End If

            Status = My.Component.PreTest.hasExplorer()
            If Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return Status
            End If

            ApplicationManager.Activate(False)

            ' Finds the open mail by its JALRALOR tag; the result may be missing, which is why
            ' isObjectOpened is checked before GetInspector is used.
            item = commonTools.getObjectTaggedFromInspector("JALRALOR", OlItemType.olMailItem)

            Status = My.Component.PreTest.isObjectOpened(item)

            'Tester l'état ouvert ou fermé
            If Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return Status
            End If

            'Mettre l'inspecteur en avant plan
            item.GetInspector.Activate()
            item.GetInspector.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized

            Status = My.Component.PreTest.FinalTasks()

            If Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), methodNameWithoutParameters)
                Return Status
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), methodNameWithoutParameters)
            Throw
        Catch exp As Exception
            Dim myException As New WindowsApplicationException(
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(),
                exp) With {.ErrorNumber = enuExceptionNumber.AU7x6208_PreTest_Error}
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), methodNameWithoutParameters)
            Throw myException

        Finally
            item = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), methodNameWithoutParameters)


        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores the open tagged mail on its importance and always returns an Ok state itself, without
    ''' calling the base Test.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Const methodNameWithoutParameters As String = "Test"


        Dim item As MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), methodNameWithoutParameters)

        ' A fresh Result is assigned before the Try, so the caller's variable is replaced even
        ' when the check later throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Try

            ' If no tagged mail is found, reading Importance fails and the error is wrapped as
            ' AU7x6208_Test_Error.
            item = commonTools.getObjectTaggedFromInspector("JALRALOR", OlItemType.olMailItem)

            ' For example, a mail left at olImportanceNormal or set to olImportanceLow scores 0
            ' with the Html_Response_A message; only olImportanceHigh reaches the score of 100
            ' below.
            If item.Importance <> OlImportance.olImportanceHigh Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                'traitements en fonction du status de la classe
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), methodNameWithoutParameters)
            Throw
        Catch exp As Exception
            Dim myException As New WindowsApplicationException(
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(),
                exp) With {.ErrorNumber = enuExceptionNumber.AU7x6208_Test_Error}
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), methodNameWithoutParameters)
            Throw myException

        Finally
            item = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), methodNameWithoutParameters)
        'Traitements de bouton suivant 
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Cleans up after the exercise: user parameters and registry values are restored, and the mail
    ''' created in InitComplete is closed and deleted before FinalTasks receives Paths.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Const methodNameWithoutParameters As String = "TestComplete"
        Dim srcFolder As MAPIFolder = Nothing
        Dim item As MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), methodNameWithoutParameters)

        Try
            Dim Status As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            ' On a non-Ok status the registry is restored before returning, except when the status
            ' is ShowDialogAndWaitForManualAction; in that case the saved values are left
            ' untouched.
            If Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Rétablir certained valeurs dans la base de registre
                If Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then _
                    My.Component.TestComplete.RestoreRegistryValues(userParams)

                Return Status
            End If

            '***--> Paramètres utilisateur handle

            'Paramètres de d'utilisateur
            My.Component.TestComplete.RestoreParamUser(userParams)


            item = commonTools.getObjectTaggedFromInspector("JALRALOR", OlItemType.olMailItem)
            ' Closing with olDiscard drops any unsaved changes in the open inspector; when no
            ' tagged mail is open this step is skipped.
            If item IsNot Nothing Then item.Close(OlInspectorClose.olDiscard)

            ' The item is loaded again from entryId, looked up in the store that holds the default
            ' Drafts folder, so the saved copy can still be found after its inspector has been
            ' closed.
            item = commonTools.getItemFromId(entryId,
                                        ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(
                                            OlDefaultFolders.olFolderDrafts).StoreID)

            'Suppression du mail
            jalralorManager.deleteCompleteItem(item, "JALRALORMail208")

            'Rétablir certained valeurs dans la base de registre
            My.Component.TestComplete.RestoreRegistryValues(userParams)

            'Fermeture d'application
            My.Component.TestComplete.FinalTasks(Paths)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), methodNameWithoutParameters)
            Throw
        Catch exp As Exception
            Dim myException As New WindowsApplicationException(
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(),
                exp) With {.ErrorNumber = enuExceptionNumber.AU7x6208_TestComplete_Error}
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), methodNameWithoutParameters)
            Throw myException

        End Try

        ' Reached only after deletion, restoration and FinalTasks have all finished without an
        ' exception.
        TraceHelp.FinTrace(Me.GetType().ToString(), methodNameWithoutParameters)

        Return MyBase.TestComplete()
    End Function


#End Region

End Class
