' Runs one Outlook exercise through the assigned-unit lifecycle. PreInit checks the environment
' and saves registry and user settings. Init copies a file and builds an exercise folder under the
' Inbox, and InitComplete opens the item tagged mail-4 and remembers its subject. PreTest confirms
' the folder still holds the expected items, Test grades the single open reply by its To and CC
' fields, and TestComplete closes replies, removes the folder view and restores the saved
' settings. The phases share state through instance fields, and the nested ResourceManager carries
' the detected account type from PreInit and PreTest to Test and to the query text.
Imports System
Imports Microsoft.Office.Interop.Outlook

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.My.Component

''' <summary>
''' Each lifecycle override returns early with the first non-Ok ReadyState from a helper step, and
''' otherwise ends by returning the base class's result for the same phase.
''' </summary>
Friend Class AU7x8110
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit and read back by RestoreParamUser
    ''' and RestoreRegistryValues in TestComplete, so the same instance must run both phases for the
    ''' restore to use the saved values.
    ''' </summary>
    Private userParameters As UserParameters = New UserParameters()
    ''' <summary>
    ''' Creates, looks up and tags items in the exercise folder under the Inbox; every phase looks
    ''' that folder up again through it instead of keeping a reference between phases.
    ''' </summary>
    Private jalralorManager As JalralorFolderManager = New JalralorFolderManager()
    Private common As Tools.Common = New Tools.Common()
    Private dialogBox As DialogBox = New DialogBox()
    ''' <summary>
    ''' Subject of the mail-4 item, set in InitComplete and used by Test to recognise reply windows;
    ''' it stays Nothing until InitComplete reaches that step, and getResponseMailFromInspector
    ''' calls ToLower on it, so InitComplete must run before Test on this instance.
    ''' </summary>
    Private mailSubject As String

#Region "Accessor"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the Outlook component's Paths type so code here reaches
    ''' SourceFilePath and Workingfolder without casting; code holding a base-class reference still
    ''' sees the base property.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths

        Get
            ' CType on this reference throws InvalidCastException if the base holds a Paths object
            ' of another type.
            Return CType(MyBase.Paths, TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Error numbers put on the WindowsApplicationException that each phase or helper builds when
    ''' it wraps an unexpected exception, so the failing step can be told apart in the trace.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU7x8110_PreInit_Error = 74541728
        AU7x8110_Init_Error = 74541729
        AU7x8110_InitComplete_Error = 74541730
        AU7x8110_PreTest_Error = 74541731
        AU7x8110_Test_Error = 74541732
        AU7x8110_TestComplete_Error = 74541733
        AU7x8110_getResponseMailFromInspector_Error = 74541677
        AU7x8110_closeAllResponseWindow_Error = 74541678
    End Enum

#Region "Overrides"

    ''' <summary>
    ''' Runs the environment checks in a fixed order and stops at the first one that is not Ok,
    ''' handing that state back unchanged. Registry values are saved before CommonTasks and user
    ''' parameters after the account check, so TestComplete has values to restore.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            objReadyState = My.Component.PreInit.initAU(Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return objReadyState

            objReadyState = My.Component.PreInit.IsValidApplication()
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return objReadyState

            objReadyState = My.Component.PreInit.IsDialogBoxClosed()
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return objReadyState

            ' Captured before CommonTasks, displayExplorer and FinalTasks run; TestComplete writes
            ' these values back, including on most of its failure paths.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            objReadyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return objReadyState

            ' The account type is stored on the resource manager before isCorrectAccount runs;
            ' Test later reads it and HtmlQuery switches to the no-account text when it is None.
            ' The cast depends on SetResource having installed the nested ResourceManager.
            CType(pioResources, ResourceManager).DefaultStoreType = common.getCurrentAccountType
            objReadyState = My.Component.PreInit.isCorrectAccount
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return objReadyState

            My.Component.PreInit.SaveParamUser(userParameters)

            common.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)

            objReadyState = My.Component.PreInit.FinalTasks
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return objReadyState
            End If

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException from a helper is rethrown as is to keep its own error
            ' number; anything else is wrapped below with this phase's number and logged. Every
            ' phase and helper in this class uses the same pattern.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU7x8110_PreInit_Error
            Trace.TraceError("Error : " & objException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw objException
        End Try

        ' Reached only when every check returned Ok; the base class then supplies the final state.
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies one resource-named file from the source path into the working folder, then creates
    ''' the exercise folder under the Inbox, fills it through createJalralorItems and shows it.
    ''' InitComplete empties the working folder again, so the copied file is only there between
    ''' these two phases.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim jalralorFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Try

            objReadyState = My.Component.Init.CommonTasks()
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Return objReadyState
            End If

            'Création d'un objet FolderInfos qui contiendra la liste des fichiers à copier 
            Dim objFoldersInfos As New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.Workingfolder}
            'Initialisation des informations du fichier à copier (source, destination)
            objFileInfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            'Ajout de l'objet FileInfos dans le tableau d'objet 
            objFoldersInfos.FileInfosList.Add(objFileInfos)
            'Copie des fichiers 
            Client.Plugin.Base.Component.FileSystem.FileCopy(objFoldersInfos, False)

            ' Creation comes before the lookup so getJalralorExerciseFolder has a folder to
            ' return; createJalralorItems then gets Paths, the same object whose Workingfolder
            ' just received the copied file.
            jalralorManager.createJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)

            jalralorFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)

            jalralorManager.createJalralorItems(jalralorFolder, Paths)

            common.displayFolder(jalralorFolder)

            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU7x8110_Init_Error
            Trace.TraceError("Error : " & objException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw objException
        Finally
            objFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Prepares the screen: discards reply windows left from an earlier run, applies the JALRALOR
    ''' message view sorted by received date, and opens the mail-4 item maximized. The item's
    ''' subject is kept in mailSubject for Test.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim jalralorMail As MailItem = Nothing
        Dim jalralorFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try
            objReadyState = My.Component.InitComplete.CommonTasks
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return objReadyState
            End If

            ' Closing leftover replies first keeps old windows from being counted by Test's reply
            ' search in this run.
            closeAllResponseWindow()

            ' Applies to ActiveExplorer().CurrentFolder, not to the exercise folder looked up
            ' below, so the result depends on which folder the explorer shows at this point.
            jalralorManager.applyFolderView("JALRALOR", ApplicationManager.Application.ActiveExplorer().CurrentFolder, JalralorFolderManager.viewType.messageView, JalralorFolderManager.sort.byReceivedDate, True)

            jalralorFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)

            ' CType of Nothing gives Nothing, and the Display call then throws, which ends in the
            ' generic catch with AU7x8110_InitComplete_Error.
            jalralorMail = CType(jalralorManager.getObjectTaggedFromFolder("mail-4", jalralorFolder), MailItem)
            jalralorMail.Display()
            jalralorMail.GetInspector.Activate()
            jalralorMail.GetInspector.WindowState = OlWindowState.olMaximized
            mailSubject = jalralorMail.Subject

            ' Finds the inspector's native window by its caption and the window class
            ' "rctrl_renwnd32" and stores that handle on ApplicationManager.
            ApplicationManager.ActiveInspectorHandle = dialogBox.findHwndWindow(jalralorMail.GetInspector.Caption, "rctrl_renwnd32")

            ' Removes the file copied in Init, after createJalralorItems has already run.
            common.emptyTheFolder(Paths.Workingfolder)

            objReadyState = My.Component.InitComplete.FinalTasks(True)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return objReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU7x8110_InitComplete_Error
            Trace.TraceError("Error : " & objException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw objException
        Finally
            jalralorFolder = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Re-validates the exercise just before grading: an explorer must exist, the exercise folder
    ''' must still exist with the expected number of items, and the mail-4 item must be present. Any
    ''' failed check returns its state unchanged.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim jalralorFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            objReadyState = My.Component.PreTest.CommonTasks()
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return objReadyState

            objReadyState = My.Component.PreTest.hasExplorer
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return objReadyState

            ApplicationManager.Activate(False)

            jalralorFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)

            objReadyState = My.Component.PreTest.FolderExists(jalralorFolder)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return objReadyState

            objReadyState = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(jalralorFolder)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return objReadyState

            objReadyState = My.Component.PreTest.hasCorrectItemInFolder("mail-4", jalralorFolder, True)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return objReadyState

            ' Refreshes the account type after the checks, so Test grades against the account
            ' present now rather than the one seen in PreInit.
            CType(pioResources, ResourceManager).DefaultStoreType = common.getCurrentAccountType

            objReadyState = My.Component.PreTest.FinalTasks
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU7x8110_PreTest_Error
            Trace.TraceError("Error : " & objException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw objException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades the learner's reply: exactly one open reply window for mailSubject must exist, its To
    ''' field must name all four required contacts and its CC must be exactly contact-4. Every
    ''' failing case still returns Ok, with Score 0 and a resource message; only the full match
    ''' gives 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lstDraftMail As List(Of MailItem) = Nothing
        Dim draftMail As MailItem = Nothing
        Dim lstRecipientName As New List(Of String)

        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        ' result is replaced at the start, so the caller gets a fresh Result on every path,
        ' including the early returns.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        Try

            ' With no account there is nothing to grade, so the score is 0 and the message comes
            ' from the resource manager itself rather than AuResources.
            If CType(pioResources, ResourceManager).DefaultStoreType = Tools.Common.enuAccountType.None Then
                result.Score = 0
                result.Message = pioResources.GetStringValue("Html_Response_SRF_NoAccount")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Uses the subject remembered in InitComplete; with no matching window open the list
            ' is empty rather than Nothing.
            lstDraftMail = Me.getResponseMailFromInspector(mailSubject)
            ' Every reply found is tagged with the JALRALORMail110 property and saved before
            ' the count checks. This happens even when the score ends up as 0 because several
            ' replies were open.
            lstDraftMail.ForEach(AddressOf addDelProperty)
            If lstDraftMail.Count = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Two or more open replies count as a failure instead of grading the first one.
            If lstDraftMail.Count > 1 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            draftMail = lstDraftMail(0)
            draftMail.GetInspector.Activate()

            ' Normalises To by lowercasing, removing every space and splitting on semicolons, e.g.
            ' "Name One; Name Two" becomes the entries "nameone" and "nametwo". The contact names
            ' below are normalised the same way, so the comparison ignores case and spacing.
            lstRecipientName.AddRange(draftMail.To.ToLower.Replace(" ", "").Split(";"c))

            ' Or evaluates all four Contains calls, and any missing contact fails. Extra
            ' recipients beyond the four are accepted, since only presence is checked.
            If Not lstRecipientName.Contains(My.Component.Resources.AuResources.GetStringValue("contact-1_property_name").ToLower.Replace(" ", "")) Or _
                Not lstRecipientName.Contains(My.Component.Resources.AuResources.GetStringValue("contact-3_property_name").ToLower.Replace(" ", "")) Or _
                Not lstRecipientName.Contains(My.Component.Resources.AuResources.GetStringValue("contact-2_property_name").ToLower.Replace(" ", "")) Or _
                Not lstRecipientName.Contains(My.Component.Resources.AuResources.GetStringValue("contact-5_property_name").ToLower.Replace(" ", "")) Then

                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' CC must equal the single contact-4 name after the same normalisation, so a second CC
            ' recipient fails; OrElse checks for Nothing before ToLower is called.
            If draftMail.CC Is Nothing OrElse draftMail.CC.ToLower.Replace(" ", "") <> My.Component.Resources.AuResources.GetStringValue("contact-4_property_name").ToLower.Replace(" ", "") Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only reached when exactly one reply passed both recipient checks.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU7x8110_Test_Error
            Trace.TraceError("Error : " & objException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw objException

        Finally
            lstRecipientName = Nothing
            lstDraftMail = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Test")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Cleans up after grading: restores user parameters, discards reply windows, deletes the view
    ''' on the exercise folder, restores registry values and runs FinalTasks with Paths.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            objReadyState = My.Component.TestComplete.CommonTasks
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks fails, registry values are restored right away except for
                ' ShowDialogAndWaitForManualAction, where the saved values are left in place and
                ' the state is returned as is.
                If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return objReadyState
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Runs after Test saved each reply, so discarding here only drops changes made since
            ' that save.
            closeAllResponseWindow()

            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox))

            ' Registry values go back after the view is deleted and before FinalTasks receives
            ' Paths.
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            objReadyState = My.Component.TestComplete.FinalTasks(Paths)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return objReadyState
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU7x8110_TestComplete_Error
            Trace.TraceError("Error : " & objException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw objException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Collects every open inspector whose caption starts with the response prefix resource, a
    ''' space and the given subject, ignoring case, and whose current item is a MailItem. Each match
    ''' is saved before it is added. For a prefix "p" and subject "S" the test is StartsWith("p s").
    ''' Inspectors are typed as Object, so these member calls are late-bound.
    ''' </summary>
    Private Function getResponseMailFromInspector(ByVal sSubject As String) As List(Of MailItem)
        Dim lstMail As List(Of MailItem) = New List(Of MailItem)
        TraceHelp.DebutTrace(Me.GetType().ToString, "getResponseMailFromInspector")
        Try
            For Each myInspector As Object In ApplicationManager.Application.Inspectors
                ' AndAlso skips the item type check for windows whose caption does not match.
                If (myInspector.Caption.ToLower.StartsWith(My.Component.Resources.AuResources.GetStringValue("var_responseCaption").ToLower & " " & sSubject.ToLower) AndAlso TypeOf myInspector.CurrentItem Is MailItem) Then
                    myInspector.CurrentItem.Save()
                    lstMail.Add(myInspector.CurrentItem)
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "getResponseMailFromInspector")
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase du getResponseMailFromInspector de la classe : " & Me.GetType().ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU7x8110_getResponseMailFromInspector_Error
            Trace.TraceError("Error : " & objException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "getResponseMailFromInspector")
            Throw objException
        Finally
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "getResponseMailFromInspector")
        ' Returns an empty list when no window matches, which Test reports with the
        ' Html_Response_SRF message.
        Return lstMail
    End Function


    ''' <summary>
    ''' Discards without saving every inspector whose caption starts with the response prefix and
    ''' the mail-4 subject taken from Resources. Using the resource subject rather than mailSubject
    ''' lets InitComplete call this before mailSubject is set.
    ''' </summary>
    Public Sub closeAllResponseWindow()
        TraceHelp.DebutTrace(Me.GetType().ToString, "closeAllResponseWindow")
        Try
            ' The whole scan over Inspectors runs twice, so a matching window still open after the
            ' first pass is tried again.
            For intLoop As Integer = 1 To 2 'Boucle sur le nombre de mail qui sont susceptible d'être ouverte
                For Each myInspector As Object In ApplicationManager.Application.Inspectors
                    If (myInspector.Caption.ToLower().StartsWith(Resources.GetStringValue("var_responseCaption").ToLower() & " " & Resources.GetStringValue("mail-4_property_subject").ToLower())) Then
                        myInspector.Close(OlInspectorClose.olDiscard)
                    End If

                Next
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "closeAllResponseWindow")
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase du closeAllResponseWindow de la classe : " & Me.GetType().ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU7x8110_closeAllResponseWindow_Error
            Trace.TraceError("Error : " & objException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "closeAllResponseWindow")
            Throw objException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "closeAllResponseWindow")
    End Sub

#End Region


    'Add the property assigned to the correct mail in the list
    Private Sub addDelProperty(ByVal mail As MailItem)
        ' Tags the mail with JALRALORMail110 through the folder manager; Save then writes the tag
        ' to the stored item.
        jalralorManager.addDeleteProperty(mail, "JALRALORMail110")
        mail.Save()
    End Sub

    ''' <summary>
    ''' Installs the nested ResourceManager named after this class; every CType(pioResources,
    ''' ResourceManager) in the phases depends on this override having run.
    ''' </summary>
    Public Overrides Sub SetResource(ByVal resourceAssembly As System.Reflection.Assembly)
        pioResources = New ResourceManager(Me.GetType().Name, resourceAssembly)
    End Sub

    Public Class ResourceManager
        Inherits Client.Plugin.Base.V1.AssignedUnit.ResourceManager

        ''' <summary>
        ''' Starts as Exchange, so until PreInit or PreTest sets it from the current account,
        ''' HtmlQuery and Test treat the unit as having an account.
        ''' </summary>
        Private eAccountType As Tools.Common.enuAccountType = Tools.Common.enuAccountType.Exchange

        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As System.Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub


        ''' <summary>
        ''' Mirrors Test's no-account branch: the query shown is Html_Query_NoAccount exactly when
        ''' DefaultStoreType is None, so question and grading message agree.
        ''' </summary>
        Public Overrides ReadOnly Property HtmlQuery() As String
            Get
                If DefaultStoreType = Tools.Common.enuAccountType.None Then
                    Return GetStringValue("Html_Query_NoAccount")
                Else
                    Return GetStringValue("Html_Query")
                End If
            End Get
        End Property

        Public Property DefaultStoreType() As Tools.Common.enuAccountType
            Get
                Return eAccountType
            End Get
            Set(ByVal value As Tools.Common.enuAccountType)
                eAccountType = value
            End Set
        End Property

    End Class

End Class
