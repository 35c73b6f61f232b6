' Drives an Outlook exercise through the phases PreInit, Init, InitComplete, PreTest, Test and
' TestComplete, each running shared component checks and returning their ReadyState as soon as one
' is not Ok. Init copies a source file to the working folder and builds an exercise folder of
' items under the Inbox. InitComplete moves the mail tagged "mail-11" to Sent Items, opens it, and
' keeps its EntryID and body. Test looks for open windows of that mail showing a button captioned
' from "var_FromName" and scores 100 when one of them has a body that differs from the kept one.
' TestComplete closes those windows without saving, deletes the moved mail and restores the saved
' user settings.
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports jalralorEi = TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports jalralorIBase = TelbeFen.Mediaplus.Client.Plugin.Base
Imports jalralorTrace = TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools.TraceHelp
Imports jalralorBase = TelbeFen.Common.Exceptions
Imports jalralorComPRO = TelbeFen.Mediaplus.Components.Office.V2016.Outlook

Partial Friend Class AU7x8405

    ''' <summary>
    ''' Runs the preparation checks in a fixed order and returns the first ReadyState that is not
    ''' Ok, so no later step runs after a failed check; only when all pass does it fall through to
    ''' MyBase.PreInit. The settings saved here through userParameters are the ones TestComplete
    ''' restores.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        jalralorTrace.DebutTrace(Me.GetType.ToString, "PreInit")

        Try


            Dim result As jalralorIBase.AssignedUnit.ReadyState

            result = jalralorComPRO.AssignedUnits.My.Component.PreInit.initAU(Me.Resources)
            If result.ReadyState <> jalralorIBase.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return result
            End If

            result = jalralorComPRO.AssignedUnits.My.Component.PreInit.IsValidApplication
            If result.ReadyState <> jalralorIBase.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return result

            End If

            result = jalralorComPRO.AssignedUnits.My.Component.PreInit.IsDialogBoxClosed()
            If result.ReadyState <> jalralorIBase.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return result
            End If

            ' Registry values are saved before CommonTasks and the account check, which can still
            ' stop the phase; TestComplete restores them from this same userParameters object.
            jalralorComPRO.AssignedUnits.My.Component.PreInit.SaveRegistryValues(userParameters)

            result = jalralorComPRO.AssignedUnits.My.Component.PreInit.CommonTasks(jalralorComPRO.AssignedUnits.My.Component.Resources.AuResources.ApplicationProcessName, Me.Paths)
            If result.ReadyState <> jalralorIBase.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return result
            End If

            result = jalralorComPRO.AssignedUnits.My.Component.PreInit.isCorrectAccount()
            If result.ReadyState <> jalralorIBase.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return result
            End If

            ' The cast works only because SetResource built pioResources as
            ' AU7x8405.ResourceManager; a None result here later makes Test score 0 without
            ' looking at any window.
            CType(Me.pioResources, AU7x8405.ResourceManager).DefaultStoreType = Me.common.getCurrentAccountType()

            ' SaveParamUser runs only after the account check has passed, whereas
            ' SaveRegistryValues ran earlier; TestComplete restores both.
            jalralorComPRO.AssignedUnits.My.Component.PreInit.SaveParamUser(userParameters)

            Me.common.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderInbox, OutlookInterop.OlWindowState.olMaximized)


            result = jalralorComPRO.AssignedUnits.My.Component.PreInit.FinalTasks()
            If result.ReadyState <> jalralorIBase.AssignedUnit.ReadyState.enuReadyState.Ok Then
                jalralorTrace.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

        Catch ex As jalralorBase.WindowsApplicationException
            jalralorTrace.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException from a helper already carries its own ErrorNumber, so
            ' it is rethrown unchanged; any other exception is wrapped below with
            ' AU7x8405_PreInit_Error. Every method in this file ends with this same pattern and
            ' its own number.
            Throw

        Catch ex As Exception
            Dim jalralorEx As jalralorBase.WindowsApplicationException = New jalralorBase.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x8405_PreInit_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            jalralorTrace.FinTrace(Me.GetType.ToString, "PreInit")
            Throw jalralorEx

        End Try

        jalralorTrace.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' After the shared CommonTasks pass, copies the source file into the working folder, creates
    ''' the exercise folder under the Inbox, fills it from the working files and shows it.
    ''' InitComplete finds that folder again through getJalralorExerciseFolder with olFolderInbox,
    ''' so both must keep using the same default folder.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim olFolder As OutlookInterop.MAPIFolder = Nothing
        Dim fileInfos As jalralorIBase.Component.FileInfos
        jalralorTrace.DebutTrace(Me.GetType.ToString, "Init")

        Try
            Dim result As jalralorIBase.AssignedUnit.ReadyState

            result = jalralorComPRO.AssignedUnits.My.Component.Init.CommonTasks()
            If result.ReadyState <> jalralorIBase.AssignedUnit.ReadyState.enuReadyState.Ok Then
                jalralorTrace.FinTrace(Me.GetType.ToString, "Init")
                Return result
            End If

            ' The source file is copied into the working folder before createJalralorItems
            ' runs, and that call receives the same Paths.
            Dim folders As jalralorIBase.Component.FolderInfos = New jalralorIBase.Component.FolderInfos
            folders.SourceFolder = Me.Paths.SourceFilePath
            folders.DestinationFolder = Me.Paths.Workingfolder

            ' Source and destination file names come from the resources "File_SourceName_1" and
            ' "File_DestinationName_1", so the copy can carry a different name in the working
            ' folder.
            fileInfos = New jalralorIBase.Component.FileInfos(jalralorComPRO.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), jalralorComPRO.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folders.FileInfosList.Add(fileInfos)

            jalralorIBase.Component.FileSystem.FileCopy(folders, False)

            olFolder = Me.jalralorManager.createJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderInbox)
            Me.jalralorManager.createJalralorItems(olFolder, Me.Paths)

            Me.common.displayFolder(olFolder)

            jalralorComPRO.AssignedUnits.My.Component.Init.FinalTasks()

        Catch ex As jalralorBase.WindowsApplicationException
            jalralorTrace.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim jalralorEx As jalralorBase.WindowsApplicationException = New jalralorBase.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x8405_Init_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            jalralorTrace.FinTrace(Me.GetType.ToString, "Init")
            Throw jalralorEx

        Finally
            fileInfos = Nothing

        End Try
        jalralorTrace.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Sets up the state that Test compares against: takes the mail tagged "mail-11" from the
    ''' exercise folder, moves it to Sent Items, opens and activates its window, then records its
    ''' EntryID and body. Test compares bodies with initBodyMail and TestComplete finds the mail
    ''' again by entryId, so both rely on this phase having run.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        jalralorTrace.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim result As jalralorIBase.AssignedUnit.ReadyState
            result = jalralorComPRO.AssignedUnits.My.Component.InitComplete.CommonTasks()
            If result.ReadyState <> jalralorIBase.AssignedUnit.ReadyState.enuReadyState.Ok Then
                jalralorTrace.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result

            End If

            Dim olMAPIFolder As OutlookInterop.MAPIFolder
            Dim olMailItemReply As OutlookInterop.MailItem
            Dim olMailItemMove As OutlookInterop.MailItem

            olMAPIFolder = Me.jalralorManager.getJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderInbox)
            olMailItemReply = Me.jalralorManager.getObjectTaggedFromFolder("mail-11", olMAPIFolder)

            ' Outlook's Move returns the item at its new place, so every later step uses
            ' olMailItemMove rather than the reference taken from the exercise folder.
            olMailItemMove = olMailItemReply.Move(jalralorComPRO.AssignedUnits.My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderSentMail))

            ' Taken from the moved item, because TestComplete looks the mail up by this id in the
            ' MAPI namespace to delete it.
            Me.entryId = olMailItemMove.EntryID

            olMailItemMove.GetInspector.Display()

            'Activation explicite de la fenêtre ouverte
            olMailItemMove.GetInspector.Activate()

            ' The snapshot is read once the window is open; getMailModified treats any difference
            ' in Body from this string, even one added space, as a modification.
            initBodyMail = olMailItemMove.Body

            'Vide le dossier de travail
            Me.common.emptyTheFolder(Me.Paths.Workingfolder)

            result = jalralorComPRO.AssignedUnits.My.Component.InitComplete.FinalTasks(True)

            If result.ReadyState <> jalralorIBase.AssignedUnit.ReadyState.enuReadyState.Ok Then
                jalralorTrace.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If

        Catch ex As jalralorBase.WindowsApplicationException
            jalralorTrace.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim jalralorEx As jalralorBase.WindowsApplicationException = New jalralorBase.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x8405_InitComplete_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            jalralorTrace.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw jalralorEx

        End Try

        jalralorTrace.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Checks before Test that the exercise can still be tested: the shared checks, an open
    ''' explorer, and the tagged mail still open; the first non-Ok result is returned as is.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        jalralorTrace.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim result As jalralorIBase.AssignedUnit.ReadyState
            result = jalralorComPRO.AssignedUnits.My.Component.PreTest.CommonTasks
            If result.ReadyState <> jalralorIBase.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return result
            End If

            result = jalralorComPRO.AssignedUnits.My.Component.PreTest.hasExplorer
            If result.ReadyState <> jalralorIBase.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return result
            End If

            ' The object tagged "mail-11" returned for the mail item type is passed to
            ' isObjectOpened, whose result decides whether PreTest may go on.
            result = jalralorComPRO.AssignedUnits.My.Component.PreTest.isObjectOpened(Me.common.getObjectTaggedFromInspector("mail-11", OutlookInterop.OlItemType.olMailItem))
            If result.ReadyState <> jalralorIBase.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return result
            End If

            ' The account type is read again here, so Test sees the account state at test time
            ' rather than the one found in PreInit.
            CType(Me.pioResources, AU7x8405.ResourceManager).DefaultStoreType = Me.common.getCurrentAccountType()

            jalralorComPRO.AssignedUnits.My.Component.ApplicationManager.Activate(False)


            result = jalralorComPRO.AssignedUnits.My.Component.PreTest.FinalTasks()
            If result.ReadyState <> jalralorIBase.AssignedUnit.ReadyState.enuReadyState.Ok Then
                jalralorTrace.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

        Catch ex As jalralorBase.WindowsApplicationException
            jalralorTrace.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim jalralorEx As jalralorBase.WindowsApplicationException = New jalralorBase.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x8405_PreTest_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            jalralorTrace.FinTrace(Me.GetType.ToString, "PreTest")
            Throw jalralorEx

        End Try

        jalralorTrace.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Scores in three steps, each ending with score 0 and its own message: no account
    ''' (Html_Response_SRF_NotAccount), no open tagged mail showing the expected button
    ''' (Html_Response_SRF), or no such mail with a changed body (Html_Response_A); otherwise the
    ''' score is 100 with HtmlWellDone. Every outcome returns ReadyState Ok, so the verdict travels
    ''' only in result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As jalralorEi.AssignedUnit.Result) As jalralorIBase.AssignedUnit.ReadyState

        jalralorTrace.DebutTrace(Me.GetType.ToString, "Test")

        ' result is created before the Try, so the caller's reference is replaced even if an
        ' exception follows.
        result = New jalralorEi.AssignedUnit.Result

        Try


            ' Uses the type stored by PreTest; with no account the windows are not inspected at
            ' all.
            If CType(Me.pioResources, AU7x8405.ResourceManager).DefaultStoreType = TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools.Common.enuAccountType.None Then
                result.Score = 0
                result.Message = Me.pioResources.GetStringValue("Html_Response_SRF_NotAccount")
                Return New jalralorIBase.AssignedUnit.ReadyState(jalralorIBase.AssignedUnit.ReadyState.enuReadyState.Ok)

            End If

            Dim list As New List(Of Object)
            ' Each entry is an Object array holding the window handle at index 0 and the MailItem
            ' at index 1, as built by getListHwndInspectors.
            list = getListHwndMail()
            If list.Count = 0 Then
                result.Score = 0
                result.Message = jalralorComPRO.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New jalralorIBase.AssignedUnit.ReadyState(jalralorIBase.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' The first qualifying mail whose body differs from the snapshot is taken; later ones
            ' are not checked.
            Dim modifiedOlMailItem As OutlookInterop.MailItem = getMailModified(list)
            If modifiedOlMailItem Is Nothing Then
                result.Score = 0
                result.Message = jalralorComPRO.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New jalralorIBase.AssignedUnit.ReadyState(jalralorIBase.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Brings the changed mail's window to the front before the score is set.
            modifiedOlMailItem.GetInspector.Activate()

            result.Score = 100
            result.Message = jalralorComPRO.AssignedUnits.My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As jalralorBase.WindowsApplicationException
            jalralorTrace.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim jalralorEx As jalralorBase.WindowsApplicationException = New jalralorBase.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x8405_Test_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            jalralorTrace.FinTrace(Me.GetType.ToString, "Test")
            Throw jalralorEx

        End Try
        jalralorTrace.FinTrace(Me.GetType.ToString, "Test")

        Return New jalralorIBase.AssignedUnit.ReadyState(jalralorIBase.AssignedUnit.ReadyState.enuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Cleans up after the test: closes the tagged mail windows without saving, deletes the mail
    ''' moved to Sent Items in InitComplete, restores user parameters and registry values, then runs
    ''' FinalTasks with Paths.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        jalralorTrace.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim result As jalralorIBase.AssignedUnit.ReadyState
            result = jalralorComPRO.AssignedUnits.My.Component.TestComplete.CommonTasks()

            If result.ReadyState <> jalralorIBase.AssignedUnit.ReadyState.enuReadyState.Ok Then

                ' On a non-Ok result the registry is restored at once, except when the state asks
                ' to show a dialog and wait for a manual action; then the saved values stay
                ' untouched and nothing else here runs.
                If result.ReadyState <> jalralorIBase.AssignedUnit.ReadyState.enuReadyState.ShowDialogAndWaitForManualAction Then
                    jalralorComPRO.AssignedUnits.My.Component.TestComplete.RestoreRegistryValues(userParameters)

                End If
                Return result

            End If

            Dim listInspectors As New List(Of Object)
            Dim olMailItem As OutlookInterop.MailItem
            listInspectors = getListHwndInspectors()

            ' getListHwndInspectors activates each matching window while building the list; each
            ' one still open is then closed with olDiscard, so unsaved edits are dropped without a
            ' save prompt.
            For Each ob In listInspectors
                If common.isInspectorOpened(CType(DirectCast(ob, Array).GetValue(1), OutlookInterop.MailItem).GetInspector) Then
                    CType(DirectCast(ob, Array).GetValue(1), OutlookInterop.MailItem).GetInspector.Close(OutlookInterop.OlInspectorClose.olDiscard)
                End If
            Next

            ' The mail is found by the EntryID recorded after the move in InitComplete and is
            ' deleted only when the lookup returns an item.
            olMailItem = jalralorComPRO.AssignedUnits.My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetItemFromID(Me.entryId)
            If olMailItem IsNot Nothing Then
                Me.jalralorManager.deleteCompleteItem(olMailItem, "JALRALORMail405")

            End If
            ' User parameters and then registry values are restored from the userParameters object
            ' filled in PreInit.
            jalralorComPRO.AssignedUnits.My.Component.TestComplete.RestoreParamUser(userParameters)
            jalralorComPRO.AssignedUnits.My.Component.TestComplete.RestoreRegistryValues(userParameters)

            result = jalralorComPRO.AssignedUnits.My.Component.TestComplete.FinalTasks(Paths)
            If result.ReadyState <> jalralorIBase.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return result
            End If

        Catch ex As jalralorBase.WindowsApplicationException
            jalralorTrace.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim jalralorEx As jalralorBase.WindowsApplicationException = New jalralorBase.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x8405_TestComplete_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            jalralorTrace.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw jalralorEx

        End Try

        jalralorTrace.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' Builds one entry per open inspector whose current item is a mail tagged "mail-11". Each
    ''' matching inspector is activated so that the foreground handle read next belongs to it, and
    ''' the entry pairs that handle (index 0) with the MailItem (index 1). Focus changes as a side
    ''' effect, and entries follow the order in which Application.Inspectors yields them.
    ''' </summary>
    Private Function getListHwndInspectors() As List(Of Object)

        Dim olNewMailItem As Object
        Dim listInspectors As New List(Of Object)
        jalralorTrace.DebutTrace(Me.GetType.ToString, "getListHwndInspectors")

        Try
            For Each olInspector As OutlookInterop.Inspector In jalralorComPRO.AssignedUnits.My.Component.ApplicationManager.Application.Inspectors
                ' A new, unsaved mail item is created on every pass only to read the class
                ' property of a mail, which the current item's class property must contain.
                olNewMailItem = jalralorComPRO.AssignedUnits.My.Component.ApplicationManager.Application.CreateItem(OutlookInterop.OlItemType.olMailItem)
                If Me.common.getClassProperty(olInspector.CurrentItem).Contains(Me.common.getClassProperty(olNewMailItem)) AndAlso Me.jalralorManager.isInspectorTagged(olInspector, "mail-11") Then
                    olInspector.Activate()
                    ' The handle is read right after Activate, so it identifies this inspector
                    ' only if that inspector took the foreground.
                    Dim inspectorInfos() As Object = {Me.dialogBox.getForegroundHwnd(), CType(olInspector.CurrentItem, OutlookInterop.MailItem)}
                    listInspectors.Add(inspectorInfos)
                End If
            Next

        Catch ex As jalralorBase.WindowsApplicationException
            jalralorTrace.FinTrace(Me.GetType.ToString, "getListHwndInspectors")
            Throw

        Catch ex As Exception
            Dim jalralorEx As jalralorBase.WindowsApplicationException = New jalralorBase.WindowsApplicationException("Une erreur est survenue durant la phase du getListHwndInspectors de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x8405_getListHwndInspectors_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            jalralorTrace.FinTrace(Me.GetType.ToString, "getListHwndInspectors")
            Throw jalralorEx

        End Try

        jalralorTrace.FinTrace(Me.GetType.ToString, "getListHwndInspectors")

        Return listInspectors

    End Function

    ''' <summary>
    ''' Keeps only the inspectors whose window holds a visible button captioned with the
    ''' "var_FromName" resource, found by walking four levels of child windows: an AfxWndW window,
    ''' an AfxWndW inside it, a #32770 dialog inside that, and the button. An inspector that fails
    ''' at any level is left out.
    ''' </summary>
    Private Function getListHwndMail() As List(Of Object)

        Dim listMail As New List(Of Object)
        Dim listInspectors As New List(Of Object)
        jalralorTrace.DebutTrace(Me.GetType.ToString, "getListHwndMail")
        Dim hwndAfx As IntPtr
        Dim hwndAfxChild As IntPtr
        Dim hwndDialog As IntPtr
        Dim hwndButton As IntPtr

        Try
            listInspectors = getListHwndInspectors()

            For Each ob In listInspectors

                ' Each level is retried up to 30 times with 100 ms pauses, about 3 s, so a window
                ' that appears late is still found. Example: two inspectors with no AfxWndW child
                ' cost 2 × 30 × 100 ms = 6 s before an empty list is returned; the worst case for
                ' one inspector is four full waits, about 12 s.
                For i As Integer = 1 To 30
                    hwndAfx = Me.dialogBox.findHwndWindowEx(CType(DirectCast(ob, Array).GetValue(0), IntPtr), "", "AfxWndW")
                    If hwndAfx.ToInt32 <> 0 Then
                        Exit For
                    End If
                    System.Threading.Thread.Sleep(100)
                Next

                If hwndAfx.ToInt32 <> 0 Then

                    For i As Integer = 1 To 30
                        hwndAfxChild = Me.dialogBox.findHwndWindowEx(hwndAfx, "", "AfxWndW")
                        If hwndAfxChild.ToInt32 <> 0 Then
                            Exit For
                        End If
                        System.Threading.Thread.Sleep(100)
                    Next

                    If hwndAfxChild.ToInt32 <> 0 Then

                        For i As Integer = 1 To 30
                            hwndDialog = Me.dialogBox.findHwndWindowEx(hwndAfxChild, "", "#32770")
                            If hwndDialog.ToInt32 <> 0 Then
                                Exit For
                            End If
                            System.Threading.Thread.Sleep(100)
                        Next

                        If hwndDialog.ToInt32 <> 0 Then

                            For i As Integer = 1 To 30
                                ' Unlike the other levels, the button is matched by its text as
                                ' well as its class, so the "var_FromName" resource must equal the
                                ' caption shown in the window.
                                hwndButton = Me.dialogBox.findHwndWindowEx(hwndDialog, jalralorComPRO.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("var_FromName"), "Button")
                                If hwndButton.ToInt32 <> 0 Then
                                    Exit For
                                End If
                                System.Threading.Thread.Sleep(100)
                            Next

                            ' A button that is found but not visible does not count.
                            If hwndButton.ToInt32 <> 0 AndAlso (hwndButton.ToInt32 <> 0 And Me.dialogBox.IsWindowVisibleHwnd(hwndButton)) Then
                                ' Each accepted inspector adds a half-second pause.
                                System.Threading.Thread.Sleep(500)
                                listMail.Add(ob)
                            End If

                        End If
                    End If
                End If
            Next

        Catch ex As jalralorBase.WindowsApplicationException
            jalralorTrace.FinTrace(Me.GetType.ToString, "getListHwndMail")
            Throw

        Catch ex As Exception
            Dim jalralorEx As jalralorBase.WindowsApplicationException = New jalralorBase.WindowsApplicationException("Une erreur est survenue durant la phase du getListHwndMail de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x8405_getListHwndMail_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            jalralorTrace.FinTrace(Me.GetType.ToString, "getListHwndMail")
            Throw jalralorEx

        End Try

        jalralorTrace.FinTrace(Me.GetType.ToString, "getListHwndMail")

        Return listMail

    End Function

    ''' <summary>
    ''' Returns the first mail in list order whose Body differs from initBodyMail, or Nothing when
    ''' the list is empty or every body still equals the snapshot. Example: with two entries where
    ''' only the second has a line added, the first is skipped and the second is returned.
    ''' </summary>
    Private Function getMailModified(ByVal list As List(Of Object)) As OutlookInterop.MailItem

        Dim olMailItem As OutlookInterop.MailItem = Nothing
        jalralorTrace.DebutTrace(Me.GetType.ToString, "getMailModified")

        Try
            For Each ob In list
                olMailItem = CType(DirectCast(ob, Array).GetValue(1), OutlookInterop.MailItem)
                If olMailItem.Body <> initBodyMail Then
                    Return olMailItem
                End If
            Next

        Catch ex As jalralorBase.WindowsApplicationException
            jalralorTrace.FinTrace(Me.GetType.ToString, "getMailModified")
            Throw

        Catch ex As Exception
            Dim jalralorEx As jalralorBase.WindowsApplicationException = New jalralorBase.WindowsApplicationException("Une erreur est survenue durant la phase du getMailModified de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x8405_getMailModified_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            jalralorTrace.FinTrace(Me.GetType.ToString, "getMailModified")
            Throw jalralorEx

        End Try

        jalralorTrace.FinTrace(Me.GetType.ToString, "getMailModified")

        Return Nothing

    End Function

End Class
