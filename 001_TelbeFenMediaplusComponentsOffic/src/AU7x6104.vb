#Region " Imports "

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools

#End Region

''' <summary>
''' Practice unit for one new mail message. InitComplete creates the message, tags it with the
''' "JALRALOR" user property and opens it for the learner. Test scores its Subject and To.
''' TestComplete deletes it and restores the settings that PreInit saved.
''' </summary>
Friend Class AU7x6104
    Inherits AssignedUnitModel

#Region " Fields "

    ''' <summary>
    ''' Holds the user's registry values and parameters from PreInit until TestComplete restores
    ''' them. Both sides must use this same instance.
    ''' </summary>
    Dim userParams As New TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.UserParameters
    Private jalralorManager As New JalralorFolderManager
    Private commonTools As New Tools.Common
    ''' <summary>
    ''' Empty until InitComplete saves the message. TestComplete uses it to find the draft again
    ''' after its inspector has been closed.
    ''' </summary>
    Private entryId As String = String.Empty
    Private dialogBoxTools As New Tools.DialogBox

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    'the public properties should be hidden to the AU below
    'the sub classes should rather make it available with forms of their own
    Protected Overloads Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths
        Get
            ' DirectCast throws InvalidCastException if the base Paths holds any other type
            ' than the Outlook component's Paths.
            Return DirectCast(MyBase.Paths, TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
            MyBase.Paths = Value
        End Set
    End Property

#End Region

#Region " Methods "

#Region " Overridden methods "

    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'debut de la trace de l'exécution de cette méthode
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        'try catch général de la PreInit
        Try
            'initialisation de la classe
            Dim ValRetour As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' Each step returns its state unchanged on the first non-Ready result, so no later
            ' step runs.
            ValRetour = My.Component.PreInit.initAU(Resources)
            If ValRetour.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ValRetour

            'Vérifie que l'application est Outlook 2013
            ValRetour = My.Component.PreInit.IsValidApplication
            If ValRetour.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ValRetour
            'Vérifie qu'il n'y a pas de boite de dialog ouverte qui peut bloquer la suite du test
            ValRetour = My.Component.PreInit.IsDialogBoxClosed
            If ValRetour.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ValRetour
            'met en place les parametres utilisateur
            My.Component.PreInit.SaveRegistryValues(userParams)
            ValRetour = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If ValRetour.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ValRetour
            'test le nom du compte.
            ValRetour = My.Component.PreInit.isCorrectAccount
            If ValRetour.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ValRetour
            ' Paired with RestoreParamUser in TestComplete.
            My.Component.PreInit.SaveParamUser(userParams)
            ' Init reads ActiveExplorer.CurrentFolder, so an explorer must be open here.
            commonTools.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)
            ValRetour = My.Component.PreInit.FinalTasks
            If ValRetour.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fin de la trace de l'exécution de cette méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ValRetour
            End If


            'test général générant une exception
        Catch wae As WindowsApplicationException

            'fin de la trace de l'exécution de cette méthode
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' Already carries its own error number, so it is rethrown as is. Any other
            ' exception is wrapped below with this phase's number.
            Throw

            'test générant une application
        Catch ex As Exception
            'récupération du message de l'exception
            Dim innerEx As Exception = ex
            'création de l'exception de traitement
            Dim waex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, innerEx)
            ' Each phase sets its own enum value, so the logged number shows which phase
            ' failed.
            waex.ErrorNumber = enuExceptionNumber.AU7x6104_PreInit_Error
            'trace l'erreur
            System.Diagnostics.Trace.TraceError("Error : " + waex.ToString)

            'fin de la trace de l'exécution de cette méthode
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            'on lance l'exception qui va permettre de spécifier l'erreur dans les logs
            Throw waex
        End Try

        'fin de la trace de l'exécution de cette méthode
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim inboxFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        'debut de la trace de l'exécution de cette méthode
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim pathsFolder As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim hm As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim folderProcess As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try

            Dim ValRetour As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = _
            My.Component.Init.CommonTasks()
            If ValRetour.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then


                'fin de la trace de l'exécution de cette méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")

                Return ValRetour
            End If


            pathsFolder = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            pathsFolder.SourceFolder = Paths.SourceFilePath
            pathsFolder.DestinationFolder = Paths.Workingfolder

            ' ActiveExplorer is Nothing when no explorer window is open. This relies on the
            ' Inbox explorer that PreInit displayed.
            commonTools.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            My.Component.Init.FinalTasks()

            'test général générant une exception
        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException

            'fin de la trace de l'exécution de cette méthode
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

            'test générant une application
        Catch ex As Exception
            'récupération du message de l'exception
            Dim innerEx As Exception = ex
            'création de l'exception de traitement
            Dim waex As TelbeFen.Common.Exceptions.WindowsApplicationException = _
            New TelbeFen.Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
            Me.GetType.ToString, innerEx)
            waex.ErrorNumber = enuExceptionNumber.AU7x6104_Init_Error

            'trace l'erreur
            System.Diagnostics.Trace.TraceError("Error : " + waex.ToString)

            'fin de la trace de l'exécution de cette méthode
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            'on lance l'exception qui va permettre de spécifier l'erreur dans les logs
            Throw waex
        Finally
            pathsFolder = Nothing
            hm = Nothing
            folderProcess = Nothing
        End Try

        'fin de la trace de l'exécution de cette méthode
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'debut de la trace de l'exécution de cette méthode
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim mailInit As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        Try

            Dim ValRetour As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = _
            My.Component.InitComplete.CommonTasks()
            If ValRetour.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then


                'fin de la trace de l'exécution de cette méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

                Return ValRetour
            End If

            'create a new item
            mailInit = My.Component.ApplicationManager.Application.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
            ' Only the body is filled. Subject and To are left empty for the learner, and Test
            ' checks both.
            mailInit.Body = My.Component.Resources.AuResources.GetStringValue("mail-A_body")
            ' Test, PreTest and TestComplete find the message by this property name, so it
            ' must match "JALRALOR" in all four places.
            mailInit.UserProperties.Add("JALRALOR", Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText)
            ' An Outlook item has no EntryID until it is saved, so Save must come before
            ' reading it.
            mailInit.Save()
            entryId = mailInit.EntryID

            ' The inspector is shown and maximized before its caption is used to look up the
            ' window handle.
            mailInit.Display()
            mailInit.GetInspector.Activate()
            mailInit.GetInspector.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized
            ' The handle is found by the inspector caption, so this must run after Display.
            My.Component.ApplicationManager.ActiveInspectorHandle = dialogBoxTools.findHwndWindow(mailInit.GetInspector.Caption, "rctrl_renwnd32")
            ValRetour = My.Component.InitComplete.FinalTasks()
            If ValRetour.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fin de la trace de l'exécution de cette méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ValRetour
            End If

            'test général générant une exception
        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException

            'fin de la trace de l'exécution de cette méthode
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

            'test générant une application
        Catch ex As Exception
            'récupération du message de l'exception
            Dim innerEx As Exception = ex
            'création de l'exception de traitement
            Dim waex As TelbeFen.Common.Exceptions.WindowsApplicationException = _
            New TelbeFen.Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
            Me.GetType.ToString, innerEx)
            waex.ErrorNumber = enuExceptionNumber.AU7x6104_InitComplete_Error
            'trace l'erreur
            System.Diagnostics.Trace.TraceError("Error : " + waex.ToString)

            'fin de la trace de l'exécution de cette méthode
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            'on lance l'exception qui va permettre de spécifier l'erreur dans les logs
            Throw waex


        End Try
        'fin de la trace de l'exécution de cette méthode
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim inboxFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim mailToTest As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        'debut de la trace de l'exécution de cette méthode
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim ValRetour As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = _
            My.Component.PreTest.CommonTasks()
            If ValRetour.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return ValRetour
            End If
            'test qu'il y a un explorer d'ouvert
            ValRetour = My.Component.PreTest.hasExplorer()
            If ValRetour.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return ValRetour
            End If
            ' Runs before the tagged message is looked up in the open inspectors.
            My.Component.ApplicationManager.Activate(False)

            mailToTest = commonTools.getObjectTaggedFromInspector("JALRALOR", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)

            ' Checked before mailToTest is used below, because it can be Nothing when the
            ' message is no longer open.
            ValRetour = My.Component.PreTest.isObjectOpened(mailToTest)
            If ValRetour.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return ValRetour
            End If

            mailToTest.GetInspector.Activate()
            mailToTest.GetInspector.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized
            ValRetour = My.Component.PreTest.FinalTasks()
            If ValRetour.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'fin de la trace de l'exécution de cette méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return ValRetour
            End If

            'test général générant une exception
        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException

            'fin de la trace de l'exécution de cette méthode
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw

            'test générant une application
        Catch ex As Exception
            'récupération du message de l'exception
            Dim innerEx As Exception = ex
            'création de l'exception de traitement
            Dim waex As TelbeFen.Common.Exceptions.WindowsApplicationException = _
            New TelbeFen.Common.Exceptions.WindowsApplicationException(
            "Une erreur est survenue durant la phase de pré-test de la classe : " & _
            Me.GetType.ToString, innerEx)
            waex.ErrorNumber = enuExceptionNumber.AU7x6104_PreTest_Error
            'trace l'erreur
            System.Diagnostics.Trace.TraceError("Error : " + waex.ToString)

            'fin de la trace de l'exécution de cette méthode
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            'on lance l'exception qui va permettre de spécifier l'erreur dans les logs
            Throw waex
        End Try

        'fin de la trace de l'exécution de cette méthode
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim mailToTest As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        'debut de la trace de l'exécution de cette méthode
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A new Result is assigned before the Try, so the ByRef caller always gets a fresh
        ' object, even when an exception is thrown.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            mailToTest = commonTools.getObjectTaggedFromInspector("JALRALOR", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
            ' Saves the open message first, so the checks read what the learner entered.
            mailToTest.Save()
            ' VB's = treats Nothing as equal to "", so a missing subject or recipient scores 0
            ' with response A. This check comes first, so an empty To gets message A rather
            ' than B.
            If mailToTest.Subject = "" Or mailToTest.To = "" Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                ' A wrong answer still returns Ready. The outcome is carried only by
                ' result.Score and result.Message.
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The whole To line is compared without regard to case. Any extra recipient makes
            ' it differ and scores 0 with response B.
            If (mailToTest.To.ToLower <> My.Component.Resources.AuResources.GetStringValue("mail-A_to").ToLower) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'fait avec succes
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

            'test général générant une exception
        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException

            'fin de la trace de l'exécution de cette méthode
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw

            'test générant une application
        Catch ex As Exception
            'récupération du message de l'exception
            Dim innerEx As Exception = ex
            'création de l'exception de traitement
            Dim waex As TelbeFen.Common.Exceptions.WindowsApplicationException = _
            New TelbeFen.Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase du test de la classe : " & _
            Me.GetType.ToString, innerEx)
            waex.ErrorNumber = enuExceptionNumber.AU7x6104_Test_Error
            'trace l'erreur
            System.Diagnostics.Trace.TraceError("Error : " + waex.ToString)

            'fin de la trace de l'exécution de cette méthode
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            'on lance l'exception qui va permettre de spécifier l'erreur dans les logs
            Throw waex

        End Try

        'fin de la trace de l'exécution de cette méthode
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        ' Returns Ready directly instead of calling MyBase.Test.
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim inboxFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim mailToDelete As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        'debut de la trace de l'exécution de cette méthode
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim ValRetour As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = _
            My.Component.TestComplete.CommonTasks()
            If ValRetour.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On Stop, nothing is restored here. On any other non-Ready state, the
                ' registry values saved in PreInit are restored before returning.
                If ValRetour.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParams)
                End If
                Return ValRetour
            End If
            ' Undoes SaveParamUser from PreInit, using the same userParams instance.
            My.Component.TestComplete.RestoreParamUser(userParams)
            mailToDelete = commonTools.getObjectTaggedFromInspector("JALRALOR", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
            ' The message may already be closed, in which case there is no inspector to close.
            If mailToDelete IsNot Nothing Then
                ' olDiscard closes without saving, so the learner's unsaved edits are dropped
                ' and no save prompt appears.
                mailToDelete.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
            End If
            ' Looks the draft up again by the EntryID saved in InitComplete, in the store of
            ' the default Drafts folder. This also works when the inspector lookup above found
            ' nothing.
            mailToDelete = commonTools.getItemFromId(entryId, My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDrafts).StoreID)

            jalralorManager.deleteCompleteItem(mailToDelete, "JALRALORMail104")
            ' Registry values are restored only after the message has been closed and deleted.
            My.Component.TestComplete.RestoreRegistryValues(userParams)
            My.Component.TestComplete.FinalTasks(Paths)

            'test général générant une exception
        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException

            'fin de la trace de l'exécution de cette méthode
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

            'test générant une application
        Catch ex As Exception
            'récupération du message de l'exception
            Dim innerEx As Exception = ex
            'création de l'exception de traitement
            Dim waex As TelbeFen.Common.Exceptions.WindowsApplicationException = _
            New TelbeFen.Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
            Me.GetType.ToString, innerEx)
            waex.ErrorNumber = enuExceptionNumber.AU7x6104_TestComplete_Error
            'trace l'erreur
            System.Diagnostics.Trace.TraceError("Error : " + waex.ToString)

            'fin de la trace de l'exécution de cette méthode
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            'on lance l'exception qui va permettre de spécifier l'erreur dans les logs
            Throw waex
        End Try

        'fin de la trace de l'exécution de cette méthode
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function


#End Region


#End Region

#Region " Enumerations "

    'la liste des exceptions spécifiques à cette classe,
    'il faut impérativement préfixer les noms d'enums avec le nom de la classe puis la fonction
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' One number per phase, in phase order from PreInit to TestComplete. Each catch block
        ''' sets the number for its own phase.
        ''' </summary>
        AU7x6104_PreInit_Error = 42506476
        AU7x6104_Init_Error = 42506477
        AU7x6104_InitComplete_Error = 42506478
        AU7x6104_PreTest_Error = 42506479
        AU7x6104_Test_Error = 42506480
        AU7x6104_TestComplete_Error = 42506481
    End Enum

#End Region

End Class
